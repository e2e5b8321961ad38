''' <summary>
''' A block of wrapped white text of tlines lines of tlineheight pixels, drawn over the part of
''' tbackbitmap at tbackx,tbacky; the part is twidth wide and (tlines + 1) * tlineheight high.
''' </summary>
Public Class TextAreaClass2
    Inherits SubPartClass

    Public game As GameClass
    ''' <summary>
    ''' Width is both the bitmap width and the width passed to WrapText for breaking the text.
    ''' </summary>
    Public Width As Integer
    ''' <summary>
    ''' Lines is the index of the last wrapped line Paint draws, so up to Lines + 1 lines appear and
    ''' any further lines are left out.
    ''' </summary>
    Public Lines As Integer
    Public OwnFont As Font
    Public OwnText As String
    ''' <summary>
    ''' LineHeight spaces the rows: wrapped line i is drawn at y = i * LineHeight.
    ''' </summary>
    Public LineHeight As Integer
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    ' The meaning of arguments 10 to 23 is not known from the callers, who all pass the same
    ' values apart from the first Boolean.
    Public Flag10 As Boolean
    Public Flag11 As Boolean
    Public Value12 As Integer
    Public Flag13 As Boolean
    Public Value14 As Integer
    Public Value15 As Integer
    Public Value16 As Integer
    Public Value17 As Integer
    Public Flag18 As Boolean
    Public Flag19 As Boolean
    Public Flag20 As Boolean
    Public Flag21 As Boolean
    Public Flag22 As Boolean
    Public Flag23 As Boolean

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttext As String, ByVal tlineheight As Integer, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tflag10 As Boolean = False, Optional ByVal tflag11 As Boolean = False, Optional ByVal tvalue12 As Integer = 0, Optional ByVal tflag13 As Boolean = False, Optional ByVal tvalue14 As Integer = 0, Optional ByVal tvalue15 As Integer = 0, Optional ByVal tvalue16 As Integer = 0, Optional ByVal tvalue17 As Integer = 0, Optional ByVal tflag18 As Boolean = True, Optional ByVal tflag19 As Boolean = False, Optional ByVal tflag20 As Boolean = False, Optional ByVal tflag21 As Boolean = True, Optional ByVal tflag22 As Boolean = False, Optional ByVal tflag23 As Boolean = False)
        game = tgame
        Width = twidth
        Lines = tlines
        OwnFont = tfont
        OwnText = ttext
        LineHeight = tlineheight
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag10 = tflag10
        Flag11 = tflag11
        Value12 = tvalue12
        Flag13 = tflag13
        Value14 = tvalue14
        Value15 = tvalue15
        Value16 = tvalue16
        Value17 = tvalue17
        Flag18 = tflag18
        Flag19 = tflag19
        Flag20 = tflag20
        Flag21 = tflag21
        Flag22 = tflag22
        Flag23 = tflag23
        ' The height leaves room for the rows 0 to tlines that Paint can draw; for example, tlines
        ' 4 and tlineheight 16 give a bitmap 80 pixels high.
        MakeOwnBitmap(twidth, (tlines + 1) * tlineheight)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        Dim f As Font = UseFont(OwnFont)
        Dim textLines() As String = WrapText(g, OwnText, f, Width)
        For i As Integer = 0 To Math.Min(textLines.Length - 1, Lines)
            DrawMod.DrawTextColoured(g, textLines(i), f, 0, i * LineHeight, Color.White)
        Next
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
