''' <summary>
''' The map renderer: a part of MapWindowClass2 that draws the hexes of the view starting at
''' game.CornerX/CornerY, and turns a pixel into a hex.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Public game As GameClass
    Public Width As Integer
    Public Height As Integer
    ' -2 by default; its meaning is not known from the callers.
    Public ZoomLevel As Integer
    ' The meaning of the two flags is not known from the callers (both pass False).
    Public Flag1 As Boolean
    Public Flag2 As Boolean

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByRef tGame As GameClass, Optional ByVal tflag1 As Boolean = False, Optional ByVal tzoomlevel As Integer = -2, Optional ByVal tflag2 As Boolean = False)
        Width = twidth
        Height = theight
        game = tGame
        Flag1 = tflag1
        ZoomLevel = tzoomlevel
        Flag2 = tflag2
        MakeOwnBitmap(twidth, theight)
    End Sub

    ''' <summary>Repaints the hexes in game.EditObj.TempCoordList, or the whole view when it is empty.</summary>
    Public Overrides Function Paint() As Bitmap
        Throw New NotImplementedException() ' issue 6: map rendering
    End Function

    Public Overrides Sub PaintCoordinate(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal alpha As Integer = 255, Optional ByVal tother As Object = Nothing)
        Throw New NotImplementedException() ' issue 6: map rendering (one hex)
    End Sub

    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Throw New NotImplementedException() ' issue 6: pixel to hex
    End Function

    Public Overrides Sub ShiftLeft()
        Throw New NotImplementedException() ' issue 6: shift the cached map image
    End Sub

    Public Overrides Sub ShiftRight()
        Throw New NotImplementedException() ' issue 6: shift the cached map image
    End Sub

    Public Overrides Sub ShiftUp()
        Throw New NotImplementedException() ' issue 6: shift the cached map image
    End Sub

    Public Overrides Sub ShiftDown()
        Throw New NotImplementedException() ' issue 6: shift the cached map image
    End Sub
End Class
