' Stand-in for the play-by-e-mail service: part of the client of a game's server, which cannot
' be had.

''' <summary>A news or personal message from the play-by-e-mail server.</summary>
Public Class Pbem3ServerMessageClass
    Public MessageID As Integer
    Public Subject As String = ""
    Public MessageText As String = ""
    Public Viewed As Boolean
End Class
