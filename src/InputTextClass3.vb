''' <summary>
''' A one-line text input. The window feeds typed text through Refresh and reads it with GetText;
''' Descript = "select" marks the input that has the focus. With Masked the text is shown hidden.
''' Painting is issue 5's; until then the part is blank.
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

    ''' <summary>Adds typed text to the end of the input.</summary>
    Public Overrides Sub Refresh(ByVal ttext As String)
        If IsNothing(ttext) Then Exit Sub
        OwnText &= ttext
    End Sub

    ''' <summary>Removes line breaks and cuts the text to MaxLength characters.</summary>
    Public Sub EnforceLimits()
        If IsNothing(OwnText) Then OwnText = ""
        OwnText = OwnText.Replace(vbCr, "").Replace(vbLf, "")
        If MaxLength > 0 And OwnText.Length > MaxLength Then OwnText = OwnText.Substring(0, MaxLength)
    End Sub
End Class
