''' <summary>
''' A panel rendered from "[element]...[/element]" markup, twidth by theight, drawn over the part
''' of tbackbitmap at tbackx,tbacky. An element holds [type], [pos] (x,y,w,h,id), [fontname],
''' [fontsize], [text], [lineheight] and [color] (r,g,b,a); its text is wrapped within its place.
''' Markup without elements is shown as plain white text. Click returns the id (the fifth number
''' of [pos]) of the element hit, -1 for none.
''' </summary>
Public Class DynamicArea
    Inherits SubPartClass

    Public game As GameClass
    Public Width As Integer
    Public Height As Integer
    Public Markup As String
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    ' The meaning of the three flags is not known from the callers.
    Public Flag8 As Boolean
    Public Flag9 As Boolean
    Public Flag10 As Boolean

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tmarkup As String, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tflag8 As Boolean = False, Optional ByVal tflag9 As Boolean = False, Optional ByVal tflag10 As Boolean = False)
        game = tgame
        Width = twidth
        Height = theight
        Markup = tmarkup
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag8 = tflag8
        Flag9 = tflag9
        Flag10 = tflag10
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        DrawMarkup(g, Markup, Width, Height)
        g.Dispose()
        Return OwnBitmap
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return ElementIdAt(Markup, x, y)
    End Function

    ''' <summary>The [element] blocks of the markup.</summary>
    Public Shared Function Elements(ByVal tmarkup As String) As String()
        Dim list As New List(Of String)
        If IsNothing(tmarkup) Then Return list.ToArray()
        Dim a As Integer = tmarkup.IndexOf("[element]")
        Do While a > -1
            Dim e As Integer = tmarkup.IndexOf("[/element]", a)
            If e = -1 Then e = tmarkup.Length
            list.Add(tmarkup.Substring(a + 9, e - a - 9))
            a = tmarkup.IndexOf("[element]", e)
        Loop
        Return list.ToArray()
    End Function

    ''' <summary>The text between [tag] and [/tag], "" when the element has no such tag.</summary>
    Public Shared Function TagValue(ByVal telement As String, ByVal ttag As String) As String
        Dim a As Integer = telement.IndexOf("[" & ttag & "]")
        If a = -1 Then Return ""
        a += ttag.Length + 2
        Dim e As Integer = telement.IndexOf("[/" & ttag & "]", a)
        If e = -1 Then Return ""
        Return telement.Substring(a, e - a)
    End Function

    ''' <summary>The numbers of a comma list; characters other than digits and minus are left out.</summary>
    Private Shared Function Numbers(ByVal s As String) As Integer()
        Dim parts() As String = s.Split(","c)
        Dim nums(parts.Length - 1) As Integer
        For i As Integer = 0 To parts.Length - 1
            Dim digits As String = ""
            For Each ch As Char In parts(i)
                If Char.IsDigit(ch) Or ch = "-"c Then digits &= ch
            Next
            nums(i) = CInt(Val(digits))
        Next
        Return nums
    End Function

    Private Shared Function ElementRect(ByVal telement As String, ByVal twidth As Integer, ByVal theight As Integer) As Rectangle
        Dim p() As Integer = Numbers(TagValue(telement, "pos"))
        If p.Length < 4 Then Return New Rectangle(0, 0, twidth, theight)
        Return New Rectangle(p(0), p(1), p(2), p(3))
    End Function

    ''' <summary>Draws the markup's elements into a panel twidth by theight.</summary>
    Public Shared Sub DrawMarkup(ByVal g As Graphics, ByVal tmarkup As String, ByVal twidth As Integer, ByVal theight As Integer)
        Dim els() As String = Elements(tmarkup)
        If els.Length = 0 Then
            Dim f As Font = DrawMod.TGame.MarcFont4
            Dim lines() As String = WrapText(g, tmarkup, f, twidth)
            For i As Integer = 0 To lines.Length - 1
                DrawMod.DrawTextColoured(g, lines(i), f, 0, i * f.Height, Color.White)
            Next
            Exit Sub
        End If
        For Each el As String In els
            Dim r As Rectangle = ElementRect(el, twidth, theight)
            Dim size As Integer = CInt(Val(TagValue(el, "fontsize")))
            If size < 1 Then size = 12
            Dim family As FontFamily = DrawMod.TGame.MarcFont4.FontFamily
            If TagValue(el, "fontname").ToLower().Contains("courier") Then family = FontFamily.GenericMonospace
            Dim f As New Font(family, size, FontStyle.Regular, GraphicsUnit.Pixel)
            Dim lineh As Integer = CInt(Val(TagValue(el, "lineheight")))
            If lineh < 1 Then lineh = f.Height
            Dim c As Color = Color.White
            Dim cn() As Integer = Numbers(TagValue(el, "color"))
            If cn.Length >= 4 Then c = Color.FromArgb(cn(3), cn(0), cn(1), cn(2))
            Dim lines() As String = WrapText(g, TagValue(el, "text"), f, r.Width)
            g.SetClip(r)
            For i As Integer = 0 To lines.Length - 1
                DrawMod.DrawTextColoured(g, lines(i), f, r.X, r.Y + i * lineh, c)
            Next
            g.ResetClip()
            f.Dispose()
        Next
    End Sub

    ''' <summary>The id of the topmost element at x,y, -1 when none is there.</summary>
    Public Shared Function ElementIdAt(ByVal tmarkup As String, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim els() As String = Elements(tmarkup)
        For i As Integer = els.Length - 1 To 0 Step -1
            Dim p() As Integer = Numbers(TagValue(els(i), "pos"))
            If p.Length >= 5 AndAlso x >= p(0) And x < p(0) + p(2) And y >= p(1) And y < p(1) + p(3) Then Return p(4)
        Next
        Return -1
    End Function
End Class
