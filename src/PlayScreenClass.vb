''' <summary>
''' Screen 11, the play screen: the top bar, the map with the right sidebar at its right, and the
''' bottom bar, with popups over them.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
    End Sub
End Class
