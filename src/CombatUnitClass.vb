''' <summary>One unit taking part in a battle (an entry of CombatClass.UList).</summary>
Public Class CombatUnitClass
    Public UNr As Integer = -1
    ' 1 attacker, 0 defender
    Public Uattacker As Integer
    ' Round in which the unit arrived by Fire Brigade Mode; 0 = there from the start
    Public UfbmRoundEnter As Integer
    Public URetreat As Integer
    Public URetreated As Integer
    ' 1 orderly; 2-4 stuck or out of AP; 5 panic
    Public URetreatMode As Integer
    Public UBreaks As Boolean
    ' 1 = destroyed
    Public UDead As Integer
    Public UApSpend As Integer
    Public UDice As Integer
    Public UpartialAttack As Boolean
    Public UDefIntercept As Boolean
    Public USupportInterceptFire As Boolean
End Class
