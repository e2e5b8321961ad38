''' <summary>
''' Screen 12, the start menu: one window with the entries to start the sample game, load a saved
''' game, open the play-by-e-mail window and quit.
''' </summary>
Public Class StartMenuScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        AddMenu()
    End Sub

    Private Sub AddMenu()
        Dim win As New StartMenuWindowClass(Game)
        AddWindow(win, (Game.ScreenWidth - win.OwnBitmap.Width) \ 2, (Game.ScreenHeight - win.OwnBitmap.Height) \ 2, 12)
    End Sub

    ''' <summary>View 92 is the play-by-e-mail window, centred in place of the menu.</summary>
    Public Overrides Function MakeView(ByVal nr As Integer) As Boolean
        Select Case nr
            Case 92
                If WindowPresent(GetType(PbemInitializeWindowClass)) Then Return True
                RemoveWindow(12)
                Dim win As New PbemInitializeWindowClass(Game)
                AddWindow(win, (Game.ScreenWidth - win.OwnBitmap.Width) \ 2, (Game.ScreenHeight - win.OwnBitmap.Height) \ 2, 92)
                Return True
            Case 91
                ' This program has no play-by-e-mail screen: the menu comes back in its place.
                If WindowCounter = -1 Then AddMenu()
                Return False
        End Select
        Return False
    End Function
End Class
