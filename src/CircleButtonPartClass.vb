''' <summary>
''' A round mode button of the bottom bar: the sprite's tsourcerect drawn into a circle of the
''' size of tdestrect in tcolor (tcolorhigh when highlighted). For a move-type button the sprite
''' is a move-type logo and the troop type, people, unit and maximum weight are given; other
''' buttons pass -1 for these. Painting is issue 5's; until then the part is blank.
''' </summary>
Public Class CircleButtonPartClass
    Inherits SubPartClass

    Public SpriteID As Integer
    Public SourceRect As Rectangle
    Public DestRect As Rectangle
    Public ButtonColor As Color
    Public ButtonColorHigh As Color
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public SFType As Integer
    Public People As Integer
    Public Unr As Integer
    Public MaxWeight As Integer

    Public Sub New(ByVal tspriteid As Integer, ByVal tsourcerect As Rectangle, ByVal tdestrect As Rectangle, ByVal tcolor As Color, ByVal tcolorhigh As Color, ByVal ttooltip As String, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tsftype As Integer = -1, Optional ByVal tpeople As Integer = -1, Optional ByVal tunr As Integer = -1, Optional ByVal tmaxweight As Integer = -1)
        SpriteID = tspriteid
        SourceRect = tsourcerect
        DestRect = tdestrect
        ButtonColor = tcolor
        ButtonColorHigh = tcolorhigh
        Descript = ttooltip
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        SFType = tsftype
        People = tpeople
        Unr = tunr
        MaxWeight = tmaxweight
        MakeOwnBitmap(tdestrect.Width, tdestrect.Height)
    End Sub
End Class
