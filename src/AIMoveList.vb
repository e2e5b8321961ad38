''' <summary>The computer player's list of planned moves. Counter holds the last used index (-1 when empty).</summary>
Public Class AIMoveList
    Public Counter As Integer
    Public Move() As AIMove
    ''' <summary>True when the list holds artillery orders.</summary>
    Public ArtPresent As Boolean

    Public Sub New()
        Counter = -1
        ReDim Move(0)
    End Sub

    Public Sub AddMove(ByVal tmove As AIMove)
        Counter += 1
        If Counter > Move.GetUpperBound(0) Then
            ReDim Preserve Move(Math.Max(Counter, Move.GetUpperBound(0) * 2 + 1))
        End If
        Move(Counter) = tmove
    End Sub

    ''' <summary>A copy with copies of the moves.</summary>
    Public Function Clone() As AIMoveList
        Dim t As New AIMoveList
        t.ArtPresent = ArtPresent
        For i As Integer = 0 To Counter
            If Move(i) Is Nothing Then
                t.AddMove(Nothing)
            Else
                t.AddMove(Move(i).Clone)
            End If
        Next
        Return t
    End Function
End Class
