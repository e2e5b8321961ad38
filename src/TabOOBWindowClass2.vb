''' <summary>
''' The order-of-battle tab. RightSideBar only looks it up (GetWindow) to send it a refresh (4, 9).
''' </summary>
Public Class TabOOBWindowClass2
    Inherits WindowClass

    ' WindowClass has no parameterless constructor, so the class passes its arguments on.
    Public Sub New(ByRef tGame As GameClass, ByVal twidth As Integer, ByVal theight As Integer)
        MyBase.New(tGame, twidth, theight, -1, -1)
    End Sub
End Class
