''' <summary>
''' A panel built from the scripted interface text (EditObj.UDSbottomText), twidth by theight,
''' drawn over the part of tbackbitmap at tbackx,tbacky, in the element markup that DynamicArea
''' reads. Click returns the id of the element hit (the event the window then runs), -1 for none.
''' </summary>
Public Class UDSPartClass
    Inherits SubPartClass

    Public game As GameClass
    Public Width As Integer
    Public Height As Integer
    Public UDSText As String
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    ' The meaning of the six flags is not known from the callers (True, then five times False).
    Public Flag8 As Boolean
    Public Flag9 As Boolean
    Public Flag10 As Boolean
    Public Flag11 As Boolean
    Public Flag12 As Boolean
    Public Flag13 As Boolean

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tudstext As String, ByVal tbackbitmap As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer, Optional ByVal tflag8 As Boolean = False, Optional ByVal tflag9 As Boolean = False, Optional ByVal tflag10 As Boolean = False, Optional ByVal tflag11 As Boolean = False, Optional ByVal tflag12 As Boolean = False, Optional ByVal tflag13 As Boolean = False)
        game = tgame
        Width = twidth
        Height = theight
        UDSText = tudstext
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag8 = tflag8
        Flag9 = tflag9
        Flag10 = tflag10
        Flag11 = tflag11
        Flag12 = tflag12
        Flag13 = tflag13
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        DynamicArea.DrawMarkup(g, UDSText, Width, Height)
        g.Dispose()
        Return OwnBitmap
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return DynamicArea.ElementIdAt(UDSText, x, y)
    End Function
End Class
