''' <summary>
''' Screen 12, the start menu: one window with the entries to start the sample game, load a saved
''' game, open the play-by-e-mail window and quit.
''' </summary>
Public Class StartMenuScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        Dim win As New StartMenuWindowClass(tGame)
        AddWindow(win, (tGame.ScreenWidth - win.OwnBitmap.Width) \ 2, (tGame.ScreenHeight - win.OwnBitmap.Height) \ 2, 12)
    End Sub
End Class
