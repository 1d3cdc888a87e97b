' Shows a radial radio-station picker while the player sits in a running vehicle and holds a
' hotkey or controller button, and retunes the game radio when it closes. The constructor reads
' settings, art, sounds and the station list, then hooks general_tick (every 50 ms) and
' GraphicsEventHandler (every frame). The tick drives radioControlTick, which freezes time, moves
' a virtual cursor and applies the chosen station on close. The frame handler lays stations on a
' circle and picks the one the cursor points at. Both share actualRadio, MouseFake_Pos and
' bResetTimeScale, which acts as the HUD-open flag. TRadio holds one station, and TDisplayMsg
' shows timed on-screen messages.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Text
Imports System.IO
Imports System.Media
Imports System.Windows.Forms



Public Class VRadioHUD
    Inherits Script

    ''' <summary>
    ''' Win32 INI accessors used by ReadINI and WriteINI, which read and write the path held in
    ''' iniFile.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, _
           ByVal lpKeyName As String, _
           ByVal lpDefault As String, _
           ByVal lpReturnedString As StringBuilder, _
           ByVal nSize As Int32, _
           ByVal lpFileName As String) As Int32
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileString" (ByVal lpAppName As String, _
          ByVal lpKeyName As String, _
          ByVal lpString As String, _
          ByVal lpFileName As String) As Int32


#Region "Vars"

    ''' <summary>
    ''' Set only after the constructor finishes loading; while False, the tick and key handlers
    ''' return at once, leaving the HUD inert.
    ''' </summary>
    Private bModOK As Boolean
    Private Shared DisplayMessage As New TDisplayMsg()
    Private isGTAIV As Boolean
    Private myNative As SomeNativeCalls
    ''' <summary>
    ''' Milliseconds the controller button has been held, grown by Interval each tick; more than 100
    ''' opens the HUD.
    ''' </summary>
    Private timeControlDown As Double
    Private hkShowHUD As Keys
    Private txtArrow As Texture
    Private myControl As XControls
    Private XBoxControlKey As Short

    Private playerModel As Model
    Private Shared Niko As New Model
    Private Shared Luis As New Model
    Private Shared Johnny As New Model

    Private soundToggle As SoundPlayer
    Private soundClick As SoundPlayer
    Private soundClickOff As SoundPlayer
    Private bUseSounds As Boolean

    Public RadioList As List(Of TRadio)
    ''' <summary>
    ''' Also the HUD-open flag: set on the first tick the HUD shows, cleared on the tick it closes,
    ''' and read by GraphicsEventHandler to decide whether to draw.
    ''' </summary>
    Private bResetTimeScale As Boolean
    Private bUseCustomRes As Boolean
    Private custom_height As Short
    Private custom_width As Short
    ''' <summary>
    ''' Scale from the 1680x1050 layout coordinates used in the drawing code to the real resolution.
    ''' </summary>
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double

    Private iniFile As String
    Private texBackground As Integer
    Private texBackgroundHUD As Texture
    Private texNikoSel As Texture
    Private texLuisSel As Texture
    Private texJohnnySel As Texture
    Private mouseSensitive As Double
    ''' <summary>
    ''' Index last applied to the game radio; comparing it with actualRadio on close decides whether
    ''' to retune.
    ''' </summary>
    Private lastRadio As Integer
    ''' <summary>
    ''' Index into RadioList of the station under the cursor or playing now; index 0 is handled as
    ''' radio off.
    ''' </summary>
    Private actualRadio As Integer
    Private lastSetRadioNameID As String
    ''' <summary>
    ''' Last highlighted index, kept so the click sound plays and the cursor snaps only when the
    ''' highlight changes.
    ''' </summary>
    Private lastRadioSelected As Integer
    ''' <summary>
    ''' Set when the HUD opens so the next frame puts the cursor on the current station.
    ''' </summary>
    Private selectActualRadio As Boolean

    Private animSet As AnimationSet
    ''' <summary>
    ''' Lets the overlay colour be chosen once per opening: radioControlTick clears it while open
    ''' and sets it again while closed.
    ''' </summary>
    Private bSetColor As Boolean
    Private charColor As Color
    Private bNiko As Boolean
    Private bLuis As Boolean
    Private bJohnny As Boolean
    ''' <summary>
    ''' Time of the last close that changed station; for one second after it the radio state is
    ''' applied again on each tick.
    ''' </summary>
    Private timeKeepRadio As DateTime
    Private screenCenter As Vector3
    Private myFont As GTA.Font
    ''' <summary>
    ''' Virtual cursor in screen pixels, starting at the centre and clamped to the screen while the
    ''' HUD is open.
    ''' </summary>
    Private MouseFake_Pos As Vector3

#End Region

    Public Sub New()
        ' The scale and the handlers come first, so that a failed load can still show its message.
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050
        screenCenter = New Vector3(Game.Resolution.Width / 2, Game.Resolution.Height / 2, 0)
        MouseFake_Pos = screenCenter
        ' Tick interval in ms; timeControlDown adds this same value per tick, so the two must stay
        ' in step.
        Interval = 50
        AddHandler Tick, AddressOf general_tick
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler

        Try
            ' Each settingsGetString call writes its default when the key is missing, so a fresh
            ' settings file gets filled in.
            hkShowHUD = [Enum].Parse(GetType(Keys), settingsGetString("HUDKey", "Settings", "Q"))
            XBoxControlKey = CShort(settingsGetString("XBoxControlKey", "Settings", "4"))
            mouseSensitive = Val(settingsGetString("MouseSensitivity", "Settings", "1"))
            bUseSounds = CBool(settingsGetString("UseSounds", "Settings", "True"))

            Dim dir As String = Path.Combine("scripts", "VRadioHUD")
            Dim art = Function(sFile As String) New Texture(File.ReadAllBytes(Path.Combine(dir, sFile)))
            txtArrow = art("arrow.png")
            texBackgroundHUD = art("background.png")
            texNikoSel = art("niko_sel.png")
            texLuisSel = art("luis_sel.png")
            texJohnnySel = art("johnny_sel.png")
            ' Vignette texture loaded from the game's texture dictionary, layered behind the wheel
            ' in radioControlTick.
            texBackground = Native.Function.Call(Of Integer)("GET_TEXTURE", Native.Function.Call(Of Integer)("LOAD_TXD", "VRadioHUD"), "vignette")

            Dim sound = Function(sFile As String)
                            Dim player As New SoundPlayer(Path.Combine(dir, sFile))
                            player.Load()
                            Return player
                        End Function
            soundToggle = sound("toggle.wav")
            soundClick = sound("click.wav")
            soundClickOff = sound("click_off.wav")

            RadioList = New List(Of TRadio)
            ' Stations are read from sections Radio0, Radio1 and so on, up to the count in
            ' Stations. A missing icon only leaves that station without an image.
            For i As Integer = 0 To CInt(settingsGetString("Stations", "Settings", "1")) - 1
                Dim radio As New TRadio(settingsGetString("Name", "Radio" & i, ""), settingsGetString("ID", "Radio" & i, ""))
                radio.loadImgTexture(Path.Combine(dir, settingsGetString("Icon", "Radio" & i, "")))
                RadioList.Add(radio)
            Next

            playerModel = New Model("PLAYER")
            myControl = New XControls()
            myFont = New GTA.Font()
            bModOK = True
        Catch ex As Exception
            msg("VRadioHUD: " & ex.Message, 3000)
        End Try
    End Sub

#Region "IniFiles"

    ''' <summary>
    ''' An odd sentinel default tells a missing key from a stored one: if absent, sDefault is
    ''' written, then the stored value is read back and returned.
    ''' </summary>
    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        If (Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666") Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim sb As New System.Text.StringBuilder(500)
        GetPrivateProfileString(section_name, key_name, default_value, sb, 500, iniFile)
        Return sb.ToString
    End Function

    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    Private Sub checkIniExists()
        If (Not File.Exists(iniFile)) Then
            File.CreateText(iniFile).Dispose()
            Wait(100)

        End If
    End Sub

#End Region

    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    End Sub

    Private Sub mainMenuClose(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    End Sub

    Private Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub


    ''' <summary>
    ''' Input handlers only check bModOK; all control is polled in radioControlTick.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If (Not Me.bModOK) Then
            Exit Sub
        End If

    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If (Not Me.bModOK) Then
            Exit Sub
        End If
    End Sub

    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If (Not Me.bModOK) Then
            Exit Sub
        End If
        Me.radioControlTick()

    End Sub

    Private Function isNiko() As Boolean
        ' Matches the character model's hash, or the generic PLAYER model when running in that
        ' character's episode. A match clears the other two flags so at most one stays set for the
        ' selection overlay.
        bNiko = ((Player.Model.Hash = Niko.Hash) OrElse ((Game.CurrentEpisode = GameEpisode.GTAIV) AndAlso (Player.Model.Hash = playerModel.Hash)))
        If (bNiko) Then
            bLuis = False
            bJohnny = False
        End If
        Return bNiko
    End Function

    Private Function isLuis() As Boolean
        bLuis = ((Player.Model.Hash = Luis.Hash) OrElse ((Game.CurrentEpisode = GameEpisode.TBOGT) AndAlso (Player.Model.Hash = playerModel.Hash)))

        If (bLuis) Then
            bNiko = False
            bJohnny = False
        End If
        Return bLuis
    End Function

    Private Function isJohnny() As Boolean
        bJohnny = ((Player.Model.Hash = Johnny.Hash) OrElse ((Game.CurrentEpisode = GameEpisode.TLAD) AndAlso (Player.Model.Hash = playerModel.Hash)))
        If (bJohnny) Then
            bNiko = False
            bLuis = False

        End If
        Return bJohnny
    End Function

    ''' <summary>
    ''' Runs once per tick. While the open conditions hold, it freezes time and updates the cursor;
    ''' on the first tick they fail, it restores the game and applies the selection. On every tick
    ''' it then adopts any station the game switched to on its own.
    ''' </summary>
    Private Sub radioControlTick()
        If (Player.Character.Health <= 0) Then
            Exit Sub
        End If


        If myControl.usingController Then
            ' Held for consecutive ticks: 50, 100, then 150 ms on the third tick, which is the
            ' first that passes the 100 ms check below.
            If myControl.isButtonDown(XBoxControlKey, XControls.ltState.JustPressed) Then
                timeControlDown = timeControlDown + Interval
            Else
                timeControlDown = 0
            End If
        End If

        If (Player.Character.Health > 0) AndAlso (Player.Character.isSittingInVehicle()) AndAlso _
           (Game.isKeyPressed(hkShowHUD) OrElse (timeControlDown > 100)) AndAlso _
           (Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.EngineRunning) Then

            ' Work done only on the opening tick: camera input is disabled so mouse movement
            ' drives the cursor instead of the camera.
            If (Not bResetTimeScale) Then
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)
                selectActualRadio = True
                bResetTimeScale = True
                If (bUseSounds) Then soundToggle.Play()
            End If

            Game.TimeScale = 0
            Native.Function.Call("DRAW_SPRITE_FRONT_BUFF", 0.5, 0.5, 1.0, 1.0, 0.0, 255, 255, 255, 100)

            If (bSetColor) Then
                bSetColor = False
                ' Order matters: each isX call sets its own flag, so the first match decides the
                ' colour and the flags later read by GraphicsEventHandler.
                If isNiko() Then
                    charColor = Color.FromArgb(75, 97, 180, 214)
                ElseIf isJohnny() Then
                    charColor = Color.FromArgb(45, 253, 164, 94)
                ElseIf isLuis() Then
                    charColor = Color.FromArgb(45, 173, 234, 177)
                Else
                    charColor = Color.FromArgb(75, 97, 180, 214)
                End If
            End If

            Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, CInt(charColor.R), CInt(charColor.G), CInt(charColor.B), CInt(charColor.A))

            ' Twenty faint (alpha 5) copies of the vignette, each slightly larger, stack into a
            ' gradient; growing i makes each 0.01 wider and taller.
            For i As Short = 1 To 20
                Native.Function.Call("DRAW_SPRITE", texBackground, 0.5, 0.5, 1 + (i * 0.01), 1.2 + (i * 0.01), 0.0, 255, 255, 255, 5)
            Next

            If myControl.usingController Then
                myControl.UpdateAnalogueSticksData(0)
                ' The stick moves the cursor only past a deflection of 100, placing it at centre
                ' plus stick value; inside that dead zone the cursor stays put.
                If (Math.Abs(myControl.rightStick_x.Value) > 100) OrElse (Math.Abs(myControl.rightStick_y.Value) > 100) Then
                    MouseFake_Pos.X = screenCenter.X + myControl.rightStick_x.Value
                    MouseFake_Pos.Y = screenCenter.Y + myControl.rightStick_y.Value
                End If
            Else
                ' Mouse deltas are tripled, scaled by the MouseSensitivity setting and by
                ' resolution, so sensitivity 1 moves 3 layout pixels per raw pixel.
                MouseFake_Pos.X += (Game.Mouse.MovementPixel.X * 3) * mouseSensitive * width_Coef
                MouseFake_Pos.Y += (Game.Mouse.MovementPixel.Y * 3) * mouseSensitive * height_Coef
            End If

            If (MouseFake_Pos.X < 0) Then
                MouseFake_Pos.X = 0
            End If

            If (MouseFake_Pos.Y < 0) Then
                MouseFake_Pos.Y = 0
            End If

            If (MouseFake_Pos.X > Game.Resolution.Width) Then
                MouseFake_Pos.X = Game.Resolution.Width
            End If
            If (MouseFake_Pos.Y > Game.Resolution.Height) Then
                MouseFake_Pos.Y = Game.Resolution.Height
            End If

        Else

            If (Not bSetColor) Then
                bSetColor = True
            End If

            ' Closing tick only: restores time scale and camera, then retunes only if the
            ' highlighted index differs from what was last applied.
            If (bResetTimeScale) Then
                If (bUseSounds) Then soundToggle.Play()
                bResetTimeScale = False
                Game.TimeScale = 1
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)

                If (lastRadio <> actualRadio) Then
                    ' Leaving index 0 means the radio was switched off, so it is unmuted and
                    ' re-enabled before any retune.
                    If (lastRadio = 0) Then
                        Native.Function.Call("MUTE_POSITIONED_RADIO", 0)
                        Native.Function.Call("ENABLE_FRONTEND_RADIO")
                    End If

                    lastRadio = actualRadio

                    If (actualRadio = 0) Then
                        Native.Function.Call("MUTE_POSITIONED_RADIO", 1)
                        Native.Function.Call("DISABLE_FRONTEND_RADIO")
                        If (bUseSounds) Then soundClickOff.Play()
                    Else
                        Native.Function.Call("RETUNE_RADIO_TO_STATION_NAME", RadioList(actualRadio).nameID)
                        lastSetRadioNameID = RadioList(actualRadio).nameID
                    End If

                    timeKeepRadio = Now()
                End If
            End If

            ' For one second after a change the state is sent again on each tick, about 20 times
            ' at a 50 ms interval.
            If (Now().Subtract(timeKeepRadio).TotalMilliseconds < 1000) Then
                If (actualRadio = 0) Then
                    Native.Function.Call("MUTE_POSITIONED_RADIO", 1)
                    Native.Function.Call("DISABLE_FRONTEND_RADIO")
                Else
                    Native.Function.Call("MUTE_POSITIONED_RADIO", 0)
                    Native.Function.Call("ENABLE_FRONTEND_RADIO")
                    Native.Function.Call("RETUNE_RADIO_TO_STATION_NAME", RadioList(actualRadio).nameID)
                End If
            End If

        End If

        ' If the game's current station name differs from the one last set, it is taken as the new
        ' state and its index looked up. A name with no match in RadioList keeps the previous
        ' indices.
        If (lastSetRadioNameID <> Native.Function.Call(Of String)("GET_PLAYER_RADIO_STATION_NAME")) Then
            lastSetRadioNameID = Native.Function.Call(Of String)("GET_PLAYER_RADIO_STATION_NAME")
            Native.Function.Call("MUTE_POSITIONED_RADIO", 0)
            Native.Function.Call("ENABLE_FRONTEND_RADIO")

            For Each radio As TRadio In RadioList
                If (radio.nameID = lastSetRadioNameID) Then
                    actualRadio = RadioList.IndexOf(radio)
                    lastRadio = actualRadio
                    Exit Sub
                End If
            Next
        End If

    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs)
        If (Not Me.bModOK) Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Waits at least time ms by yielding in 10 ms steps until the wall-clock gap is reached.
    ''' </summary>
    Private Sub waitEx(ByVal time As Short)
        Dim time1 As DateTime = Now()
        Dim time2 As TimeSpan = Now().Subtract(time1)

        While (time2.TotalMilliseconds < time)
            Wait(10)
            time2 = Now().Subtract(time1)
        End While
    End Sub

    ''' <summary>
    ''' Starts the animation, then polls every 10 ms from a 100 ms budget. True means it was seen
    ''' playing before the budget ran out; after ten failed checks it returns False.
    ''' </summary>
    Private Function securePlayAnim(ByVal p As Ped, ByVal animset As AnimationSet, ByVal animName As String, ByVal speed As Double, Optional ByVal animFlag As AnimationFlags = AnimationFlags.None) As Boolean
        p.Animation.Play(animset, animName, speed, animFlag)
        Dim tryTime As Double = 100
        Dim waitTime As Double = 10

        While ((tryTime > 0) AndAlso (Not p.Animation.isPlaying(animset, animName)))
            tryTime = tryTime - waitTime
            Wait(waitTime)
        End While

        Return tryTime > 0
    End Function

    ''' <summary>
    ''' Per frame: shows any pending message, then, only while the HUD is open, draws the arrow and
    ''' the station wheel and picks the highlighted station.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs)
        DisplayMessage.Tick(e)

        If (bResetTimeScale) Then

            Dim bFound As Boolean = False
            ' Stations sit every step_ degrees by list index. With 8 stations step_ is 45, so
            ' index 2 is at 90. Stations without an image still take a slot.
            Dim step_ As Double = 360 / RadioList.Count
            Dim actual_heading As Double = -1
            Dim text_rectSize As RectangleF
            text_rectSize.Width = 150
            text_rectSize.Height = 64

            Dim direction As Vector3 = GTA.Vector3.Normalize(MouseFake_Pos - screenCenter)
            ' The arrow sits 240 layout pixels from centre towards the cursor, rotated to its
            ' heading.
            Dim arrow As Vector3 = screenCenter + (direction * 240 * height_Coef)
            e.Graphics.DrawSprite(txtArrow, arrow.X, arrow.Y, 32 * width_Coef, 32 * height_Coef, Helper.DegreeToRadian(Helper.DirectionToHeading(direction)), Color.White)
            Dim actual As Double = 0
            ' On the opening frame the cursor is moved 350 layout pixels out along the current
            ' station's heading, so the arrow starts on it.
            If (selectActualRadio) Then
                selectActualRadio = False
                For Each radio As TRadio In RadioList

                    If (radio.bUseImgTexture) Then
                        Dim dir_aux As Vector3
                        If (actual < 0) Then
                            dir_aux = Helper.HeadingToDirection(0)
                        Else
                            dir_aux = Helper.HeadingToDirection(actual)
                        End If


                        If (actualRadio = RadioList.IndexOf(radio)) Then
                            MouseFake_Pos = screenCenter + (dir_aux * 350 * height_Coef)
                            Exit For
                        End If

                    End If
                    actual += step_
                Next
                actual = 0
            End If

            For Each radio As TRadio In RadioList
                If (radio.bUseImgTexture) Then
                    Dim direction_aux As Vector3
                    If (actual < 0) Then
                        direction_aux = Helper.HeadingToDirection(0)
                    Else
                        direction_aux = Helper.HeadingToDirection(actual)
                    End If


                    Dim center As Vector3 = screenCenter + (direction_aux * 350 * height_Coef)

                    text_rectSize.X = screenCenter.X - 60
                    text_rectSize.Y = screenCenter.Y - 20

                    e.Graphics.DrawSprite(texBackgroundHUD, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                    e.Graphics.DrawSprite(radio.textureImg, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)

                    actual_heading = GTA.Helper.DirectionToHeading(direction)
                    ' Headings are brought into 0 to 360 to compare with station angles.
                    If (actual_heading < 0) Then actual_heading = 360 + actual_heading


                    ' A station is picked when the cursor heading is within 8 scaled degrees of
                    ' its angle. Example: cursor at 93 against a station at 90 gives 3 < 8. Index
                    ' 0 also matches near 360 so the wrap-around works. Only the first match per
                    ' frame counts.
                    If (Not bFound) AndAlso (Math.Abs(actual_heading - actual) < 8 * height_Coef OrElse (RadioList.IndexOf(radio) = 0 AndAlso ((actual_heading < 8 * height_Coef) OrElse (actual_heading > 360 - 8 * height_Coef)))) Then


                        bFound = True
                        actualRadio = RadioList.IndexOf(radio)
                        e.Graphics.DrawText(radio.name, text_rectSize, TextAlignment.Center Or TextAlignment.VerticalCenter Or TextAlignment.WordBreak, Color.White, myFont)

                        ' The highlight is drawn by painting the background and icon again over
                        ' the first pass, making the chosen station stand out.
                        e.Graphics.DrawSprite(texBackgroundHUD, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        e.Graphics.DrawSprite(texBackgroundHUD, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)

                        e.Graphics.DrawSprite(radio.textureImg, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        e.Graphics.DrawSprite(radio.textureImg, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        e.Graphics.DrawSprite(radio.textureImg, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)

                        ' The overlay follows whichever character flag was set when the colour was
                        ' chosen; with none set, no overlay is drawn.
                        If (bNiko) Then
                            e.Graphics.DrawSprite(texNikoSel, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        ElseIf (bLuis) Then
                            e.Graphics.DrawSprite(texLuisSel, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        ElseIf (bJohnny) Then
                            e.Graphics.DrawSprite(texJohnnySel, center.X, center.Y, 128 * height_Coef, 128 * height_Coef, 0)
                        End If

                        ' On a new highlight the click plays and the cursor snaps to the station
                        ' centre, so small moves stay on it.
                        If (actualRadio <> lastRadioSelected) Then
                            lastRadioSelected = actualRadio
                            If (bUseSounds) Then soundClick.Play()

                            MouseFake_Pos = center
                        End If
                    End If
                End If
                actual += step_
            Next

        End If


    End Sub

    ''' <summary>
    ''' One station: display name, the game station name used for retuning and matching, and
    ''' optional textures with flags telling which loaded.
    ''' </summary>
    Public Class TRadio

        Public name As Object
        Public nameID As String = ""
        Public imgFile As String = ""
        Public textureImg As Texture = Nothing
        Public textureGame As Integer = Nothing
        Public bGameTexture As Boolean = False
        Public bUseImgTexture As Boolean = False

        Public Sub New(ByVal sName As String, ByVal sID As String)
            name = sName
            nameID = sID
        End Sub

        ''' <summary>
        ''' Loads a texture from a game dictionary; on failure the exception is dropped and
        ''' bGameTexture stays False.
        ''' </summary>
        Public Sub loadGameTexture(ByVal sName As String, ByVal sCategory As String)
            Try
                Dim category As Integer = Native.Function.Call(Of Integer)("load_txd", sCategory)
                textureGame = Native.Function.Call(Of Integer)("GET_TEXTURE", category, sName)
                bGameTexture = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' On any read or decode failure the exception is dropped and bUseImgTexture stays False,
        ''' so the station is not drawn or selectable on the wheel.
        ''' </summary>
        Public Sub loadImgTexture(ByVal sFile As String)
            Try
                textureImg = New Texture(IO.File.ReadAllBytes(sFile))
                bUseImgTexture = True
            Catch

            End Try
        End Sub

    End Class

#Region "DisplayTextOnScreen"

    ''' <summary>
    ''' A single pending message shown for a fixed count of frames; a new Display call replaces the
    ''' old one.
    ''' </summary>
    Private Class TDisplayMsg
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces are added for display, but visibility and centring use the trimmed
            ' length, so a blank message is never shown.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            ' Centres around x 840 in layout coordinates at about 10 units per character: a
            ' 20-character message starts at 740.
            x = 840 - ((sMsg.Trim.Length / 2) * 10)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If (bDisplay) AndAlso (sMsg.Length > 0) AndAlso (timeCount < time) Then
                ' Counts 20 per drawn frame, not real time, so the default 3000 lasts 150 frames.
                timeCount = timeCount + 20
                drawTextWithEffect(e, sMsg, x, 950)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Takes layout coordinates and scales them. Draws a translucent band across the full width
    ''' behind the text, then a black copy offset by 2 as a shadow, then the light text on top.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Black)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.FromArgb(255, 200, 200, 200))
    End Sub

#End Region

End Class
