''' <summary>The computer player's turn state kept between turns.</summary>
Public Class NewAIClass
    Public game As GameClass
    ' The regime the AI last played; -1 = none, so the next AI turn starts afresh.
    Public LastRegime As Integer = -1

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
End Class
