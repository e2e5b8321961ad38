''' <summary>
''' A button showing a sprite (tspriteid), twidth by theight. Painting is issue 5's; until then the
''' part is blank.
''' </summary>
Public Class ImageButtonPartClass
    Inherits SubPartClass

    Public SpriteID As Integer
    Public Width As Integer
    Public Height As Integer
    ' The meaning of the last two arguments is not known from the caller (-1, False).
    Public Value5 As Integer
    Public Flag6 As Boolean

    Public Sub New(ByVal tspriteid As Integer, ByVal ttooltip As String, ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal tvalue5 As Integer = -1, Optional ByVal tflag6 As Boolean = False)
        SpriteID = tspriteid
        Descript = ttooltip
        Width = twidth
        Height = theight
        Value5 = tvalue5
        Flag6 = tflag6
        MakeOwnBitmap(twidth, theight)
    End Sub
End Class
