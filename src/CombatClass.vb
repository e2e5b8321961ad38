''' <summary>
''' One battle: the units and troop items on both sides, round by round, and its result.
''' </summary>
Public Class CombatClass
    Private game As GameClass

    ' 1/2/9/10 land battle; 3/4 artillery or intercept fire; 5/6 air strike; 11 ambush; 13 air recon
    Public CombatType As Integer
    Public AttackerRegime As Integer = -1
    ' -1 = none
    Public DefenderRegime As Integer = -1
    Public TargetX As Integer
    Public TargetY As Integer
    Public CombatRound As Integer
    ' 0 running, 1 attacker won, 2 defender held, 3 standoff
    Public BattleEnded As Integer
    Public AttackerDice As Integer
    Public DefenderDice As Integer
    Public InterceptFire As Boolean
    Public breakContactFire As Boolean
    ' Snapshots at the start: the location's structural points and the defender's LIS points
    Public initialStrucDam As Integer
    Public initialLis6 As Integer
    Public attBattleReport As BattleReportClass

    Public UCounter As Integer = -1
    Public UList() As CombatUnitClass = New CombatUnitClass(-1) {}
    Public ICounter As Integer = -1
    Public IList() As CombatIndividualClass = New CombatIndividualClass(-1) {}

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Sets up the battle for target with the attacking units and the order type (99 = intercept fire).</summary>
    Public Function Init(ByVal target As Coordinate, ByVal mode As Integer, ByVal units As UnitList, ByVal orderType As Integer) As OrderResult
        Throw New NotImplementedException() ' issue 8: combat engine
    End Function

    ''' <summary>Resolves one round.</summary>
    Public Sub DoRound()
        Throw New NotImplementedException() ' issue 8: combat engine
    End Sub

    ''' <summary>Commits the result to the game.</summary>
    Public Sub EndBattle()
        Throw New NotImplementedException() ' issue 8: combat engine
    End Sub
End Class
