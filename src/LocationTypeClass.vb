''' <summary>A type of location: supply role, structure, production and pictures.</summary>
<Serializable()> Public Class LocationTypeClass
    Public Name As String = ""
    Public isSupplySource As Boolean
    Public isSupplyBase As Boolean
    Public maxSupply As Integer
    Public maxFuel As Integer
    Public supplyRange As Integer
    Public maxEvacuate As Integer
    Public maxDestroy As Integer
    Public Logistical As Integer
    Public MaxProd As Integer
    Public StructuralPts As Integer
    Public AutoRecoverPts As Integer
    Public Invincible As Boolean
    ' Location type it turns into when destroyed, -1 none.
    Public OnDestructLT As Integer = -1
    Public cityLevel As Integer
    ' Small picture index: a strip of 128x96 frames, one per supply base mode.
    Public SmallGraphic As Integer = -1
    ' Landscape picture override.
    Public PictureLT As Integer = -1
    Public PictureSprite As Integer = -1
    ' Landscape and sprite written on the hex when placed, -1 none.
    Public OverdrawLTNr As Integer = -1
    Public OverdrawSpriteNr As Integer = -1

    Public Sub New()
    End Sub
End Class
