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
    ' River type on the target's side that the attacking unit crosses, -1 none
    Public URiver As Integer = -1
    ' Hex a defender falls back to; -1 when it has none
    Public URetreatX As Integer = -1
    Public URetreatY As Integer = -1
End Class
