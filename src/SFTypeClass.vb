''' <summary>A troop type of sub-formations: combat values, movement, carrying and graphics.</summary>
<Serializable()> Public Class SFTypeClass
    Public Name As String = ""
    Public Ratio As Integer
    Public ModelID As Integer
    Public ReinforcementType As Integer
    Public UnitGroup As Integer
    ' Theater: 1 naval, 2 air.
    Public Theater As Integer
    Public MoveType As Integer
    Public Weight As Integer
    Public CarryCap As Integer
    Public PowerPts As Integer
    Public Attacks As Integer
    Public Frontage As Integer
    Public ArtRange As Integer
    Public directRange As Integer
    Public EP As Integer
    Public EntrenchPower As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Single
    Public SupplyCarry As Integer
    Public FuelCarry As Integer
    Public SupplyForAttack As Integer
    Public SupplyForAttackDef As Integer
    Public FuelForAttack As Integer
    Public FuelForAttackDef As Integer
    Public OutOfFuelAttack As Single
    Public OutOfFuelDefense As Single
    Public OutOfSupplyAttack As Single
    Public OutOfSupplyDefense As Single
    Public TempAvgCombatMatrixAtt As Single
    Public TempAvgCombatMatrixDef As Single
    Public redeployer As Boolean
    Public Unique As Boolean
    Public UsePeopleGraphics As Integer
    Public MoveWAV As String = ""
    ' Attack value against each target unit group, in direct and in ranged (artillery) fire, and defence value against each attacker unit group.
    Public AttackPower() As Integer
    Public AttackArt() As Integer
    Public DefensePower() As Integer
    ' Combat factors per landscape type.
    Public CombatModAtt() As Single
    Public CombatModDef() As Single
    Public AIRoleScore() As Integer
    Public SFTypeVar() As Integer
    ' Graphics.
    Public PicSpriteID As Integer = -1
    Public SidewaysSpriteID As Integer = -1
    Public SidewaysFileName As String = ""
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    Public SymbolSpriteID As Integer = -1
    Public SymbolSprite2ID As Integer = -1
    Public SymbolOverrule As Boolean
    Public SymbolColBigSpriteID As Integer = -1
    Public SymbolColBigSprite2ID As Integer = -1
    Public SymbolColBigFileName As String = ""
    Public SymbolColBigFileName2 As String = ""
    Public BaseColor As Integer
    ' Figurines drawn for this type (Id, Data1..Data4 = x, y, scale %, mirror); may be Nothing.
    Public FigurinesList As SimpleList
    ' People-specific variants: ExtraCounter is the last used index; ExtraCode matches a people or regime ExtraGraphicUse.
    Public ExtraCounter As Integer = -1
    Public ExtraCode() As Integer
    Public ExtraName() As String
    Public ExtraPicSpriteID() As Integer
    Public ExtraSymbolSpriteID() As Integer
    Public ExtraSymbolSprite2ID() As Integer
    Public ExtraSymbolColBigSpriteID() As Integer
    Public ExtraSymbolColBigSprite2ID() As Integer
    Public ExtraSymbolColBigFileName() As String
    Public ExtraSymbolColBigFileName2() As String

    Public Sub New()
        ReDim AttackPower(99)
        ReDim AttackArt(99)
        ReDim DefensePower(99)
        ReDim CombatModAtt(99)
        For i As Integer = 0 To CombatModAtt.GetUpperBound(0)
            CombatModAtt(i) = 1
        Next
        ReDim CombatModDef(99)
        For i As Integer = 0 To CombatModDef.GetUpperBound(0)
            CombatModDef(i) = 1
        Next
        ReDim AIRoleScore(99)
        ReDim SFTypeVar(99)
        ReDim ExtraCode(0)
        ReDim ExtraName(0)
        ReDim ExtraPicSpriteID(0)
        ReDim ExtraSymbolSpriteID(0)
        ReDim ExtraSymbolSprite2ID(0)
        ReDim ExtraSymbolColBigSpriteID(0)
        ReDim ExtraSymbolColBigSprite2ID(0)
        ReDim ExtraSymbolColBigFileName(0)
        ReDim ExtraSymbolColBigFileName2(0)
    End Sub
End Class
