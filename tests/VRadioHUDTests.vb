' What the script does, each through VRadioHUD as the stand-in host creates it, from a fresh
' copy of the shipped settings file and art. The host's state is shared, so these tests stay in one
' class, which xunit runs one test at a time.
Public Class VRadioHUDTests
    ''' <summary>
    ''' Set by each test, either through openWheel or directly, before play is called.
    ''' </summary>
    Private hud As VRadioHUD
    Private frame As GTA.Graphics

    ''' <summary>
    ''' xunit builds a new instance for every test, so each test gets its own copy of the shipped
    ''' files in a random temp folder, and the shared Game fields go back to the stub's starting
    ''' values.
    ''' </summary>
    Public Sub New()
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts")
        Dim home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each source As String In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            ' The +1 drops the separator after the shipped folder. For a source of
            ' <shipped>\VRadioHUD\arrow.png, the copy lands at <home>\scripts\VRadioHUD\arrow.png.
            Dim copy As String = Path.Combine(home, "scripts", source.Substring(shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            File.Copy(source, copy)
        Next
        ' Script.New opens scripts\<type name>.ini relative to the current directory, so this
        ' points the script, and the tests' own relative paths, at the copy rather than the
        ' shipped files.
        Environment.CurrentDirectory = home
        Game.LocalPlayer = New Player()
        Game.CurrentEpisode = GameEpisode.GTAIV
        Game.Resolution = New Size(1680, 1050)
        Game.TimeScale = 1
        Game.PressedKeys.Clear()
        Game.ControllerInUse = False
        Game.ButtonsHeld.Clear()
        Game.CameraControlsActive = True
        Game.RadioMuted = False
        Game.FrontendRadio = True
        Game.RadioStation = ""
    End Sub

    ' Raises ticks, each followed by a frame; frame is the last one.
    Private Sub play(ByVal times As Integer)
        For i As Integer = 1 To times
            hud.RaiseTick()
            frame = hud.RaiseFrame()
        Next
    End Sub

    ' The script starts, the player sits in a car whose engine runs, then holds the HUD key.
    Private Sub openWheel()
        hud = New VRadioHUD()
        Game.LocalPlayer.Character.CurrentVehicle = New Vehicle With {.EngineRunning = True}
        ' One tick in the car with the key up, then two with it held. The callers read frame from
        ' the last of these.
        play(1)
        Game.PressedKeys.Add(Keys.Q)
        play(2)
    End Sub

    ' Moves the mouse from one heading on the icon ring (radius 350 at 1680 x 1050) to another.
    Private Sub movePointer(ByVal fromHeading As Single, ByVal toHeading As Single)
        ' The shift is the gap between the two ring points divided by 3, so this relies on one
        ' mouse pixel moving the pointer three pixels. From heading 0 to 60, the points (0, 1) and
        ' (-0.866, 0.5) give (-0.866, -0.5) x 116.67, which is sent as (-101, -58).
        Dim shift As Vector3 = (Helper.HeadingToDirection(toHeading) - Helper.HeadingToDirection(fromHeading)) * (350 / 3)
        Game.Mouse.MovementPixel = New Point(Math.Round(shift.X), Math.Round(shift.Y))
        play(2)
    End Sub

    Private Function texture(ByVal field As String) As Texture
        ' Reads a private instance field of VRadioHUD by name. A wrong name makes GetField return
        ' Nothing, and the GetValue call on it throws.
        Return GetType(VRadioHUD).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(hud)
    End Function

    Private Function drawn(ByVal tex As Texture) As Integer
        ' Compares by reference, so only sprites in the last frame drawn with that very Texture
        ' object count.
        Return frame.Sprites.Where(Function(s) s.Texture Is tex).Count()
    End Function

    <Fact()> Public Sub Load_ReadsTheSettingsAndArtAndScalesToTheScreen()
        Game.Resolution = New Size(1920, 1080)
        openWheel()
        Assert.Equal(50, hud.Interval)
        Assert.Equal(6, hud.RadioList.Count)
        Assert.Equal("Radio Off", hud.RadioList(0).name)
        Assert.Equal("JAZZ_NATION", hud.RadioList(3).nameID)
        Assert.All(hud.RadioList, Sub(r) Assert.True(r.bUseImgTexture))
        ' Entry 0 sits at heading 0, 350 x height_Coef below the middle of the screen.
        Dim icon As Sprite = frame.Sprites.First(Function(s) s.Texture Is hud.RadioList(0).textureImg)
        Assert.Equal(960, icon.X, 1)
        ' The screen is 1080 high, so height_Coef is 1080 / 1050 and the ring's 350 becomes 360
        ' below the middle at 540. X stays at the middle, 960.
        Assert.Equal(540 + 360, icon.Y, 1)
    End Sub

    <Fact()> Public Sub Wheel_OpensInARunningVehicleWhileTheKeyIsHeld()
        openWheel()
        Assert.Equal(0, Game.TimeScale)
        Assert.False(Game.CameraControlsActive)
        ' NativeDrawn is cleared as each tick begins, so it holds only the last tick's natives,
        ' and the DRAW_RECT line must end with these four arguments.
        Assert.Contains(Game.NativeDrawn, Function(d) d.StartsWith("DRAW_RECT ") AndAlso d.EndsWith(" 97 180 214 75"))
        Assert.Equal(20, Game.NativeDrawn.Where(Function(d) d.StartsWith("DRAW_SPRITE ")).Count())
    End Sub

    <Fact()> Public Sub Wheel_StaysShutOnFootWithTheEngineOffOrWhenDead()
        hud = New VRadioHUD()
        Dim character As Ped = Game.LocalPlayer.Character
        Game.PressedKeys.Add(Keys.Q)
        ' The key is held on foot, then in a car with the engine off, then in a running car with
        ' no health, and it must not open the wheel in any of these cases.
        play(3)
        Assert.Equal(1, Game.TimeScale)
        character.CurrentVehicle = New Vehicle()
        play(3)
        Assert.Equal(1, Game.TimeScale)
        character.CurrentVehicle.EngineRunning = True
        character.Health = 0
        play(3)
        Assert.Equal(1, Game.TimeScale)
        Assert.True(Game.CameraControlsActive)
    End Sub

    ''' <summary>
    ''' In the M_Y_COP row the episode gives neither the TBOGT tint nor an overlay. Its empty
    ''' overlay matches no field, so every overlay count must be 0.
    ''' </summary>
    <Theory()>
    <InlineData("PLAYER", GameEpisode.GTAIV, " 97 180 214 75", "texNikoSel")>
    <InlineData("PLAYER", GameEpisode.TLAD, " 253 164 94 45", "texJohnnySel")>
    <InlineData("PLAYER", GameEpisode.TBOGT, " 173 234 177 45", "texLuisSel")>
    <InlineData("M_Y_COP", GameEpisode.TBOGT, " 97 180 214 75", "")>
    Public Sub Wheel_TintAndOverlayFollowTheCharacter(ByVal model As String, ByVal episode As GameEpisode, ByVal tint As String, ByVal overlay As String)
        Game.LocalPlayer.Model = New Model(model)
        Game.CurrentEpisode = episode
        openWheel()
        Assert.Contains(Game.NativeDrawn, Function(d) d.StartsWith("DRAW_RECT ") AndAlso d.EndsWith(tint))
        For Each field As String In {"texNikoSel", "texLuisSel", "texJohnnySel"}
            Assert.Equal(If(field = overlay, 1, 0), drawn(texture(field)))
        Next
    End Sub

    <Fact()> Public Sub Pointer_SelectsTheStationItPointsAt()
        openWheel()
        Assert.Equal({"Radio Off"}, frame.Texts)
        movePointer(0, 60)
        Assert.Equal({"The Vibe 98.8"}, frame.Texts)
        Assert.Equal(1, drawn(texture("txtArrow")))
        Assert.Equal(1, drawn(texture("texNikoSel")))
        For Each radio As VRadioHUD.TRadio In hud.RadioList
            ' The selected station's icon appears four times in the frame and every other icon
            ' once.
            Assert.Equal(If(radio Is hud.RadioList(1), 4, 1), drawn(radio.textureImg))
        Next
    End Sub

    <Fact()> Public Sub Pointer_IsClampedToTheScreen()
        openWheel()
        ' From Radio Off's icon at (840, 875), far left and 135 px down stops on the left edge at
        ' (0, 1010), which points at heading 60, The Vibe's slot.
        Game.Mouse.MovementPixel = New Point(-100000, 45)
        play(2)
        Assert.Equal({"The Vibe 98.8"}, frame.Texts)
    End Sub

    <Fact()> Public Sub Pointer_LeavesTheSlotOfAStationWithoutAnIconEmpty()
        File.Delete(Path.Combine("scripts", "VRadioHUD", "liberty_rock.png"))
        openWheel()
        ' Entry 3 keeps heading 180, straight above the middle, though entry 2 has no icon.
        Assert.Equal(525 - 350, frame.Sprites.First(Function(s) s.Texture Is hud.RadioList(3).textureImg).Y, 1)
        ' Heading 120 is entry 2's empty slot, so the pointer rests there with no station named.
        movePointer(0, 120)
        Assert.Empty(frame.Texts)
    End Sub

    <Fact()> Public Sub Release_TunesTheChosenStationAndKeepsItForASecond()
        openWheel()
        movePointer(0, 60)
        Game.PressedKeys.Clear()
        play(1)
        Assert.Equal(1, Game.TimeScale)
        Assert.True(Game.CameraControlsActive)
        Assert.Equal("THE_VIBE", Game.RadioStation)
        ' The game changes station right after the release, and the next tick puts the chosen
        ' station back.
        Game.RadioStation = "VLADIVOSTOK"
        play(1)
        Assert.Equal("THE_VIBE", Game.RadioStation)
    End Sub

    <Fact()> Public Sub Release_OnSlotZeroAcrossTheWrapMutesTheRadio()
        Game.RadioStation = "THE_VIBE"
        openWheel()
        ' Heading 355 lies just short of 360, across the wrap from 0, and still counts as Radio
        ' Off's slot.
        movePointer(60, 355)
        Assert.Equal({"Radio Off"}, frame.Texts)
        Game.PressedKeys.Clear()
        play(1)
        Assert.True(Game.RadioMuted)
        Assert.False(Game.FrontendRadio)
    End Sub

    <Fact()> Public Sub GameStationChange_IsFollowedByTheWheel()
        openWheel()
        Game.PressedKeys.Clear()
        ' The game retunes while the wheel is shut; on reopening, the wheel names that station.
        Game.RadioStation = "K109_THE_STUDIO"
        play(1)
        Game.PressedKeys.Add(Keys.Q)
        play(2)
        Assert.Equal({"K109 The Studio"}, frame.Texts)
    End Sub

    <Fact()> Public Sub LoadFailure_ShowsItsReasonFor150FramesAndTheWheelStaysShut()
        File.Delete(Path.Combine("scripts", "VRadioHUD", "arrow.png"))
        openWheel()
        Assert.Equal(1, Game.TimeScale)
        Assert.Contains(frame.Texts, Function(t) t.Contains("arrow.png"))
        Assert.Equal(Color.FromArgb(100, 0, 0, 0), frame.RectangleColors.Single())
        ' openWheel raised 3 frames, so 147 more makes 150 frames with the message, and the 151st
        ' frame is empty.
        play(147)
        Assert.NotEmpty(frame.Texts)
        play(1)
        Assert.Empty(frame.Texts)
    End Sub

    <Fact()> Public Sub BlankMessage_NeverShows()
        hud = New VRadioHUD()
        GetType(VRadioHUD).GetMethod("msg", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(hud, {"   ", 3000})
        play(1)
        Assert.Empty(frame.Texts)
    End Sub

    <Fact()> Public Sub Controller_ReportsThePadThroughTheNatives()
        Dim pad As New XControls()
        Assert.False(pad.usingController)
        Game.ControllerInUse = True
        Game.ButtonsHeld.Add(4)
        Game.RightStick = New Point(120, -30)
        ' Runs only through the stub natives, with no VRadioHUD. Button 5 is not held, and the
        ' stick pointers receive the right stick's values.
        pad.UpdateAnalogueSticksData(0)
        Assert.True(pad.usingController)
        Assert.True(pad.isButtonDown(4, XControls.ltState.JustPressed))
        Assert.False(pad.isButtonDown(5, XControls.ltState.JustPressed))
        Assert.Equal(120, pad.rightStick_x.Value)
        Assert.Equal(-30, pad.rightStick_y.Value)
    End Sub

    <Fact()> Public Sub Controller_OpensOnceTheButtonIsHeldAcrossTicksAndSteersWithTheStick()
        hud = New VRadioHUD()
        Game.LocalPlayer.Character.CurrentVehicle = New Vehicle With {.EngineRunning = True}
        Game.ControllerInUse = True
        Game.ButtonsHeld.Add(4)
        Game.RightStick = New Point(110, -64)
        ' Two ticks with the button held still leave the wheel shut; it is open after four.
        play(2)
        Assert.Equal(1, Game.TimeScale)
        play(2)
        Assert.Equal(0, Game.TimeScale)
        Assert.Equal({"K109 The Studio"}, frame.Texts)
        ' A reading of 100 or less leaves the pointer where it was.
        Game.RightStick = New Point(50, 50)
        play(1)
        Assert.Equal({"K109 The Studio"}, frame.Texts)
        Game.ButtonsHeld.Clear()
        play(1)
        Assert.Equal("K109_THE_STUDIO", Game.RadioStation)
    End Sub

    <Fact()> Public Sub Settings_AMissingKeyGetsItsDefaultWrittenAndASavedValueStays()
        Dim ini As String = Path.Combine("scripts", "VRadioHUD.ini")
        ' Before the script loads, MouseSensitivity is removed and HUDKey is changed to W. Loading
        ' must then write back the missing default and keep the saved W.
        File.WriteAllLines(ini, File.ReadAllLines(ini).Where(Function(l) Not l.StartsWith("MouseSensitivity")).Select(Function(l) l.Replace("HUDKey=Q", "HUDKey=W")))
        hud = New VRadioHUD()
        Assert.Contains("MouseSensitivity=1", File.ReadAllLines(ini))
        Assert.Contains("HUDKey=W", File.ReadAllLines(ini))
    End Sub

End Class
