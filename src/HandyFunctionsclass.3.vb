' The combat helpers.
Partial Public Class HandyFunctionsclass

    Public Function GetEffectiveRecon(ByVal recon As Integer) As Integer
        Throw New NotImplementedException() ' issue 8: combat recon
    End Function

    ''' <summary>May the unit attack the target hex; .Data = partial share 1-99 %.</summary>
    Public Function CanDoLandAttack2(ByVal unr As Integer, ByVal target As Coordinate) As OrderResult
        Throw New NotImplementedException() ' issue 8: combat eligibility
    End Function

    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal flag As Boolean) As Boolean
        Throw New NotImplementedException() ' issue 8: combat eligibility
    End Function

    ''' <summary>Units that fire at a unit moving into (x, y).</summary>
    Public Function GetInterceptFireUnits(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxUnits As Integer) As UnitList
        Throw New NotImplementedException() ' issue 8: intercept fire
    End Function

    ''' <summary>Odds simulation for the attack being prepared in EditObj.</summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    Public Function CombatPreviewStats_v2(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    Public Function GetUnitHiddenTroopsPercWhenCombat(ByVal units As UnitList, ByVal ranged As Boolean) As Integer
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    ''' <summary>Attack bonus for attacks from several sides.</summary>
    Public Function GetConcentricBonus(ByVal sides As Neighbours, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Single
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function

    Public Function GetConcentricBonus2Prognosis(ByVal withArtillery As Boolean, ByVal flag As Boolean) As Single
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function

    Public Function maxAttackStackPrognosis(ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function
End Class
