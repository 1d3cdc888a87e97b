''' <summary>The type of VRadioHUD's field myNative. Nothing calls a member of it.</summary>
Public Class SomeNativeCalls
End Class
