' A plain stand-in for the game's .NET script host (namespace GTA), which cannot be had here. It
' holds only the members that the script calls. It renders nothing and plays no game: its state is
' a set of shared fields that the host (the README's example and the tests) sets and reads back, and
' one frame's drawing is kept so that the host can see what the script drew.

Namespace GTA

    ''' <summary>The base of a script. The host creates it, then raises Tick and PerFrameDrawing.</summary>
    Public Class Script
        Public Event Tick As EventHandler
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        Public Property Interval As Integer
        Public ReadOnly Settings As SettingsFile

        Public Sub New()
            Settings = New SettingsFile(Path.Combine("scripts", Me.GetType().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Protected Sub Wait(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Protected Shared Function Exists(ByVal obj As Object) As Boolean
            Return obj IsNot Nothing
        End Function

        ''' <summary>The host's part: one tick. What the natives drew before it is cleared, and the
        ''' mouse movement is used up by it.</summary>
        Public Sub RaiseTick()
            Game.NativeDrawn.Clear()
            RaiseEvent Tick(Me, EventArgs.Empty)
            Game.Mouse.MovementPixel = Point.Empty
        End Sub

        ''' <summary>The host's part: one frame. It returns what the script drew in it.</summary>
        Public Function RaiseFrame() As Graphics
            Dim e As New GraphicsEventArgs()
            RaiseEvent PerFrameDrawing(Me, e)
            Return e.Graphics
        End Function
    End Class

    ''' <summary>An ini file, read on every call and written through on every change.</summary>
    Public Class SettingsFile
        Private ReadOnly fileName As String

        Public Sub New(ByVal fileName As String)
            Me.fileName = fileName
        End Sub

        Private Function readLines() As List(Of String)
            Return New List(Of String)(If(File.Exists(fileName), File.ReadAllLines(fileName), New String() {}))
        End Function

        ' Returns the line of the key in the category, or -1. sectionEnd is the line after the
        ' category's last entry, or -1 when there is no such category.
        Private Function find(ByVal lines As List(Of String), ByVal name As String, ByVal category As String, ByRef sectionEnd As Integer) As Integer
            Dim inCategory As Boolean = False
            sectionEnd = -1
            For i As Integer = 0 To lines.Count - 1
                Dim line As String = lines(i).Trim()
                If line.StartsWith("[") Then
                    inCategory = String.Equals(line, "[" & category & "]", StringComparison.OrdinalIgnoreCase)
                    If inCategory Then sectionEnd = i + 1
                ElseIf inCategory AndAlso line.Contains("=") Then
                    sectionEnd = i + 1
                    If String.Equals(line.Split("="c)(0).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
            Next
            Return -1
        End Function

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            Dim lines As List(Of String) = readLines()
            Dim i As Integer = find(lines, name, category, 0)
            If i < 0 Then Return defaultValue
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As String)
            Dim lines As List(Of String) = readLines()
            Dim sectionEnd As Integer
            Dim i As Integer = find(lines, name, category, sectionEnd)
            If i >= 0 Then
                lines(i) = name & "=" & value
            ElseIf sectionEnd >= 0 Then
                lines.Insert(sectionEnd, name & "=" & value)
            Else
                lines.Add("[" & category & "]")
                lines.Add(name & "=" & value)
            End If
            File.WriteAllLines(fileName, lines)
        End Sub
    End Class

    ''' <summary>The stand-in game's state. The natives in GTA.Native read and write it too.</summary>
    Public Class Game
        Public Shared LocalPlayer As New Player()
        Public Shared CurrentEpisode As GameEpisode = GameEpisode.GTAIV
        Public Shared Resolution As New Size(1680, 1050)
        Public Shared TimeScale As Single = 1
        Public Shared ReadOnly Mouse As New GTA.Mouse()
        Public Shared ReadOnly PressedKeys As New List(Of Keys)
        Public Shared CameraControlsActive As Boolean = True
        Public Shared RadioMuted As Boolean
        Public Shared FrontendRadio As Boolean = True
        Public Shared RadioStation As String = ""
        Public Shared ControllerInUse As Boolean
        Public Shared ReadOnly ButtonsHeld As New List(Of Integer)
        Public Shared RightStick As Point
        ''' <summary>The drawing natives called since the last tick began, a line each.</summary>
        Public Shared ReadOnly NativeDrawn As New List(Of String)

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return PressedKeys.Contains(key)
        End Function
    End Class

    Public Class Mouse
        Public MovementPixel As Point
    End Class

    Public Enum GameEpisode
        GTAIV
        TLAD
        TBOGT
    End Enum

    Public Class Player
        Public Model As New GTA.Model("PLAYER")
        Public Character As New Ped()
    End Class

    Public Class Ped
        Public Health As Integer = 200
        Public CurrentVehicle As Vehicle
        Public ReadOnly Animation As New PedAnimation()

        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
    End Class

    Public Class PedAnimation
        Private playing As String

        Public Sub Play(ByVal animSet As AnimationSet, ByVal animName As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            ' This stub keeps only the name. The set, speed and flags are ignored and the
            ' animation never ends, so isPlaying stays true for the last name played. The script
            ' host plays the animation in the game.
            playing = animName
        End Sub

        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal animName As String) As Boolean
            Return playing = animName
        End Function
    End Class

    Public Class AnimationSet
    End Class

    Public Enum AnimationFlags
        None
    End Enum

    Public Class Vehicle
        Public EngineRunning As Boolean
    End Class

    Public Structure Model
        Public ReadOnly Hash As Integer

        Public Sub New(ByVal name As String)
            ' The hash here is .NET's string hash of the lowercased name, not the game's model
            ' hash, so it only matches other Model values built in the same process.
            Hash = name.ToLowerInvariant().GetHashCode()
        End Sub
    End Structure

    Public Class Texture
        ''' <summary>
        ''' The bytes are ignored in this stub, while the script host turns them into a texture the
        ''' game can draw.
        ''' </summary>
        Public Sub New(ByVal data As Byte())
        End Sub
    End Class

    Public Class Font
    End Class

    <Flags()> Public Enum TextAlignment
        Center = 1
        VerticalCenter = 2
        WordBreak = 4
    End Enum

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New GTA.Graphics()
    End Class

    ''' <summary>One frame. Nothing is rendered: what the script draws is kept.</summary>
    Public Class Graphics
        Public ReadOnly Sprites As New List(Of Sprite)
        Public ReadOnly Texts As New List(Of String)
        Public ReadOnly RectangleColors As New List(Of Color)

        Public Sub DrawSprite(ByVal texture As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single, Optional ByVal color As Color = Nothing)
            ' Only the texture and position are kept. Size, rotation and color are dropped, and
            ' unlike the script host nothing reaches the screen.
            Sprites.Add(New Sprite With {.Texture = texture, .X = x, .Y = y})
        End Sub

        ''' <summary>
        ''' The rectangle, alignment, color and font are ignored; only the text is recorded.
        ''' </summary>
        Public Sub DrawText(ByVal text As String, ByVal rect As RectangleF, ByVal alignment As TextAlignment, ByVal color As Color, ByVal font As Font)
            Texts.Add(text)
        End Sub

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color)
            Texts.Add(text)
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            RectangleColors.Add(color)
        End Sub
    End Class

    Public Structure Sprite
        Public Texture As Texture
        Public X As Single
        Public Y As Single
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal scale As Single) As Vector3
            Return New Vector3(a.X * scale, a.Y * scale, a.Z * scale)
        End Operator

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Return v * (1 / Math.Sqrt(v.X * v.X + v.Y * v.Y + v.Z * v.Z))
        End Function
    End Structure

    Public Class Helper
        Public Shared Function DegreeToRadian(ByVal degree As Single) As Single
            Return degree * Math.PI / 180
        End Function

        ''' <summary>Heading 0 points along +Y. The result lies between -180 and 180 degrees.</summary>
        Public Shared Function DirectionToHeading(ByVal direction As Vector3) As Single
            Return Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI
        End Function

        Public Shared Function HeadingToDirection(ByVal heading As Single) As Vector3
            Dim radian As Single = DegreeToRadian(heading)
            Return New Vector3(-Math.Sin(radian), Math.Cos(radian), 0)
        End Function
    End Class

    Public Class KeyEventArgs
    End Class

    Public Class ConsoleEventArgs
    End Class

    Public Class ObjectCollection
    End Class

End Namespace

Namespace GTA.Native

    Public Class Pointer
        Public Value As Integer
    End Class

    ''' <summary>The game's natives, answered from the stand-in game's state. Names are
    ''' case-insensitive; a native that nothing here answers throws.</summary>
    Public Class [Function]
        Private Shared ReadOnly textureHandles As New Dictionary(Of String, Integer)

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
            Return CType([Call](name, args), T)
        End Function

        Public Shared Function [Call](ByVal name As String, ByVal ParamArray args() As Object) As Object
            name = name.ToUpperInvariant()
            Select Case name
                Case "SET_GAME_CAMERA_CONTROLS_ACTIVE"
                    Game.CameraControlsActive = (args(0) <> 0)
                Case "DRAW_SPRITE", "DRAW_RECT", "DRAW_SPRITE_FRONT_BUFF"
                    Game.NativeDrawn.Add(name & " " & String.Join(" ", args))
                Case "MUTE_POSITIONED_RADIO"
                    Game.RadioMuted = (args(0) <> 0)
                Case "ENABLE_FRONTEND_RADIO", "DISABLE_FRONTEND_RADIO"
                    Game.FrontendRadio = (name = "ENABLE_FRONTEND_RADIO")
                Case "RETUNE_RADIO_TO_STATION_NAME"
                    Game.RadioStation = args(0)
                Case "GET_PLAYER_RADIO_STATION_NAME"
                    Return Game.RadioStation
                Case "LOAD_TXD", "GET_TEXTURE"
                    Dim key As String = (name & " " & String.Join(" ", args)).ToUpperInvariant()
                    If Not textureHandles.ContainsKey(key) Then textureHandles(key) = textureHandles.Count + 1
                    Return textureHandles(key)
                Case "IS_USING_CONTROLLER"
                    Return Game.ControllerInUse
                Case "IS_BUTTON_PRESSED"
                    ' The pad number in args(0) is ignored here, so a held button counts on every
                    ' pad, while the game answers for the pad it is given.
                    Return Game.ButtonsHeld.Contains(args(1))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    ' Only the right stick's pointers are written and the left stick's are left
                    ' untouched, whereas the game fills all four.
                    args(3).Value = Game.RightStick.X
                    args(4).Value = Game.RightStick.Y
                Case Else
                    Throw New NotSupportedException(name)
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
