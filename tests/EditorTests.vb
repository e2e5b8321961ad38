''' <summary>
''' Drives the scenario editor through its own controls and checks the resulting map and unit data.
''' NewEditor opens the sample game through the start menu's Editor entry, then builds the map
''' window and the pencil bar at zoom 0 with the corner at 0,0. PickPencil and ClickHex turn a
''' pencil row or a hex into a pixel click, so the tests depend on this layout. A pencil is picked
''' on the bar before any hex is clicked. The hexside pencils (road, river, bridge) take a right
''' click on the first hex, then a left click on its neighbour.
''' </summary>
Public Class EditorTests
    ''' <summary>The sample game opened by the start menu's Editor entry (round 0), its map window and pencil bar.</summary>
    Private Function NewEditor(ByRef win As MapWindowClass2, ByRef bar As EditorPencilWindowClass) As GameClass
        Dim game As New GameClass()
        ' The height map is turned off before the editor is opened from the start menu.
        game.AllowHeightMap = False
        ' The counters read FormRef.StoredScreeny; a form that was never shown stands in for the main window.
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        Dim ret As WindowReturnClass = New StartMenuWindowClass(game).DoEntry(StartMenuWindowClass.Editor)
        Assert.Equal(11, ret.CommandData(0))
        Assert.Equal(0, game.Data.Round)
        game.EditObj.Zoom = 0
        game.EditObj.MapSelected = 0
        game.CornerX = 0
        game.CornerY = 0
        win = New MapWindowClass2(game, 0, 200)
        bar = New EditorPencilWindowClass(game)
        Return game
    End Function

    ''' <summary>Clicks the bar's pencil button in row (1 landscape, 5 road, 6 river, 7 bridge, 8 regime).</summary>
    Private Sub PickPencil(bar As EditorPencilWindowClass, row As Integer)
        ' The pencil rows are 28 pixels apart starting at 44; for example, row 1 is clicked at y
        ' 72 and row 8 at y 268.
        bar.HandleMouseClick(100, 44 + row * 28, 1)
    End Sub

    ''' <summary>Zoom 0: columns 60 wide, rows 48 high, odd columns half a row lower.</summary>
    Private Sub ClickHex(win As MapWindowClass2, x As Integer, y As Integer, Optional b As Integer = 1)
        ' Worked example: hex 4,8 becomes x 4 * 60 + 40 = 280 and y 8 * 48 + 24 = 408; hex 15,8 is
        ' in an odd column, so y is 384 + 24 + 24 = 432.
        win.HandleMouseClick(x * 60 + 40, y * 48 + 24 + (x Mod 2) * 24, b)
    End Sub

    <Fact>
    Public Sub LandscapePencilPaintsOneHexThenFloodFillsOnlyTheConnectedHexesOfTheSameKind()
        Dim win As MapWindowClass2 = Nothing, bar As EditorPencilWindowClass = Nothing
        Dim game As GameClass = NewEditor(win, bar)
        Dim m As MapClass = game.Data.MapObj(0)
        PickPencil(bar, 1)
        bar.HandleMouseClick(196, 368, 1)
        bar.HandleMouseClick(196, 368, 1)
        Assert.Equal(SampleGame.LtForest, game.EditObj.PencilData1)
        ClickHex(win, 2, 6)
        Assert.Equal(SampleGame.LtForest, m.HexObj(2, 6).LandscapeType)
        Assert.Equal(SampleGame.LtPlains, m.HexObj(2, 7).LandscapeType)

        ' Fill with hills from the forest at 4,8: its forest (4,8 5,8 5,9) changes, the plains
        ' around it and the forest in the east do not.
        bar.HandleMouseClick(100, 332, 1)
        bar.HandleMouseClick(196, 368, 1)
        ClickHex(win, 4, 8)
        For Each c As Integer() In {New Integer() {4, 8}, New Integer() {5, 8}, New Integer() {5, 9}}
            Assert.Equal(SampleGame.LtHills, m.HexObj(c(0), c(1)).LandscapeType)
        Next
        ' The plains beside the fill, the separate eastern forest, and the forest painted at 2,6
        ' all keep their type.
        Assert.Equal(SampleGame.LtPlains, m.HexObj(4, 9).LandscapeType)
        Assert.Equal(SampleGame.LtForest, m.HexObj(13, 10).LandscapeType)
        Assert.Equal(SampleGame.LtForest, m.HexObj(2, 6).LandscapeType)
    End Sub

    <Fact>
    Public Sub RoadPencilTogglesTheRoadOnBothSidesBetweenTheRightClickedHexAndTheClickedOne()
        Dim win As MapWindowClass2 = Nothing, bar As EditorPencilWindowClass = Nothing
        Dim game As GameClass = NewEditor(win, bar)
        Dim m As MapClass = game.Data.MapObj(0)
        ' HexFacing gives a 1-based side, so subtracting 1 indexes the side arrays; s1 looks from
        ' 1,4 toward 2,4, and s2 looks back across the same hexside.
        Dim s1 As Integer = game.HandyFunctionsObj.HexFacing(1, 4, 0, 2, 4, 0) - 1
        Dim s2 As Integer = game.HandyFunctionsObj.HexFacing(2, 4, 0, 1, 4, 0) - 1
        PickPencil(bar, 5)
        ClickHex(win, 1, 4, 2)
        ClickHex(win, 2, 4)
        ' The first right-and-left click pair sets road type 0 on both sides.
        Assert.Equal(0, m.HexObj(1, 4).RoadType(s1))
        Assert.Equal(0, m.HexObj(2, 4).RoadType(s2))
        ClickHex(win, 1, 4, 2)
        ClickHex(win, 2, 4)
        ' A second identical pair sets both sides back to -1, so the pencil toggles the road.
        Assert.Equal(-1, m.HexObj(1, 4).RoadType(s1))
        Assert.Equal(-1, m.HexObj(2, 4).RoadType(s2))
    End Sub

    <Fact>
    Public Sub RiverAndBridgePencilsSetBothSidesOfTheHexside()
        Dim win As MapWindowClass2 = Nothing, bar As EditorPencilWindowClass = Nothing
        Dim game As GameClass = NewEditor(win, bar)
        Dim m As MapClass = game.Data.MapObj(0)
        Dim s1 As Integer = game.HandyFunctionsObj.HexFacing(1, 4, 0, 2, 4, 0) - 1
        Dim s2 As Integer = game.HandyFunctionsObj.HexFacing(2, 4, 0, 1, 4, 0) - 1
        PickPencil(bar, 6)
        ClickHex(win, 1, 4, 2)
        ClickHex(win, 2, 4)
        ' The river pencil writes type 0 on both sides of the shared hexside, as the road pencil
        ' does.
        Assert.Equal(0, m.HexObj(1, 4).RiverType(s1))
        Assert.Equal(0, m.HexObj(2, 4).RiverType(s2))
        PickPencil(bar, 7)
        ClickHex(win, 1, 4, 2)
        ClickHex(win, 2, 4)
        Assert.True(m.HexObj(1, 4).Bridge(s1))
        Assert.True(m.HexObj(2, 4).Bridge(s2))
    End Sub

    <Fact>
    Public Sub RegimePencilGivesAHexToTheRegimeAndClearsItOnASecondClick()
        Dim win As MapWindowClass2 = Nothing, bar As EditorPencilWindowClass = Nothing
        Dim game As GameClass = NewEditor(win, bar)
        Dim m As MapClass = game.Data.MapObj(0)
        PickPencil(bar, 8)
        ClickHex(win, 15, 8)
        ' Only the clicked hex changes owner; its neighbour 15,9 keeps regime 1.
        Assert.Equal(0, m.HexObj(15, 8).Regime)
        Assert.Equal(1, m.HexObj(15, 9).Regime)
        ClickHex(win, 15, 8)
        Assert.Equal(-1, m.HexObj(15, 8).Regime)
    End Sub

    <Fact>
    Public Sub MoveUnitButtonLetsTheNextMapClickPlaceTheSelectedUnit()
        Dim win As MapWindowClass2 = Nothing, bar As EditorPencilWindowClass = Nothing
        Dim game As GameClass = NewEditor(win, bar)
        Dim m As MapClass = game.Data.MapObj(0)
        ' Clicking 9,4 selects the unit standing there.
        ClickHex(win, 9, 4)
        Dim u As Integer = game.EditObj.UnitSelected
        Assert.True(u > -1)
        ' The move button lies 22 pixels above the bottom of the bar.
        bar.HandleMouseClick(100, EditorPencilWindowClass.BarHeight - 22, 1)
        ClickHex(win, 8, 8)
        Assert.Equal(8, game.Data.UnitObj(u).X)
        Assert.Equal(8, game.Data.UnitObj(u).Y)
        ' The moved unit is last in the new hex's list, and the old hex is left empty (counter
        ' -1).
        Assert.Equal(u, m.HexObj(8, 8).UnitList(m.HexObj(8, 8).UnitCounter))
        Assert.Equal(-1, m.HexObj(9, 4).UnitCounter)
        ' After the move the unit stays selected and the order type returns to 0.
        Assert.Equal(u, game.EditObj.UnitSelected)
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub
End Class
