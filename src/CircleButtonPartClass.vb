''' <summary>
''' A round mode button of the bottom bar: a circle of the size of tdestrect filled in tcolor with
''' a rim in tcolorhigh, and the sprite's tsourcerect in its middle. For a move-type button the
''' sprite is a move-type logo and the troop type, people, unit and maximum weight are given;
''' other buttons pass -1 for these.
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

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim w As Integer = DestRect.Width
        Dim h As Integer = DestRect.Height
        DrawMod.DrawFilledCircle(g, 1, 1, w - 3, h - 3, ButtonColor.R, ButtonColor.G, ButtonColor.B, ButtonColor.A)
        DrawMod.DrawCircle(g, 1, 1, w - 3, h - 3, ButtonColorHigh.R, ButtonColorHigh.G, ButtonColorHigh.B, ButtonColorHigh.A, 2)
        Dim sw As Integer = Math.Min(SourceRect.Width, w - 6)
        Dim sh As Integer = Math.Min(SourceRect.Height, h - 6)
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(SpriteID), SourceRect, New Rectangle((w - sw) \ 2, (h - sh) \ 2, sw, sh))
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
