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

    ''' <summary>Builds TempCounter and TempCounterHigh: the blank counter in the regime's colour, and a lighter one.</summary>
    Public Sub DoTempCounter()
        TempCounter = TintedCounter(DrawMod.TGame.DEFAULTCOUNTER, 0)
        TempCounterHigh = TintedCounter(DrawMod.TGame.DEFAULTCOUNTER, 40)
    End Sub

    Public Sub DoTempCounterBig()
        TempCounterBig = TintedCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 0)
        TempCounterBigHigh = TintedCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 40)
    End Sub

    Public Sub DoTempCounterSmall()
        TempCountersmall = TintedCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 0)
        TempCountersmallHigh = TintedCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 40)
    End Sub

    Private Function TintedCounter(ByVal sprite As Integer, ByVal lighten As Integer) As Bitmap
        Dim src As Bitmap = BitmapStore.GetBitmap(sprite, 0)
        Dim bmp As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Using g As Graphics = Graphics.FromImage(bmp)
            DrawMod.Draw(g, src, 0, 0, Math.Min(255, Red + lighten) / 255.0F - 1, Math.Min(255, Green + lighten) / 255.0F - 1, Math.Min(255, Blue + lighten) / 255.0F - 1, 1)
        End Using
        Return bmp
    End Function
End Class
