''' <summary>
''' The controller, read through the game's natives on pad 0.
''' </summary>
Public Class XControls

    Public Enum ltState
        JustPressed
    End Enum

    Public rightStick_x As New Pointer()
    Public rightStick_y As New Pointer()

    Public Function usingController() As Boolean
        Return Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    ''' <summary>
    ''' True on every tick while the button is held.
    ''' </summary>
    Public Function isButtonDown(ByVal button As Short, ByVal state As ltState) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", 0, button)
    End Function

    ''' <summary>
    ''' Reads both sticks; only the right one is kept. Positions run from about -128 to 127.
    ''' </summary>
    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, New Pointer(), New Pointer(), rightStick_x, rightStick_y)
    End Sub

End Class
