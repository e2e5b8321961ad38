''' <summary>One troop item taking part in a battle (an entry of CombatClass.IList).</summary>
Public Class CombatIndividualClass
    ' 1 attacker, 0 defender
    Public IAttacker As Integer
    ' Index into CombatClass.UList
    Public IUlistNr As Integer = -1
    Public IUnr As Integer = -1
    Public ISFNr As Integer = -1
    Public ISFType As Integer = -1
    Public IKilled As Integer
    Public IRetreat As Integer
    Public IRetreated As Integer
    ' 2 = retreat pending, not yet counted
    Public IRetreatMode As Integer
    Public ICapitulate As Boolean
    Public IBroken As Boolean
    ' Round from which the player sees it; above 999 = never
    Public IvisibleFromRound As Integer
    ' Weight of its last attack
    Public ILastAttackDone As Integer
    Public IRdn As Integer
    Public IXp As Integer
    Public IMor As Integer
    Public IEntrench As Integer
    ' Last round it stood at the front (within its side's stack limit), 0 = never
    Public IFront As Integer
End Class
