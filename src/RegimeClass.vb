''' <summary>A regime (side): name, colours, relations, resources, messages, cards and computer-player settings.</summary>
<Serializable()> Public Class RegimeClass
    Public Name As String = ""
    Public People As Integer
    Public AI As Boolean
    Public Sleep As Boolean
    Public surrenderedInRound As Integer
    Public PbemPlayerID As Integer
    Public id As Integer
    ' Relation to each regime (2 allied or friendly, 0 war), sized by AddRegime.
    Public RegimeRel() As Integer
    ' Resource stock per regime slot.
    Public RegimeSlot() As Integer
    Public ResPts As Integer
    Public ProdBonus As Integer
    Public AIHelpCombat As Integer
    ' Extra AI victory points per hex, one matrix per map.
    Public AIVP() As MapMatrix2
    ' Traffic and logistics points per hex and layer (x, y, layer); layer 6 is congestion.
    Public LisPoints(,,) As Integer
    ' Messages: MessCounter is the last used index.
    Public MessCounter As Integer = -1
    Public MessString() As String
    Public MesStyle() As Integer
    Public MesChosen() As Integer
    Public MesHideFromTab() As Boolean
    ' Action cards in hand: ActionCardCounter is the last used index.
    Public ActionCardCounter As Integer = -1
    Public ActionCard() As Integer
    Public UseAlternateActionCardPics As Boolean
    ' Colours: counter, text and symbol tint, and two extra sets.
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public Red2 As Integer
    Public Green2 As Integer
    Public Blue2 As Integer
    Public Red3 As Integer
    Public Green3 As Integer
    Public Blue3 As Integer
    Public Red4 As Integer
    Public Green4 As Integer
    Public Blue4 As Integer
    Public Mirror As Boolean
    Public ExtraGraphicUse As Integer = -1
    Public NationalIconSprite As Integer = -1
    Public RoundelIconSprite As Integer = -1
    Public HQSpriteNr As Integer = -1
    Public HQSpriteOverrule As Boolean
    ' Cached counter backgrounds, built by DoTempCounter, DoTempCounterBig and DoTempCounterSmall.
    <NonSerialized()> Public TempCounter As Bitmap
    <NonSerialized()> Public TempCounterHigh As Bitmap
    <NonSerialized()> Public TempCounterBig As Bitmap
    <NonSerialized()> Public TempCounterBigHigh As Bitmap
    <NonSerialized()> Public TempCountersmall As Bitmap
    <NonSerialized()> Public TempCountersmallHigh As Bitmap
    ' Delegation state, Nothing when none.
    Public sandAI As SandAIClass

    Public Sub New()
        ReDim RegimeRel(0)
        ReDim RegimeSlot(499)
        ReDim AIVP(0)
        ReDim LisPoints(0, 0, 6)
        ReDim MessString(0)
        ReDim MesStyle(0)
        ReDim MesChosen(0)
        ReDim MesHideFromTab(0)
        ReDim ActionCard(0)
    End Sub

    Public Sub DoTempCounter()
        Throw New NotImplementedException() ' issue 5: counter drawing
    End Sub

    Public Sub DoTempCounterBig()
        Throw New NotImplementedException() ' issue 5: counter drawing
    End Sub

    Public Sub DoTempCounterSmall()
        Throw New NotImplementedException() ' issue 5: counter drawing
    End Sub
End Class
