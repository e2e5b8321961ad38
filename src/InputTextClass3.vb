''' <summary>
''' A one-line text input. The window feeds typed text through Refresh and reads it with GetText;
''' Descript = "select" marks the input that has the focus. With Masked the text is shown hidden.
''' </summary>
Public Class InputTextClass3
    Inherits SubPartClass

    Public OwnText As String
    Public OwnFont As Font
    Public Width As Integer
    Public Height As Integer
    ' The meaning of arguments 5, 7, 8 to 11 is not known from the callers (8 is the same limit as 6).
    Public Flag5 As Boolean
    Public MaxLength As Integer
    Public Flag7 As Boolean
    Public MaxLength2 As Integer
    Public Value9 As Integer
    Public Flag10 As Boolean
    Public Flag11 As Boolean
    Public Masked As Boolean

    Public Sub New(ByVal ttext As String, ByVal tfont As Font, ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal tflag5 As Boolean = False, Optional ByVal tmaxlength As Integer = 50, Optional ByVal tflag7 As Boolean = False, Optional ByVal tmaxlength2 As Integer = 50, Optional ByVal tvalue9 As Integer = 1, Optional ByVal tflag10 As Boolean = True, Optional ByVal tflag11 As Boolean = False, Optional ByVal tmasked As Boolean = False)
        OwnText = ttext
        If IsNothing(OwnText) Then OwnText = ""
        OwnFont = tfont
        Width = twidth
        Height = theight
        Flag5 = tflag5
        MaxLength = tmaxlength
        Flag7 = tflag7
        MaxLength2 = tmaxlength2
        Value9 = tvalue9
        Flag10 = tflag10
        Flag11 = tflag11
        Masked = tmasked
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Overrides Function GetText() As String
        Return OwnText
    End Function

    ''' <summary>Adds typed text to the end of the input; a backspace (Chr 8, as Form1 passes it on) takes off the last character.</summary>
    Public Overrides Sub Refresh(ByVal ttext As String)
        If IsNothing(ttext) Then Exit Sub
        For Each ch As Char In ttext
            If ch = Chr(8) Then
                If OwnText.Length > 0 Then OwnText = OwnText.Substring(0, OwnText.Length - 1)
            Else
                OwnText &= ch
            End If
        Next
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(Nothing, 0, 0)
        Dim selected As Boolean = Descript = "select"
        DrawMod.DrawBlock(g, 0, 0, Width, Height, 20, 20, 25, 230)
        If selected Then
            DrawMod.DrawRectangle(g, 0, 0, Width - 1, Height - 1, 230, 200, 110, 255, 2)
        Else
            DrawMod.DrawRectangle(g, 0, 0, Width - 1, Height - 1, 150, 150, 150, 255)
        End If
        Dim f As Font = UseFont(OwnFont)
        Dim s As String = If(Masked, New String("*"c, OwnText.Length), OwnText)
        If selected Then s &= "|"
        Dim siz As SizeF = g.MeasureString(s, f)
        ' A text longer than the box shows its end.
        Dim x As Integer = CInt(Math.Min(6, Width - 6 - siz.Width))
        g.SetClip(New Rectangle(2, 2, Width - 4, Height - 4))
        DrawMod.DrawTextColoured(g, s, f, x, CInt((Height - siz.Height) / 2), Color.White)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>An input has no tip; Descript only marks the focus.</summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        DrawMod.TGame.EditObj.TipButton = True
    End Sub

    ''' <summary>Removes line breaks and cuts the text to MaxLength characters.</summary>
    Public Sub EnforceLimits()
        If IsNothing(OwnText) Then OwnText = ""
        OwnText = OwnText.Replace(vbCr, "").Replace(vbLf, "")
        If MaxLength > 0 And OwnText.Length > MaxLength Then OwnText = OwnText.Substring(0, MaxLength)
    End Sub
End Class
