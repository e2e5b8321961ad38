''' <summary>An action card: text, cost, target kind and pictures.</summary>
<Serializable()> Public Class ActionCardClass
    Public Title As String = ""
    Public Text As String = ""
    Public MouseOver As String = ""
    Public Category As Integer
    Public ColorScheme As Integer
    ' Political point cost, -1 for none.
    Public PPCost As Integer
    ' Historical variable cost, type -1 for none.
    Public HisVarCostType As Integer = -1
    Public HisVarCostQty As Integer
    ' 1 lower HQs only, 2 units only.
    Public LimitedShow As Integer
    ' Event run before playing, -1 for none.
    Public PreExecuteEvent As Integer = -1
    ' Hex area slot the card targets (-1 none) and the code the area must have.
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer
    Public UnitSelect As Boolean
    Public quickButton As Integer
    Public EventPicNr As Integer = -1
    Public AlternateEventPicNr As Integer = -1
    Public Nato As Integer
    Public SmallGfx As Integer = -1

    Public Sub New()
    End Sub
End Class
