Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The drawing functions the windows call, drawn with GDI+.
''' Colour factors (r, g, b, a) scale the channels of a picture: 1 keeps it, 0.5 halves it.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public DPIx As Single = 96
    Public DPIy As Single = 96

    ' ---------------------------------------------------------------- pictures

    Public Sub DrawSimple(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        g.DrawImage(bmp, x, y, bmp.Width, bmp.Height)
    End Sub

    ''' <summary>Draws bmp into (x, y, w, h); smooth asks for high-quality scaling.</summary>
    Public Sub DrawScaled(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal smooth As Boolean = False)
        If smooth Then
            Dim oldMode As InterpolationMode = g.InterpolationMode
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(bmp, x, y, w, h)
            g.InterpolationMode = oldMode
        Else
            g.DrawImage(bmp, x, y, w, h)
        End If
    End Sub

    ''' <summary>Draws bmp at (x, y) with each colour channel scaled by 1 + its offset (-1 gives black, 0 keeps it).</summary>
    Public Sub Draw(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal rOff As Single, ByVal gOff As Single, ByVal bOff As Single, ByVal alpha As Single)
        DrawColoured(g, bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), New Rectangle(x, y, bmp.Width, bmp.Height), 1 + rOff, 1 + gOff, 1 + bOff, alpha, Nothing)
    End Sub

    ''' <summary>Draws the part (0, 0, sw, sh) of bmp into (x, y, w, h) with colour factors.</summary>
    Public Sub DrawScaledColorized2(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal sw As Integer, ByVal sh As Integer, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        DrawColoured(g, bmp, New Rectangle(0, 0, sw, sh), New Rectangle(x, y, w, h), r, gr, b, a, Nothing)
    End Sub

    Public Sub DrawSimplePart2(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle)
        g.DrawImage(bmp, dstRect, srcRect, GraphicsUnit.Pixel)
    End Sub

    Public Sub DrawSimplePart2Coloured(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        DrawColoured(g, bmp, srcRect, dstRect, r, gr, b, a, Nothing)
    End Sub

    Public Sub DrawSimplePart2ColouredNew(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        DrawColoured(g, bmp, srcRect, dstRect, r, gr, b, a, Nothing)
    End Sub

    ''' <summary>As DrawSimplePart2ColouredNew; a given ImageAttributes is reused for the colour matrix.</summary>
    Public Sub DrawSimplePart2ColouredNewFast(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single, Optional ByRef ia As ImageAttributes = Nothing)
        DrawColoured(g, bmp, srcRect, dstRect, r, gr, b, a, ia)
    End Sub

    ''' <summary>Draws bmp at the given opacity (0 to 1).</summary>
    Public Sub DrawSimplePartAlpha(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal alpha As Single)
        Dim cm As New ColorMatrix With {.Matrix33 = alpha}
        Using ia As New ImageAttributes
            ia.SetColorMatrix(cm)
            g.DrawImage(bmp, dstRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    Private Sub DrawColoured(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single, ByVal ia As ImageAttributes)
        Dim cm As New ColorMatrix With {.Matrix00 = r, .Matrix11 = gr, .Matrix22 = b, .Matrix33 = a}
        If ia Is Nothing Then
            Using tia As New ImageAttributes
                tia.SetColorMatrix(cm)
                g.DrawImage(bmp, dstRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, tia)
            End Using
        Else
            ia.SetColorMatrix(cm)
            g.DrawImage(bmp, dstRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        End If
    End Sub

    ''' <summary>Draws bmp at (x, y) in grey, its brightness scaled by factor.</summary>
    Public Sub DrawGray2(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal factor As Single)
        Dim lr As Single = 0.3F * factor
        Dim lg As Single = 0.59F * factor
        Dim lb As Single = 0.11F * factor
        Dim cm As New ColorMatrix(New Single()() {
            New Single() {lr, lr, lr, 0, 0},
            New Single() {lg, lg, lg, 0, 0},
            New Single() {lb, lb, lb, 0, 0},
            New Single() {0, 0, 0, 1, 0},
            New Single() {0, 0, 0, 0, 1}})
        Using ia As New ImageAttributes
            ia.SetColorMatrix(cm)
            g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a troop picture (sideways sprite or symbol) of sub-formation type sfType into (x, y, w2, h2),
    ''' or (x, y, w, h) when w2 is -1. The art code of the people would choose a variant of the art;
    ''' with no art of its own the picture is drawn as it is.
    ''' </summary>
    Public Sub DrawWithArtCode(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal sfType As Integer, ByVal people As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w2 As Integer, ByVal h2 As Integer, ByVal unr As Integer)
        If w2 = -1 Then w2 = w
        If h2 = -1 Then h2 = h
        g.DrawImage(bmp, x, y, w2, h2)
    End Sub

    ''' <summary>The commander's portrait of historical unit hisUnit in (x, y, w, h); a plain panel when it has none.</summary>
    Public Sub DrawOfficer(ByRef g As Graphics, ByVal hisUnit As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 40, 40, 40, 255)
        If hisUnit > -1 AndAlso TGame.Data.HistoricalUnitObj(hisUnit).CommanderSpriteID > -1 Then
            DrawScaled(g, BitmapStore.GetBitmap(TGame.Data.HistoricalUnitObj(hisUnit).CommanderSpriteID, 0), x, y, w, h, True)
        End If
        DrawRectangle(g, x, y, w - 1, h - 1, 0, 0, 0, 255)
    End Sub

    ' ---------------------------------------------------------------- frames and backgrounds

    ''' <summary>A two-tone outline around (x, y, w, h); the caller fills the inside.</summary>
    Public Sub DrawFrame(ByRef ownBitmap As Bitmap, ByRef backBitmap As Bitmap, ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal data1 As Integer = -1, Optional ByVal data2 As Integer = -1)
        DrawRectangle(g, x, y, w - 1, h - 1, 20, 15, 10, 255)
        DrawRectangle(g, x + 1, y + 1, w - 3, h - 3, 150, 135, 105, 255)
    End Sub

    ''' <summary>The panel of a message window: a dark filled box with a light border.</summary>
    Public Sub DrawMessFrame(ByRef ownBitmap As Bitmap, ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal data1 As Integer = -1)
        DrawBlock(g, x, y, w, h, 35, 35, 40, 255)
        DrawRectangle(g, x, y, w - 1, h - 1, 0, 0, 0, 255)
        DrawRectangle(g, x + 2, y + 2, w - 5, h - 5, 160, 160, 170, 255)
    End Sub

    ''' <summary>The frame of one troop panel (x, y, w, h) with its name tab (tabW x tabH) at the top left.</summary>
    Public Sub DrawDc4TroopFrame(ByRef ownBitmap As Bitmap, ByRef backBitmap As Bitmap, ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal tabW As Integer, ByVal tabH As Integer)
        DrawRectangle(g, x, y, w - 1, h - 1, 90, 90, 90, 255)
        DrawBlock(g, x, y, tabW, tabH, 0, 0, 0, 170)
        DrawRectangle(g, x, y, tabW - 1, tabH - 1, 90, 90, 90, 255)
    End Sub

    ''' <summary>A plain brown panel standing in for the leather background.</summary>
    Public Sub DrawLeather(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 95, 70, 45, 255)
        DrawRectangle(g, x, y, w - 1, h - 1, 45, 30, 20, 255)
    End Sub

    ''' <summary>
    ''' Draws the background of a full-window tab (w x h) with its title in a header strip, and returns
    ''' the close area at the header's right.
    ''' </summary>
    Public Function DrawBackTab(ByRef g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal title As String, ByVal data1 As Integer) As Rectangle
        DrawBlock(g, 0, 0, w, h, 30, 30, 30, 255)
        DrawBlock(g, 0, 0, w, 40, 55, 50, 45, 255)
        DrawRectangle(g, 0, 0, w - 1, h - 1, 0, 0, 0, 255)
        DrawTextColouredMarc(g, title, TGame.MarcFont2, 15, 10, Color.White)
        Dim r As New Rectangle(w - 40, 5, 30, 30)
        DrawRectangle(g, r.X, r.Y, r.Width - 1, r.Height - 1, 200, 200, 200, 255)
        drawLine(g, r.X + 8, r.Y + 8, r.Right - 9, r.Bottom - 9, Color.White, 2)
        drawLine(g, r.Right - 9, r.Y + 8, r.X + 8, r.Bottom - 9, Color.White, 2)
        Return r
    End Function

    ''' <summary>
    ''' The place of a view's tab in the top bar: 80 x 75 tabs 78 px apart from ScreenWidth - 882, in the
    ''' order ResourceWindowClass2.DrawTabs draws them (8, 1, 2, 3, 4, 5, 6); view 7 is the mini-map
    ''' button after them. Other views have no tab (an empty rectangle).
    ''' </summary>
    Public Function GetRectForTab(ByVal view As Integer, ByVal flag As Boolean) As Rectangle
        Dim slot As Integer
        If view = 8 Then
            slot = 0
        ElseIf view >= 1 And view <= 6 Then
            slot = view
        ElseIf view = 7 Then
            Return New Rectangle(CInt(Math.Max(TGame.ScreenWidth / 2 + 158 + 300, TGame.ScreenWidth - GetWidthForMiniMap())), 0, 80, 75)
        Else
            Return New Rectangle(0, 0, 0, 0)
        End If
        Return New Rectangle(TGame.ScreenWidth - 882 + 78 * slot, 0, 80, 75)
    End Function

    ''' <summary>The width the mini map takes at the right of the top bar: the space right of the last view tab.</summary>
    Public Function GetWidthForMiniMap() As Integer
        Return 882 - 7 * 78
    End Function

    ' ---------------------------------------------------------------- shapes

    Public Sub Clear(ByRef g As Graphics, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        g.Clear(Color.FromArgb(a, r, gr, b))
    End Sub

    Public Sub DrawBlock(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Using br As New SolidBrush(Color.FromArgb(a, r, gr, b))
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>Block shaded from c1 at the top to c2 at the bottom.</summary>
    Public Sub DrawBlockGradient(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        FillGradient(g, x, y, w, h, c1, c2)
    End Sub

    ''' <summary>Block shaded from c1 at the top to c2 at the bottom.</summary>
    Public Sub DrawBlockGradient2(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        FillGradient(g, x, y, w, h, c1, c2)
    End Sub

    Private Sub FillGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        If w <= 0 Or h <= 0 Then Exit Sub
        ' The brush runs one pixel beyond both edges, so its first row does not wrap to c2.
        Using br As New LinearGradientBrush(New Rectangle(x, y - 1, w, h + 2), c1, c2, LinearGradientMode.Vertical)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    Public Sub DrawRectangle(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(Color.FromArgb(a, r, gr, b), thickness)
            g.DrawRectangle(p, x, y, w, h)
        End Using
    End Sub

    Public Sub DrawRectangleDotted(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(Color.FromArgb(a, r, gr, b), thickness)
            p.DashStyle = DashStyle.Dot
            g.DrawRectangle(p, x, y, w, h)
        End Using
    End Sub

    Public Sub drawLine(ByRef g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal c As Color, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(c, thickness)
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    Public Sub drawLine(ByRef g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        drawLine(g, x1, y1, x2, y2, Color.FromArgb(a, r, gr, b), thickness)
    End Sub

    Public Sub drawLineDot(ByRef g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal c As Color, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(c, thickness)
            p.DashStyle = DashStyle.Dot
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    Public Sub DrawCircle(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(Color.FromArgb(a, r, gr, b), thickness)
            g.DrawEllipse(p, x, y, w, h)
        End Using
    End Sub

    Public Sub DrawFilledCircle(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Using br As New SolidBrush(Color.FromArgb(a, r, gr, b))
            g.FillEllipse(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>Fills the four-cornered shape (x1, y1) - (x2, y2) - (x3, y3) - (x4, y4).</summary>
    Public Sub DrawFilledPolygon(ByRef g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal x3 As Integer, ByVal y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim pts() As Point = {New Point(x1, y1), New Point(x2, y2), New Point(x3, y3), New Point(x4, y4)}
        Using br As New SolidBrush(Color.FromArgb(a, r, gr, b))
            g.FillPolygon(br, pts)
        End Using
    End Sub

    ''' <summary>Adds delta to R, G and B (kept within 0 to 255); alpha stays.</summary>
    Public Function LightenColor(ByVal c As Color, ByVal delta As Integer) As Color
        Return Color.FromArgb(c.A, Math.Max(0, Math.Min(255, c.R + delta)), Math.Max(0, Math.Min(255, c.G + delta)), Math.Max(0, Math.Min(255, c.B + delta)))
    End Function

    ' ---------------------------------------------------------------- text
    ' x, y is the top left of the text, or the top centre for the ...Center variants.

    Private Sub PlainText(ByVal g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        Using br As New SolidBrush(c)
            g.DrawString(s, tfont, br, x, y)
        End Using
    End Sub

    Private Sub CenteredText(ByVal g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color)
        Dim siz As SizeF = g.MeasureString(s, tfont)
        PlainText(g, s, tfont, x - siz.Width / 2, y, c)
    End Sub

    Public Sub DrawTextColoured(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredBradatro(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredBradatroCounter(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredBradatroCenter(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        CenteredText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Text centred on x, with its top at y.</summary>
    Public Sub DrawTextColouredBradatroCenterCinematic(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        CenteredText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredConsole(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredConsoleSharp(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredConsoleCenter(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        CenteredText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Text wrapped within the box (x, y, w, h).</summary>
    Public Sub DrawTextColouredConsoleMultiline(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal w As Integer, ByVal h As Integer)
        Using br As New SolidBrush(c)
            g.DrawString(s, tfont, br, New RectangleF(x, y, w, h))
        End Using
    End Sub

    Public Sub DrawTextColouredMarc(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredMarcCenter(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        CenteredText(g, s, tfont, x, y, c)
    End Sub

    Public Sub DrawTextColouredMarcCounter(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal flag As Boolean = False)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Text drawn with anti-aliasing. The meaning of mode (1 or 8 at the call sites) is open.</summary>
    Public Sub DrawTextColouredNicely(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal mode As Integer)
        Dim oldHint As Text.TextRenderingHint = g.TextRenderingHint
        g.TextRenderingHint = Text.TextRenderingHint.AntiAlias
        PlainText(g, s, tfont, x, y, c)
        g.TextRenderingHint = oldHint
    End Sub

    ''' <summary>Text over its shade, which lies one pixel right and down.</summary>
    Public Sub DrawTextPridania2(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal shade As Color)
        PlainText(g, s, tfont, x + 1, y + 1, shade)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Text over its shade, which lies one pixel right and down.</summary>
    Public Sub DrawTextVic(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal shade As Color)
        PlainText(g, s, tfont, x + 1, y + 1, shade)
        PlainText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Text with a one-pixel outline.</summary>
    Public Sub DrawTextPridania3(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal outline As Color)
        OutlinedText(g, s, tfont, x, y, c, outline)
    End Sub

    ''' <summary>Text with a one-pixel outline.</summary>
    Public Sub DrawTextVic3(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal outline As Color)
        OutlinedText(g, s, tfont, x, y, c, outline)
    End Sub

    Private Sub OutlinedText(ByVal g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal outline As Color)
        Dim dx, dy As Integer
        For dx = -1 To 1
            For dy = -1 To 1
                If dx <> 0 Or dy <> 0 Then PlainText(g, s, tfont, x + dx, y + dy, outline)
            Next
        Next
        PlainText(g, s, tfont, x, y, c)
    End Sub

    ''' <summary>Black text running downwards, its top left at (x, y).</summary>
    Public Sub DrawTextVert(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer)
        Using br As New SolidBrush(Color.Black), sf As New StringFormat(StringFormatFlags.DirectionVertical)
            g.DrawString(s, tfont, br, x, y, sf)
        End Using
    End Sub

    ''' <summary>Black text running downwards, its top left at (x, y).</summary>
    Public Sub DrawTextVertEasier(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer)
        DrawTextVert(g, s, tfont, x, y)
    End Sub
End Module
