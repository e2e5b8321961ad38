Imports System.IO

''' <summary>
''' Each test builds its own GameClass through MakeGame, so the map size and wrapping are set per
''' test and no state carries over between tests.
''' </summary>
Public Class HandyFunctionsTests
    ''' <summary>
    ''' The new DataClass replaces the game's default data; w and h act as counts, so MakeGame(6, 5,
    ''' ...) gives columns 0 to 5 and rows 0 to 4. MapLoop on map 0 decides whether columns wrap
    ''' around.
    ''' </summary>
    Private Shared Function MakeGame(ByVal w As Integer, ByVal h As Integer, ByVal looping As Boolean) As GameClass
        Dim game As New GameClass()
        game.Data = New DataClass(w, h, False)
        game.Data.MapObj(0).MapLoop = looping
        Return game
    End Function

    ' DataClass has no Add member for units, so the test appends them itself.
    Private Shared Function AddUnit(ByVal d As DataClass, ByVal hq As Integer, ByVal isHQ As Boolean) As Integer
        ' The counter is raised before ReDim Preserve, so the array's last slot is the new unit
        ' and the value returned is its index.
        d.UnitCounter += 1
        ReDim Preserve d.UnitObj(d.UnitCounter)
        d.UnitObj(d.UnitCounter) = New UnitClass With {.HQ = hq, .IsHQ = isHQ, .Regime = 0}
        Return d.UnitCounter
    End Function

    <Fact>
    Public Sub NeighboursAndDistanceAtTheMapEdges()
        ' Directions run clockwise from 1 (north) to 6 (north-west), as the off-map sets below
        ' show.
        Dim hf As HandyFunctionsclass = MakeGame(6, 5, False).HandyFunctionsObj
        ' Top-left corner: north, south-west and north-west lie off the map; even column 0's
        ' north-east is off too, its south-east is (1, 0).
        For Each d As Integer In {1, 2, 5, 6}
            Assert.False(hf.HexNeighbour(0, 0, 0, d).onmap)
        Next
        Assert.Equal(New Integer() {1, 0}, {hf.HexNeighbour(0, 0, 0, 3).x, hf.HexNeighbour(0, 0, 0, 3).y})
        ' Odd column 1 sits half a row lower: its north-east is (2, 0).
        Assert.Equal(New Integer() {2, 0}, {hf.HexNeighbour(1, 0, 0, 2).x, hf.HexNeighbour(1, 0, 0, 2).y})
        ' Bottom-right corner (odd column 5): south, south-east and south-west are off.
        For Each d As Integer In {2, 3, 4, 5}
            ' Direction 2 (north-east) is off here as well, because column 5 is the last column.
            Assert.False(hf.HexNeighbour(5, 4, 0, d).onmap)
        Next
        ' Path for 7: moving south-east from (0,0) gives (1,0), (2,1), (3,1), (4,2), (5,2), and
        ' two steps south then reach (5,4).
        Assert.Equal(7, hf.Distance(0, 0, 0, 5, 4, 0))
        ' Moving along row 0 alternates north-east and south-east, so five column steps cost 5.
        Assert.Equal(5, hf.Distance(0, 0, 0, 5, 0, 0))
        ' HexFacing gives -1 when the two hexes are not neighbours.
        Assert.Equal(-1, hf.HexFacing(0, 0, 0, 5, 0, 0))
    End Sub

    <Fact>
    Public Sub NeighboursWrapOnALoopingMapAndFaceBack()
        Dim hf As HandyFunctionsclass = MakeGame(6, 5, True).HandyFunctionsObj
        ' North-west of even column 0 at row 2 is column -1, row 1, which wraps round to (5, 1).
        Dim c As Coordinate = hf.HexNeighbour(0, 2, 0, 6)
        Assert.True(c.onmap)
        Assert.Equal(New Integer() {5, 1}, {c.x, c.y})
        ' The facing back is 3 (south-east), the side opposite 6, since (6 + 2) Mod 6 + 1 = 3.
        Assert.Equal(3, hf.HexFacing(5, 1, 0, 0, 2, 0))
        ' Across the wrap, columns 0 and 5 are adjacent, so the distance is 1 and not 5.
        Assert.Equal(1, hf.Distance(0, 0, 0, 5, 0, 0))
        ' The wrap gives five steps: south-west from (0,0) to (5,0), then four steps south.
        Assert.Equal(5, hf.Distance(0, 0, 0, 5, 4, 0))
        ' Every neighbour is one step away and sees the hex on the opposite side.
        For x As Integer = 0 To 5
            For y As Integer = 0 To 4
                For d As Integer = 1 To 6
                    c = hf.HexNeighbour(x, y, 0, d)
                    ' Rows never wrap, so some neighbours on the top and bottom rows stay off the
                    ' map.
                    If Not c.onmap Then Continue For
                    Assert.Equal(1, hf.Distance(x, y, 0, c.x, c.y, 0))
                    ' The formula maps each side to its opposite: 1 to 4, 2 to 5, 3 to 6, 4 to 1,
                    ' 5 to 2 and 6 to 3.
                    Assert.Equal((d + 2) Mod 6 + 1, hf.HexFacing(c.x, c.y, 0, x, y, 0))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub HQChainAndHistoricalLookUps()
        Dim game As GameClass = MakeGame(4, 4, False)
        Dim d As DataClass = game.Data
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        ' The chain is corps (no HQ), then division, then infantry, plus a loose unit outside any
        ' chain; -1 marks "no HQ".
        Dim corps As Integer = AddUnit(d, -1, True)
        Dim division As Integer = AddUnit(d, corps, True)
        Dim infantry As Integer = AddUnit(d, division, False)
        Dim loose As Integer = AddUnit(d, -1, False)
        ' The check walks upward through HQs, so the grandparent corps also counts.
        Assert.True(hf.IsUnitInHQChain(infantry, corps))
        Assert.True(hf.IsUnitInHQChain(infantry, division))
        Assert.False(hf.IsUnitInHQChain(loose, corps))
        ' It never walks downward, so the corps is not inside the infantry's chain.
        Assert.False(hf.IsUnitInHQChain(corps, infantry))
        ' Only units with IsHQ set are counted, so the infantry under the division adds nothing.
        Assert.Equal(1, hf.HowmanyHQsBelow(corps))
        Assert.Equal(0, hf.HowmanyHQsBelow(division))
        ' For regime 0 the corps is the expected high command, being the only HQ that has no HQ
        ' above it.
        Assert.Equal(corps, hf.GetHighCommand_dc5(0))

        d.AddHistoricalUnit()
        d.AddHistoricalUnit()
        ' Only historical unit 1 gets an ID; 99 matches none, so -1 comes back.
        d.HistoricalUnitObj(1).ID = 42
        d.UnitObj(infantry).Historical = 1
        d.UnitObj(loose).Historical = 1
        d.UnitObj(loose).HistoricalSubPart = 1
        Assert.Equal(1, hf.GetHistoricalUnitByID(42))
        Assert.Equal(-1, hf.GetHistoricalUnitByID(99))
        ' The infantry shares Historical 1 but not sub part 1, so only the loose unit matches.
        Assert.Equal(loose, hf.GetUnitByHistorical(1, 1))
        ' Start power comes from the template of the unit's historical sub part.
        d.SFTypeCounter = 0
        d.SFTypeObj(0) = New SFTypeClass With {.PowerPts = 3}
        d.SFCounter = 0
        d.SFObj(0) = New SFClass With {.Type = 0, .Qty = 10}
        Dim template As Integer = AddUnit(d, -1, False)
        d.UnitObj(template).PreDef = 7
        d.UnitObj(template).AddSF(0)
        d.HistoricalUnitObj(1).SubParts(0) = 7
        Assert.Equal(30, hf.GetStartPower(infantry))
        Assert.Equal(0, hf.GetStartPower(loose))
    End Sub

    <Fact>
    Public Sub LoadGameNowReadsTheGzipCopy()
        Dim game As GameClass = MakeGame(5, 5, False)
        game.Data.Round = 4
        ' The GUID in the name keeps parallel or repeated runs from sharing a file.
        Dim savePath As String = Path.Combine(Path.GetTempPath(), "hf_" & Guid.NewGuid().ToString("N") & ".dc5")
        game.Data.serialize(savePath)
        game.HandyFunctionsObj.ZipFile(savePath)
        ' A fresh 25 × 25 DataClass makes sure Round and MapWidth can only come back from the
        ' file.
        game.Data = New DataClass(25, 25, False)
        ' ZipFile writes its copy beside the original with ".gz" appended, and that copy is what
        ' gets loaded here.
        game.Data.LoadGame = savePath & ".gz"
        game.HandyFunctionsObj.LoadGameNow()
        Assert.Equal(4, game.Data.Round)
        ' The saved 5-wide map reads back as MapWidth 4, not the 25-wide map of the replacement
        ' data.
        Assert.Equal(4, game.Data.MapObj(0).MapWidth)
        ' After the load, the AI object must point at the loaded map object itself.
        Assert.Same(game.Data.MapObj(0), game.DC2AIObj.map)
        File.Delete(savePath)
        File.Delete(savePath & ".gz")
    End Sub
End Class
