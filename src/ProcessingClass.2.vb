' Playing action cards.
Partial Public Class ProcessingClass

    Public Sub PlayCardPreEvent(ByVal regime As Integer, ByVal slot As Integer)
        Throw New NotImplementedException() ' issue 10: PlayCardPreEvent
    End Sub

    Public Sub PlayCard(ByVal regime As Integer, ByVal slot As Integer, ByVal flag As Boolean)
        Throw New NotImplementedException() ' issue 10: PlayCard
    End Sub
End Class
