Imports System.Drawing.Imaging

''' <summary>
''' The drawing functions the windows call, drawn with GDI+.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public DPIx As Single = 96
    Public DPIy As Single = 96

    Public Sub DrawSimplePart2(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle)
        g.DrawImage(bmp, dstRect, srcRect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>Draws bmp at the given opacity (0 to 1).</summary>
    Public Sub DrawSimplePartAlpha(ByRef g As Graphics, ByRef bmp As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle, ByVal alpha As Single)
        Dim cm As New ColorMatrix With {.Matrix33 = alpha}
        Using ia As New ImageAttributes
            ia.SetColorMatrix(cm)
            g.DrawImage(bmp, dstRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    Public Sub DrawBlock(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Using br As New SolidBrush(Color.FromArgb(a, r, gr, b))
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>Text centred on x, with its top at y.</summary>
    Public Sub DrawTextColouredBradatroCenterCinematic(ByRef g As Graphics, ByVal s As String, ByVal tfont As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color)
        Dim siz As SizeF = g.MeasureString(s, tfont)
        Using br As New SolidBrush(c)
            g.DrawString(s, tfont, br, x - siz.Width / 2, y)
        End Using
    End Sub
End Module
