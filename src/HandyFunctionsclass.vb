''' <summary>
''' The rules helpers: queries computed from the game's data, and loading a game.
''' </summary>
Public Class HandyFunctionsclass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Loads the game named by Data.LoadGame in place of the current one.</summary>
    Public Sub LoadGameNow()
        Dim path As String = game.Data.LoadGame
        game.Data = DataClass.deserialize(path)
        game.Data.LoadGame = ""
    End Sub
End Class
