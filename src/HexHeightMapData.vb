''' <summary>
''' The heights around one hex that the height-map drawing needs (CustomBitmapClass.DrawHeightMap).
''' Indices 1 to 6 are the sides/neighbours; lineHeightLevel runs 1 to maxLines (at most 3).
''' </summary>
Public Class HexHeightMapData
    ''' <summary>Height level of the hex (0 to 9).</summary>
    Public cHeight As Integer
    ''' <summary>Number of height lines drawn around the hex (0 to 3).</summary>
    Public maxLines As Integer
    ''' <summary>Height level of each line, 1 to maxLines; -999 is none.</summary>
    Public lineHeightLevel() As Integer = New Integer(3) {}
    Public neighbourCoord() As Coordinate = New Coordinate(6) {}
    Public neighbourHeight() As Integer = New Integer(6) {}
    ''' <summary>Per side: 1 when a river there sets the height, else 0.</summary>
    Public riverHeightApplied() As Integer = New Integer(6) {}
    ''' <summary>Per side: height of the river there, 0 when none.</summary>
    Public HexRiverHeight() As Integer = New Integer(6) {}
    Public seaHex As Boolean

    Public Sub New(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean)
        Throw New NotImplementedException() ' issue 5: height lines and river heights of a hex
    End Sub
End Class
