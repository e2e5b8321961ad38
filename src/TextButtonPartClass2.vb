''' <summary>
''' A tab (style 1, vertical) or a button (style 2) of the bottom bar.
''' Painting it into OwnBitmap is issue 5's; until then it is blank.
''' </summary>
Public Class TextButtonPartClass2
    Inherits SubPartClass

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
End Class
