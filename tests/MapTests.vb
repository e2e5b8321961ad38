Public Class MapTests
    ''' <summary>A game in play (round 1, regime 0's turn) on the default 25 x 25 map.</summary>
    Private Function NewGame() As GameClass
        Dim game As New GameClass()
        game.Data.AddRegime()
        game.Data.AddRegime()
        game.Data.LandscapeTypeObj(0) = New LandscapeTypeClass()
        game.AllowHeightMap = False
        ' The bare units below have no people or sub-formations to draw a counter from.
        game.EditObj.HideUnit = 0
        game.Data.Round = 1
        game.Data.Turn = 0
        game.EditObj.Zoom = 0
        game.EditObj.MapSelected = 0
        game.CornerX = 0
        game.CornerY = 0
        Return game
    End Function

    Private Function AddUnit(game As GameClass, x As Integer, y As Integer, isHQ As Boolean, hq As Integer) As Integer
        Dim d As DataClass = game.Data
        d.UnitCounter += 1
        ReDim Preserve d.UnitObj(d.UnitCounter)
        d.UnitObj(d.UnitCounter) = New UnitClass()
        d.UnitObj(d.UnitCounter).X = x
        d.UnitObj(d.UnitCounter).Y = y
        d.UnitObj(d.UnitCounter).Regime = 0
        d.UnitObj(d.UnitCounter).IsHQ = isHQ
        d.UnitObj(d.UnitCounter).HQ = hq
        d.MapObj(0).HexObj(x, y).AddUnitList(d.UnitCounter)
        Return d.UnitCounter
    End Function

    <Fact>
    Public Sub ClickMapGivesTheHexUnderThePixelAndNoHexOffTheMap()
        Dim game As GameClass = NewGame()
        Dim part As New MapPartClass(1200, 720, game)
        ' Zoom 0: columns 60 wide, rows 48 high, hex boxes 80 wide, odd columns half a row lower.
        Dim c As Coordinate = part.ClickMap(40, 24)
        Assert.True(c.onmap)
        Assert.Equal(New Integer() {0, 0, 40, 24}, New Integer() {c.x, c.y, c.data1, c.penalty})
        c = part.ClickMap(100, 48)
        Assert.Equal(New Integer() {1, 0}, New Integer() {c.x, c.y})
        ' Just right of hex 0,0's slanted lower right edge lies odd column 1's hex 0.
        c = part.ClickMap(78, 40)
        Assert.Equal(New Integer() {1, 0}, New Integer() {c.x, c.y})
        c = part.ClickMap(40, 24 + 48 * 3)
        Assert.Equal(New Integer() {0, 3}, New Integer() {c.x, c.y})
        ' Left of hex 0,0's upper left edge is column -1: off the map.
        Assert.False(part.ClickMap(2, 2).onmap)

        ' The view's corner moves the mapping; past the last column (24) and above row 0 nothing is on the map.
        game.CornerX = 20
        c = part.ClickMap(4 * 60 + 40, 24)
        Assert.True(c.onmap)
        Assert.Equal(24, c.x)
        Assert.False(part.ClickMap(5 * 60 + 40, 48).onmap)
        game.CornerY = -3
        Assert.False(part.ClickMap(40, 24 + 48 * 2).onmap)
        Assert.Equal(0, part.ClickMap(40, 24 + 48 * 3).y)
    End Sub

    <Fact>
    Public Sub ClickingAStackAgainCyclesTheSelectionThroughItsUnits()
        Dim game As GameClass = NewGame()
        Dim a As Integer = AddUnit(game, 2, 2, False, -1)
        Dim b As Integer = AddUnit(game, 2, 2, False, -1)
        Dim win As New MapWindowClass2(game, 0, 200)
        ' Hex 2,2 at zoom 0: box at 120, 96, centre 160, 120.
        win.HandleMouseClick(160, 120, 1)
        Assert.Equal(2, game.SelectX)
        Assert.Equal(2, game.SelectY)
        Dim first As Integer = game.EditObj.UnitSelected
        win.HandleMouseClick(160, 120, 1)
        Dim second As Integer = game.EditObj.UnitSelected
        Assert.Contains(first, {a, b})
        Assert.Contains(second, {a, b})
        Assert.NotEqual(first, second)
    End Sub

    ''' <summary>The centre of the first sidebar button with this text, after skipping skip of them.</summary>
    Private Function ButtonAt(bar As RightSideBar, text As String, Optional skip As Integer = 0) As Point
        For i As Integer = 0 To bar.SubPartCounter
            Dim tb As TextButtonPartClass = TryCast(bar.SubPartList(i), TextButtonPartClass)
            If Not IsNothing(tb) AndAlso tb.ButtonText = text Then
                If skip = 0 Then Return New Point(bar.SubPartX(i) + bar.SubPartW(i) \ 2, bar.SubPartY(i) + bar.SubPartH(i) \ 2)
                skip -= 1
            End If
        Next
        Throw New Xunit.Sdk.XunitException("no button " & text)
    End Function

    <Fact>
    Public Sub StandingOrderButtonChangesTheSelectedUnit()
        Dim game As GameClass = NewGame()
        Dim u As Integer = AddUnit(game, 3, 3, False, -1)
        game.SelectX = 3
        game.SelectY = 3
        game.EditObj.UnitSelected = u
        game.EditObj.Dc4_RightWindow_Expand3 = False
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        ' The section opens with its header button, then the retreat row's 50% sets 50.
        Dim p As Point = ButtonAt(bar, "+ STANDING ORDERS")
        Assert.True(bar.HandleMouseClick(p.X, p.Y, 1).Flag)
        Assert.True(game.EditObj.Dc4_RightWindow_Expand3)
        p = ButtonAt(bar, "50%")
        Assert.True(bar.HandleMouseClick(p.X, p.Y, 1).Flag)
        Assert.Equal(50, game.Data.UnitObj(u).SODefendPercent)
    End Sub

    <Fact>
    Public Sub HqStandingOrderIsCopiedToTheChainForAnswer1AndToDirectUnitsForAnswer2()
        Dim game As GameClass = NewGame()
        Dim hq As Integer = AddUnit(game, 4, 4, True, -1)
        Dim direct As Integer = AddUnit(game, 4, 5, False, hq)
        Dim subHq As Integer = AddUnit(game, 5, 5, True, hq)
        Dim below As Integer = AddUnit(game, 6, 5, False, subHq)
        game.SelectX = 4
        game.SelectY = 4
        game.EditObj.UnitSelected = hq
        game.EditObj.Dc4_RightWindow_Expand3 = True
        Dim screen As New ScreenClass(game, -1, Nothing)
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        screen.AddWindow(bar, 0, 0, 1)

        ' Intercept 33%, answered "Yes, direct" (2): only the non-HQ unit directly below gets it.
        Dim p As Point = ButtonAt(bar, "33%")
        screen.HandleMouseClick(p.X, p.Y, 1)
        Assert.IsType(Of FlexMessageWindowClass)(screen.PopupWindow)
        screen.HandleMouseClick(screen.PopupX + 300, screen.PopupY + 118, 1)
        Assert.Equal(2, game.EditObj.AnswerChosen)
        Assert.Equal({33, 33, 100, 100}, {game.Data.UnitObj(hq).SOInterceptFire, game.Data.UnitObj(direct).SOInterceptFire, game.Data.UnitObj(subHq).SOInterceptFire, game.Data.UnitObj(below).SOInterceptFire})

        ' Retreat 75%, answered "Yes, all" (1): the whole chain of command gets it.
        p = ButtonAt(bar, "75%")
        screen.HandleMouseClick(p.X, p.Y, 1)
        screen.HandleKeyPress(32)
        Assert.Equal(1, game.EditObj.AnswerChosen)
        Assert.Equal({75, 75, 75, 75}, {game.Data.UnitObj(hq).SODefendPercent, game.Data.UnitObj(direct).SODefendPercent, game.Data.UnitObj(subHq).SODefendPercent, game.Data.UnitObj(below).SODefendPercent})
    End Sub
    <Fact>
    Public Sub DeleteKeyWritesTheGraphicsLogsAfterTheMemoryMessage()
        ' The program makes logs/ itself.
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory & "logs"
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        Dim game As GameClass = NewGame()
        game.Data.Name = "MapTests"
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        game.FormRef.Screeny = New ScreenClass(game, -1, Nothing)
        Dim logs As String = game.AppPath & "logs/MapTests_"
        ' The user's OK: the memory message is closed from within its own loop.
        Using ok As New Windows.Forms.Timer With {.Interval = 300}
            AddHandler ok.Tick, Sub() Windows.Forms.Application.OpenForms(0).Close()
            ok.Start()
            Call New MapWindowClass2(game, 0, 200).HandleKeyPress(Windows.Forms.Keys.Delete)
        End Using
        Assert.True(IO.File.Exists(logs & "missingsystemgraphics.txt"))
        Assert.True(IO.File.Exists(logs & "presentscenariographics.txt"))
    End Sub
End Class
