''' <summary>
''' What a screen hands back to Form1: a screen to switch to (-1 for none) and whether to repaint.
''' </summary>
Public Class ScreenReturnClass
    Public NewScreen As Integer = -1
    Public flag As Boolean
End Class
