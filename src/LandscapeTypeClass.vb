''' <summary>A landscape type: movement, defence, sea or land, and its pictures.</summary>
<Serializable()> Public Class LandscapeTypeClass
    Public Name As String = ""
    Public IsSea As Boolean
    Public Interior As Boolean
    Public BlackedOut As Boolean
    Public CanBuildRoad As Boolean = True
    Public RoadCostModifier As Single = 1
    Public HidePts As Integer
    Public TempDefenseBonus As Integer
    Public FuzzyOwnerAssured As Boolean
    ' 1 or more: impassable for the computer player.
    Public AIBlock As Integer
    ' Move cost per move type.
    Public MoveCost() As Integer
    ' Defence bonus and its maximum per unit group.
    Public DefBonus() As Integer
    Public DefBonusMax() As Integer
    ' Sprites: BasicSpriteCounter is the last used index of BasicSpriteID and BasicPicID.
    Public BasicSpriteCounter As Integer = -1
    Public BasicSpriteID() As Integer
    Public BasicPicID() As Integer
    Public SidewaysSPriteID1() As Integer
    Public SidewaysSPriteID2() As Integer
    Public SidewaysSPriteID3() As Integer
    Public UseSheet As Boolean
    Public useSheetTexture As Boolean
    Public UsePreHexTexture As Boolean
    Public UsePreHexBorderTexture As Boolean
    Public SheetSpriteID As Integer = -1
    Public SheetTextureID As Integer = -1
    Public PreHexTextureID As Integer = -1
    ' Scene cells (420x240) of event pictures: picture index and cell column and row.
    Public NewGfxSkyEventPic As Integer = -1
    Public NewGfxSkyX As Integer
    Public NewGfxSkyY As Integer
    Public NewGfxBackgroundEventPic As Integer = -1
    Public NewGfxBackgroundX As Integer
    Public NewGfxBackgroundY As Integer
    Public NewGfxWeatherBackgroundEventPic As Integer = -1
    Public NewGfxWeatherBackgroundX As Integer
    Public NewGfxWeatherBackgroundY As Integer
    Public NewGfxForegroundEventPic As Integer = -1
    Public NewGfxForegroundX As Integer
    Public NewGfxForegroundY As Integer
    Public NewGfxWeatherForegroundEventPic As Integer = -1
    Public NewGfxWeatherForegroundX As Integer
    Public NewGfxWeatherForegroundY As Integer

    Public Sub New()
        ReDim MoveCost(99)
        ReDim DefBonus(99)
        ReDim DefBonusMax(99)
        ReDim BasicSpriteID(0)
        ReDim BasicPicID(0)
        ReDim SidewaysSPriteID1(0)
        ReDim SidewaysSPriteID2(0)
        ReDim SidewaysSPriteID3(0)
    End Sub
End Class
