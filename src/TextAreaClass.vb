''' <summary>
''' A block of wrapped text in TextColor, each line centred when Flag15 is set, drawn over the part
''' of tbackbitmap at tbackx,tbacky. The text is laid out when the part is made, so HeightUsed (the
''' height the wrapped lines take) can be read before Paint.
''' </summary>
Public Class TextAreaClass
    Inherits SubPartClass

    Public game As GameClass
    Public Width As Integer
    Public Lines As Integer
    Public OwnFont As Font
    ' The meaning of arguments 5, 6, 9 and 14 to 17 is not known from the callers.
    Public Text5 As String
    Public Flag6 As Boolean
    Public OwnText As String
    Public TextColor As Color
    Public Value9 As Integer
    ' 20 or 16 with the Pridania fonts, 9 to 13 with the Bradatro ones.
    Public LineStep As Integer
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public Flag14 As Boolean
    Public Flag15 As Boolean
    Public Value16 As Integer
    Public Flag17 As Boolean
    Public HeightUsed As Integer
    Private TextLines() As String

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttext5 As String, ByVal tflag6 As Boolean, ByVal ttext As String, ByVal tcolor As Color, ByVal tvalue9 As Integer, ByVal tlinestep As Integer, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tflag14 As Boolean = False, Optional ByVal tflag15 As Boolean = False, Optional ByVal tvalue16 As Integer = 0, Optional ByVal tflag17 As Boolean = False)
        game = tgame
        Width = twidth
        Lines = tlines
        OwnFont = tfont
        Text5 = ttext5
        Flag6 = tflag6
        OwnText = ttext
        TextColor = tcolor
        Value9 = tvalue9
        LineStep = tlinestep
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag14 = tflag14
        Flag15 = tflag15
        Value16 = tvalue16
        Flag17 = tflag17
        MakeOwnBitmap(twidth, (tlines + 1) * tlinestep)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        TextLines = WrapText(g, OwnText, UseFont(OwnFont), twidth)
        g.Dispose()
        HeightUsed = TextLines.Length * tlinestep
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        Dim f As Font = UseFont(OwnFont)
        For i As Integer = 0 To TextLines.Length - 1
            Dim x As Integer = 0
            If Flag15 Then x = CInt((Width - g.MeasureString(TextLines(i), f).Width) / 2)
            DrawMod.DrawTextColoured(g, TextLines(i), f, x, i * LineStep, TextColor)
        Next
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
