''' <summary>
''' A tab (style 1, its text upright along the tab) or a button (style 2) of the bottom bar.
''' Inactive greys it; Active marks the chosen one.
''' </summary>
Public Class TextButtonPartClass2
    Inherits SubPartClass

    ''' <summary>
    ''' Style 1 draws the text turned upright; any other value draws it level and centred.
    ''' </summary>
    Public Style As Integer
    Public ButtonText As String
    Public Width As Integer
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public Inactive As Boolean
    Public Active As Boolean
    Public Height As Integer
    Public FontSize As Integer
    Public OwnFont As Font

    Public Sub New(ByVal tstyle As Integer, ByVal ttext As String, ByVal twidth As Integer, ByVal ttooltip As String, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tinactive As Boolean = False, Optional ByVal tactive As Boolean = False, Optional ByVal theight As Integer = 35, Optional ByVal tfontsize As Integer = 13, Optional ByVal tfont As Font = Nothing)
        Style = tstyle
        ButtonText = ttext
        Width = twidth
        Descript = ttooltip
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Inactive = tinactive
        Active = tactive
        Height = theight
        FontSize = tfontsize
        OwnFont = tfont
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        ' Active is tested before Inactive, so a chosen tab shows the gold gradient even when it
        ' is also inactive; the text colour below follows the same rule.
        If Active Then
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 150, 130, 70), Color.FromArgb(255, 95, 80, 40))
        ElseIf Inactive Then
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 60, 60, 60), Color.FromArgb(255, 40, 40, 40))
        Else
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 95, 100, 115), Color.FromArgb(255, 45, 50, 65))
        End If
        DrawMod.DrawRectangle(g, 0, 0, Width - 1, Height - 1, 210, 210, 200, 255)
        Dim c As Color = If(Inactive And Not Active, Color.FromArgb(255, 150, 150, 150), Color.White)
        Dim f As Font = UseFont(OwnFont)
        Dim siz As SizeF = g.MeasureString(ButtonText, f)
        If Style = 1 Then
            ' Read from bottom to top, centred on the tab.
            g.TranslateTransform(CSng((Width - siz.Height) / 2), CSng((Height + siz.Width) / 2))
            ' After the -90 degree turn the text runs upward from the origin and its height
            ' extends to the right: Width 30, Height 100 and a 60 by 14 text put the origin at (8,
            ' 80), so the text covers x 8 to 22 and y 20 to 80.
            g.RotateTransform(-90)
            ' The transform already places the text, so it is drawn at the origin.
            DrawMod.DrawTextColouredMarc(g, ButtonText, f, 0, 0, c)
            ' The reset returns g to plain coordinates after the rotated text.
            g.ResetTransform()
        Else
            DrawMod.DrawTextColouredMarc(g, ButtonText, f, CInt((Width - siz.Width) / 2), CInt((Height - siz.Height) / 2), c)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
