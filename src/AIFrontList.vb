''' <summary>A plan: the computer player's fronts. Counter holds the last used index (-1 when empty).</summary>
Public Class AIFrontList
    Public Counter As Integer
    Public Front() As AIFront

    Public Sub New()
        Counter = -1
        ReDim Front(0)
    End Sub

    Public Sub AddFront(ByVal tfront As AIFront)
        Counter += 1
        If Counter > Front.GetUpperBound(0) Then ReDim Preserve Front(Math.Max(Counter, Front.GetUpperBound(0) * 2 + 1))
        Front(Counter) = tfront
    End Sub

    ''' <summary>The front with this FrontID, or Nothing.</summary>
    Public Function FindFront(ByVal tFrontID As Integer) As AIFront
        Dim nr As Integer = GetFrontNr(tFrontID)
        If nr = -1 Then Return Nothing
        Return Front(nr)
    End Function

    ''' <summary>Index of the front with this FrontID, or -1.</summary>
    Public Function GetFrontNr(ByVal tFrontID As Integer) As Integer
        For i As Integer = 0 To Counter
            If Not Front(i) Is Nothing AndAlso Front(i).FrontID = tFrontID Then Return i
        Next
        Return -1
    End Function
End Class
