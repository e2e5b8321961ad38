''' <summary>
''' A text button. The window tests clicks on it by its sub-part id. FlexMessageWindowClass passes
''' 11 arguments, PbemInitializeWindowClass 13, the other windows 21. An inactive button is greyed;
''' ExitStyle marks the button that ends the dialog (ATTACK, EXIT) in red.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass

    Public ButtonText As String
    Public Width As Integer
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public Inactive As Boolean
    Public ExitStyle As Boolean
    Public Height As Integer
    Public FontSize As Integer
    Public OwnFont As Font
    Public Flag12 As Boolean
    Public Flag13 As Boolean
    Public Line2Text As String
    ''' <summary>
    ''' Line2Font goes through UseFont in the same way as OwnFont when the second line is drawn.
    ''' </summary>
    Public Line2Font As Font
    ' The meaning of the arguments 16 to 21 is not known from the callers (all pass False, 0 and "").
    Public Flag16 As Boolean
    Public Value17 As Integer
    Public Value18 As Integer
    Public Value19 As Integer
    Public Value20 As Integer
    Public Text21 As String

    Public Sub New(ByVal ttext As String, ByVal twidth As Integer, ByVal ttooltip As String, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tinactive As Boolean = False, Optional ByVal texitstyle As Boolean = False, Optional ByVal theight As Integer = 35, Optional ByVal tfontsize As Integer = 13, Optional ByVal tfont As Font = Nothing, Optional ByVal tflag12 As Boolean = True, Optional ByVal tflag13 As Boolean = True, Optional ByVal tline2text As String = "", Optional ByVal tline2font As Font = Nothing, Optional ByVal tflag16 As Boolean = False, Optional ByVal tvalue17 As Integer = 0, Optional ByVal tvalue18 As Integer = 0, Optional ByVal tvalue19 As Integer = 0, Optional ByVal tvalue20 As Integer = 0, Optional ByVal ttext21 As String = "")
        ButtonText = ttext
        Width = twidth
        ' The tooltip goes into the inherited Descript, which the window's tooltip handling shows
        ' when the part gives no tip of its own.
        Descript = ttooltip
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Inactive = tinactive
        ExitStyle = texitstyle
        Height = theight
        FontSize = tfontsize
        OwnFont = tfont
        Flag12 = tflag12
        Flag13 = tflag13
        Line2Text = tline2text
        Line2Font = tline2font
        Flag16 = tflag16
        Value17 = tvalue17
        Value18 = tvalue18
        Value19 = tvalue19
        Value20 = tvalue20
        Text21 = ttext21
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        ' Inactive is tested before ExitStyle, so an inactive exit button is drawn grey, not red.
        If Inactive Then
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 70, 70, 70), Color.FromArgb(255, 45, 45, 45))
        ElseIf ExitStyle Then
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 150, 60, 45), Color.FromArgb(255, 90, 30, 20))
        Else
            DrawMod.DrawBlockGradient(g, 0, 0, Width, Height, Color.FromArgb(255, 95, 100, 115), Color.FromArgb(255, 45, 50, 65))
        End If
        DrawMod.DrawRectangle(g, 0, 0, Width - 1, Height - 1, 210, 210, 200, 255)
        ' Only the inactive state changes the text colour; exit-style buttons keep white text.
        Dim c As Color = If(Inactive, Color.FromArgb(255, 140, 140, 140), Color.White)
        Dim f As Font = UseFont(OwnFont)
        ' The text is measured with the same font it is drawn with, so the centring below matches
        ' the drawn size.
        Dim siz As SizeF = g.MeasureString(ButtonText, f)
        If Line2Text.Length > 0 Then
            Dim f2 As Font = UseFont(Line2Font)
            Dim siz2 As SizeF = g.MeasureString(Line2Text, f2)
            ' ty centres the two lines as one block: with Height 35 and line heights 14 and 12,
            ' (35 - 26) / 2 = 4.5, which CInt rounds to 4, and the second line then starts at 4 +
            ' 14 = 18.
            Dim ty As Integer = CInt((Height - siz.Height - siz2.Height) / 2)
            ' Each line is centred across on its own measured width, so lines of different lengths
            ' both sit in the middle.
            DrawMod.DrawTextColouredMarc(g, ButtonText, f, CInt((Width - siz.Width) / 2), ty, c)
            DrawMod.DrawTextColouredMarc(g, Line2Text, f2, CInt((Width - siz2.Width) / 2), ty + CInt(siz.Height), c)
        Else
            ' With no second line the text is centred both ways: Width 100, Height 35 and a 50 by
            ' 16 text give x 25 and y CInt(9.5) = 10, as CInt rounds halves to the even number.
            DrawMod.DrawTextColouredMarc(g, ButtonText, f, CInt((Width - siz.Width) / 2), CInt((Height - siz.Height) / 2), c)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
