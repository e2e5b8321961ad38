' Stand-in for the play-by-e-mail service: part of the client of a game's server, which cannot
' be had.

''' <summary>What a Pbem3Class Task_* call reports: a log of lines and whether it failed.</summary>
Public Class Pbem3StatusClass
    Public logList As SimpleStringList = New SimpleStringList
    Public errorOccured As Boolean
    Public errorString As String = ""
    Public finishOccured As Boolean
End Class
