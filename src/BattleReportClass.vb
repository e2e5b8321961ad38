''' <summary>The step-by-step report of a battle (BAT.REP); battleStepCounter -1 = no steps.</summary>
Public Class BattleReportClass
    Public battleStepCounter As Integer = -1
End Class
