''' <summary>A historical unit (formation or HQ record): names, commander, traits, officer cards and counter look.</summary>
<Serializable()> Public Class HistoricalUnitClass
    Public ID As Integer
    Public Name As String = ""
    ' Short name shown on the counter.
    Public CounterString As String = ""
    ' NATO counter number, -1 for none.
    Public Counter As Integer = -1
    ' 1 unit; 5 and above an HQ of that level.
    Public Type As Integer = 1
    Public People As Integer = -1
    ' People whose graphics override, -1 for none.
    Public UsePeopleGfx As Integer = -1
    Public TempRegime As Integer = -1
    Public BattleGroup As Integer = -1
    Public AIlist As Integer
    Public CommanderName As String = ""
    Public CommanderSpriteID As Integer = -1
    Public Descript As String = ""
    Public PP As Integer
    Public StaffSize As Integer
    Public CombatMod As Integer
    Public StartSize As Integer
    Public SmallGfx As Integer = -1
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    ' Per sub-part 0-9: unit template (-1 none) and designation picture indices.
    Public SubParts() As Integer
    Public Designation() As Integer
    Public DesignationSmall() As Integer
    ' Traits: HisVarCount is the last used index.
    Public HisVarCount As Integer = -1
    Public HisVarType() As Integer
    Public HisVarValue() As Integer
    Public HisVarNato() As Integer
    Public HisVarSmall() As Integer
    ' Officer cards: in hand, and in the deck with their chance in %.
    Public HandCardCounter As Integer = -1
    Public HandCard() As Integer
    Public DeckCardCounter As Integer = -1
    Public DeckCard() As Integer
    Public DeckChance() As Integer

    Public Sub New()
        ReDim SubParts(9)
        For i As Integer = 0 To SubParts.GetUpperBound(0)
            SubParts(i) = -1
        Next
        ReDim Designation(9)
        ReDim DesignationSmall(9)
        ReDim HisVarType(0)
        ReDim HisVarValue(0)
        ReDim HisVarNato(0)
        ReDim HisVarSmall(0)
        ReDim HandCard(0)
        ReDim DeckCard(0)
        ReDim DeckChance(0)
    End Sub

    ''' <summary>Value of the trait of type varType, 0 when the unit lacks it.</summary>
    Public Function GiveHisVarValue(ByVal varType As Integer) As Integer
        For i As Integer = 0 To HisVarCount
            If HisVarType(i) = varType Then Return HisVarValue(i)
        Next
        Return 0
    End Function
End Class
