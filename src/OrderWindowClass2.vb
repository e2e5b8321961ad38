''' <summary>
''' The order window. The play screen only looks it up (GetWindow) to read MouseInThisWindow.
''' </summary>
Public Class OrderWindowClass2
    Inherits WindowClass

    ' WindowClass has no parameterless constructor, so the class passes its arguments on.
    Public Sub New(ByRef tGame As GameClass, ByVal twidth As Integer, ByVal theight As Integer)
        MyBase.New(tGame, twidth, theight, -1, -1)
    End Sub
End Class
