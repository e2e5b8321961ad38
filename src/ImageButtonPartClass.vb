''' <summary>
''' A button showing a sprite (tspriteid) scaled to twidth by theight.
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

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(Nothing, 0, 0)
        Dim bmp As Bitmap = BitmapStore.GetBitmap(SpriteID)
        DrawMod.DrawScaled(g, bmp, 0, 0, Width, Height, True)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
