''' <summary>
''' The history order window. The play screen only asks whether one is open (WindowPresent).
''' </summary>
Public Class HistoryOrderWindowClass
    Inherits WindowClass

    ' WindowClass has no parameterless constructor, so the class passes its arguments on.
    Public Sub New(ByRef tGame As GameClass, ByVal twidth As Integer, ByVal theight As Integer)
        MyBase.New(tGame, twidth, theight, -1, -1)
    End Sub
End Class
