' Stands in for the game's script host: it creates VRadioHUD as the host does, then plays the game
' from commands typed one a line, raises a few ticks and frames after each, and prints what came of it.
Module Program

    Sub Main()
        Dim hud As New VRadioHUD()
        Dim hudKey As Keys
        ' When the setting names no Keys member, TryParse returns False and leaves hudKey at
        ' Keys.None, so "hold" would then press None.
        [Enum].TryParse(hud.Settings.GetValueString("HUDKey", "Settings", "Q"), hudKey)
        ' The setting string is turned into an Integer by late-bound conversion, so a value that
        ' is not a number throws here, before the loop starts.
        Dim button As Integer = hud.Settings.GetValueString("XBoxControlKey", "Settings", "4")
        Dim line As String = ""
        Do
            ' On the first pass line is empty, so no command runs and the state the script starts
            ' in is printed.
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case If(words.Length > 0, words(0), "")
                Case "drive"
                    Game.LocalPlayer.Character.CurrentVehicle = New Vehicle With {.EngineRunning = True}
                Case "walk"
                    Game.LocalPlayer.Character.CurrentVehicle = Nothing
                Case "hold"
                    Game.PressedKeys.Add(hudKey)
                Case "release"
                    Game.PressedKeys.Clear()
                    Game.ButtonsHeld.Clear()
                Case "move"
                    Game.ControllerInUse = False
                    Game.Mouse.MovementPixel = New Drawing.Point(words(1), words(2))
                Case "pad"
                    Game.ControllerInUse = True
                    Game.ButtonsHeld.Add(button)
                    Game.RightStick = New Drawing.Point(words(1), words(2))
                Case "tune"
                    Game.RadioStation = words(1)
            End Select

            Dim frame As GTA.Graphics = Nothing
            ' Each command gets four tick and frame pairs. RaiseTick zeroes the mouse movement
            ' after the first tick, so "move" shifts only once, while held keys, buttons and the
            ' stick act on all four.
            For i As Integer = 1 To 4
                hud.RaiseTick()
                frame = hud.RaiseFrame()
            Next
            Console.WriteLine("time scale {0}, camera controls {1}, station '{2}', radio {3}, drawn: {4}",
                              Game.TimeScale, If(Game.CameraControlsActive, "on", "off"), Game.RadioStation,
                              If(Game.RadioMuted OrElse Not Game.FrontendRadio, "off", "on"), String.Join(" | ", frame.Texts))
            line = Console.ReadLine()
        Loop Until line Is Nothing
    End Sub

End Module
