''' <summary>
''' The start menu's window: a column of entries, each a mouse region whose data is the entry.
''' </summary>
Public Class StartMenuWindowClass
    Inherits WindowClass

    Public Const NewGame As Integer = 1
    Public Const LoadGame As Integer = 2
    Public Const Pbem As Integer = 3
    Public Const Quit As Integer = 4
    Public Const Editor As Integer = 5
    Private ReadOnly EntryText() As String = {"", "New game", "Load game", "Play by e-mail", "Quit", "Editor"}

    Public Sub New(ByRef tGame As GameClass)
        ' The editor entry stands above the others, and the window grows as much below them, so
        ' that the other entries keep their places on the screen.
        MyBase.New(tGame, 400, 480, 8, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        For i As Integer = 1 To 5
            Dim r As New Rectangle(50, 30 + (i Mod 5) * 75, 300, 50)
            DrawBlock(g, r.X, r.Y, r.Width, r.Height, 90, 80, 60, 255)
            Dim siz As SizeF = g.MeasureString(EntryText(i), game.MarcFont3)
            g.DrawString(EntryText(i), game.MarcFont3, Brushes.White, r.X + (r.Width - siz.Width) / 2, r.Y + (r.Height - siz.Height) / 2)
            AddMouse(r, EntryText(i), "", i)
        Next
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim retval As New WindowReturnClass
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).Right And y > MouseRect(i).Y And y < MouseRect(i).Bottom Then
                Return DoEntry(MouseData(i))
            End If
        Next
        Return retval
    End Function

    ''' <summary>Carries out an entry of the menu.</summary>
    Public Function DoEntry(ByVal entry As Integer) As WindowReturnClass
        Dim retval As New WindowReturnClass
        Select Case entry
            Case NewGame
                game.Data = SampleGame.MakeSampleGame(game)
                retval.AddCommand(3, 11)
            Case LoadGame
                Dim dlg As New OpenFileDialog
                dlg.InitialDirectory = game.AppPath
                If dlg.ShowDialog() = DialogResult.OK Then
                    game.Data.LoadGame = dlg.FileName
                    game.HandyFunctionsObj.LoadGameNow()
                    retval.AddCommand(3, 4)
                End If
            Case Pbem
                retval.AddCommand(2, 92)
            Case Quit
                game.FormRef.Close()
            Case Editor
                ' Round 0 makes the play screen the scenario editor.
                game.Data = SampleGame.MakeSampleGame(game)
                game.Data.Round = 0
                ' The pencils take the map's clicks, not unit orders.
                game.EditObj.udsUnitOrderMode = 0
                retval.AddCommand(3, 11)
        End Select
        retval.SetFlag(True)
        Return retval
    End Function
End Class
