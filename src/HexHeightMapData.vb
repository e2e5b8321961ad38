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

    ''' <summary>
    ''' Reads the hex and its six neighbours. A neighbour off the map counts at the hex's own height.
    ''' A river with a height (RiverTypeClass.GetRiverHeight 1 or more) sets the height on its side.
    ''' The lines are the levels below cHeight down to the lowest side, at most three. A hex off the
    ''' map (DrawHeightMap asks for every neighbour) has height 0, no lines and no neighbours.
    ''' </summary>
    Public Sub New(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean)
        lineHeightLevel(1) = -999
        lineHeightLevel(2) = -999
        lineHeightLevel(3) = -999
        If map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        cHeight = hex.HeightLevel
        seaHex = game.Data.LandscapeTypeObj(hex.LandscapeType).IsSea
        Dim lowest As Integer = cHeight
        For i As Integer = 1 To 6
            neighbourCoord(i) = game.HandyFunctionsObj.HexNeighbour(x, y, map, i)
            If neighbourCoord(i).onmap Then
                neighbourHeight(i) = game.Data.MapObj(neighbourCoord(i).map).HexObj(neighbourCoord(i).x, neighbourCoord(i).y).HeightLevel
            Else
                neighbourHeight(i) = cHeight
            End If
            Dim riv As Integer = hex.RiverType(i - 1)
            If riv > -1 Then
                HexRiverHeight(i) = game.Data.RiverTypeObj(riv).GetRiverHeight(game, x, y, i - 1)
                If HexRiverHeight(i) >= 1 Then
                    riverHeightApplied(i) = 1
                    neighbourHeight(i) = HexRiverHeight(i)
                End If
            End If
            lowest = Math.Min(lowest, neighbourHeight(i))
        Next
        maxLines = Math.Min(3, cHeight - lowest)
        For i As Integer = 1 To maxLines
            lineHeightLevel(i) = cHeight - i
        Next
    End Sub
End Class
