Option Strict On

Partial Public Class AITheater

    ''' <summary>
    ''' One column of the first pass of GetEnemyMove (run by Parallel.For): fills damageMatrix(col, y)
    ''' with the owner-2 strength able to strike each active owner-1 hex of column col.
    ''' </summary>
    Private Sub ApplyDamage(ByVal col As Integer, ByVal damageMatrix(,) As Integer, ByVal moveActiveMask(,) As Boolean, ByVal tOwner As AIMatrix, ByVal tTroops As AIMatrix, ByVal DiminishForMultipleTarget As Boolean, ByVal RANGE As Integer, ByVal notAdjustedForEnemyMoveMatrix As Boolean, ByVal skipRiverAndSuchChecks As Boolean)
        Throw New NotImplementedException() ' issue 9: ApplyDamage, enemy strike pass of GetEnemyMove
    End Sub
End Class
