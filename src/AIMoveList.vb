''' <summary>The computer player's list of planned moves.</summary>
Public Class AIMoveList
End Class
