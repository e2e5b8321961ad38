''' <summary>
''' The outcome of an order: whether it succeeded, a value the order hands back, the battle it
''' started (BattleUnit -1 = none) and the path it moved along.
''' </summary>
Public Class OrderResult
    Public OK As Boolean
    Public Data As Integer
    Public BattleX As Integer
    Public BattleY As Integer
    Public BattleMap As Integer
    Public BattleUnit As Integer = -1
    Public BattleIntercept As Boolean
    Public BattleBreakContact As Boolean
    Public CList As CoordList

    Public Sub New()
        CList = New CoordList
    End Sub
End Class
