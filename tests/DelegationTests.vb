Public Class DelegationTests
    ' Sample game units of Westland: 0 1st Army (4,5); 1 I Corps (7,6) under it with 2 to 6 under
    ' the corps; 7 air group and 8 fleet directly under the army.

    ''' <summary>The sample game with the sidebar in delegation mode (4); delegateMode 1 leaves out the re-analysis overlay.</summary>
    Private Function NewGame() As GameClass
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        ' The delegation panel is open, and with it the map's clicks go to the areas.
        game.EditObj.rightSideBarMode = 4
        game.EditObj.udsUnitOrderMode = 0
        game.EditObj.delegateMode = 1
        game.EditObj.Dc4_RightWindow_Expand11 = True
        game.EditObj.Dc4_RightWindow_Expand12 = True
        game.EditObj.Dc4_RightWindow_Expand13 = True
        game.EditObj.Zoom = 0
        game.CornerX = 0
        game.CornerY = 0
        Return game
    End Function

    ''' <summary>Auto-delegation as the sidebar's Auto button runs it.</summary>
    Private Function AutoDelegate(game As GameClass) As SandAIClass
        Dim sand As New SandAIClass(False)
        game.Data.RegimeObj(0).sandAI = sand
        sand.AutoSetup(5, False, -1)
        sand.ReSetup(True)
        sand.PrepareExecuteDelegate(False)
        Return sand
    End Function

    Private Function Units(game As GameClass, a As SandAreaClass) As Integer()
        Dim l As New List(Of Integer)
        For i As Integer = 0 To a.unitCounter
            l.Add(game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(a.unitListHisID(i)), a.unitListHisSubPart(i)))
        Next
        l.Sort()
        Return l.ToArray()
    End Function

    ''' <summary>Clicks the first sidebar button whose text starts with text.</summary>
    Private Sub Click(bar As RightSideBar, text As String)
        For i As Integer = 0 To bar.SubPartCounter
            Dim tb As TextButtonPartClass = TryCast(bar.SubPartList(i), TextButtonPartClass)
            If Not IsNothing(tb) AndAlso tb.ButtonText.StartsWith(text) Then
                Assert.True(bar.HandleMouseClick(bar.SubPartX(i) + bar.SubPartW(i) \ 2, bar.SubPartY(i) + bar.SubPartH(i) \ 2, 1).Flag)
                bar.dostuff()
                Return
            End If
        Next
        Throw New Xunit.Sdk.XunitException("no button " & text)
    End Sub

    <Fact>
    Public Sub AutoDelegateGivesEachHqChainAnArea()
        Dim game As GameClass = NewGame()
        Dim ss As SandStateClass = AutoDelegate(game).sandState
        ' The corps (level 5) gets an area with its chain; the army above it only with higher HQs on.
        Assert.Equal(0, ss.sandAreaCounter)
        Dim a As SandAreaClass = ss.sandArea(0)
        Assert.Equal({"I Corps", "5", "21"}, {a.name, a.level.ToString(), a.stance.ToString()})
        Assert.Equal({1, 2, 3, 4, 5, 6}, Units(game, a))
        Assert.Equal({-1, a.id, a.id, -1}, {game.Data.UnitObj(0).sandAIGroup, game.Data.UnitObj(1).sandAIGroup, game.Data.UnitObj(6).sandAIGroup, game.Data.UnitObj(7).sandAIGroup})
        ' Its hexes: own land and two hexes beyond the river, no sea; its objective the road crossing.
        Assert.Equal({a.id, a.id, 0, 0}, {ss.sandAreaMatrix.Value(9, 4), ss.sandAreaMatrix.Value(11, 4), ss.sandAreaMatrix.Value(12, 4), ss.sandAreaMatrix.Value(8, 0)})
        Assert.Equal(ss.sandAreaMatrix.Value, ss.sandAreaMatrixOrig.Value)
        Assert.Equal(0, a.objectiveCounter)
        Assert.Equal({9, 5, 1}, {a.objective(0).x, a.objective(0).y, a.objective(0).data1})

        game.delegateHigherHQ = 1
        ss = AutoDelegate(game).sandState
        Assert.Equal(1, ss.sandAreaCounter)
        Assert.Equal({0, 7, 8}, Units(game, ss.FindArea(game.Data.UnitObj(0).sandAIGroup)))
        Assert.Equal({1, 2, 3, 4, 5, 6}, Units(game, ss.FindArea(game.Data.UnitObj(1).sandAIGroup)))
    End Sub

    <Fact>
    Public Sub AddAnAreaAnObjectiveAndAnHqInTheSidebar()
        Dim game As GameClass = NewGame()
        game.Data.RegimeObj(0).sandAI = New SandAIClass(False)
        Dim ss As SandStateClass = game.Data.RegimeObj(0).sandAI.sandState
        game.SelectX = 8
        game.SelectY = 9
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        Click(bar, "ADD AREA")
        Assert.Equal(2, game.delegateAreaSelected)
        Dim a As SandAreaClass = ss.FindArea(2)
        game.SelectX = 9
        Click(bar, "ADD OBJ.")
        Assert.Equal({8, 9, 9, 9}, {a.objective(0).x, a.objective(0).y, a.objective(1).x, a.objective(1).y})
        Assert.Equal({2, 2}, {ss.sandAreaMatrix.Value(8, 9), ss.sandAreaMatrix.Value(9, 9)})

        ' A unit's HQ joins with its chain; the unnamed area takes the HQ's name and level.
        game.EditObj.UnitSelected = 3
        Click(bar, "ADD HQ")
        Assert.Equal({"I Corps", "5"}, {a.name, a.level.ToString()})
        Assert.Equal({1, 2, 3, 4, 5, 6}, Units(game, a))
        Assert.Equal(2, game.Data.UnitObj(4).sandAIGroup)
    End Sub

    <Fact>
    Public Sub StanceAndPriorityCycleByTheAreaLevel()
        Dim game As GameClass = NewGame()
        Dim a As SandAreaClass = AutoDelegate(game).sandState.sandArea(0)
        game.delegateAreaSelected = a.id
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        Dim seen As New List(Of Integer)
        For i As Integer = 1 To 10
            Click(bar, "STANCE ")
            seen.Add(a.stance)
        Next
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 21, 1}, seen)
        a.level = 6
        seen.Clear()
        For i As Integer = 1 To 3
            Click(bar, "STANCE ")
            seen.Add(a.stance)
        Next
        Assert.Equal({21, 31, 21}, seen)
        seen.Clear()
        For i As Integer = 1 To 3
            Click(bar, "PRIO " & a.priority)
            seen.Add(a.priority)
        Next
        Assert.Equal({200, 50, 100}, seen)
    End Sub

    <Fact>
    Public Sub RightClickPaintsAreaHexesAndLeftClickPicksTheArea()
        Dim game As GameClass = NewGame()
        game.Data.RegimeObj(0).sandAI = New SandAIClass(False)
        ' The counters read FormRef.StoredScreeny; a form that was never shown stands in for the main window.
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        Dim win As New MapWindowClass2(game, 0, 200)
        game.delegateAreaSelected = 2
        game.delegatePaintMode = 1
        ' Hex 4,2 (centre 280, 120 at zoom 0) and its ring; 4,1 and 3,2 are sea and stay out.
        win.HandleMouseClick(280, 120, 2)
        Dim m As MapMatrix2 = game.Data.RegimeObj(0).sandAI.sandState.sandAreaMatrix
        Assert.Equal({2, 2, 2, 0, 0}, {m.Value(4, 2), m.Value(5, 2), m.Value(4, 3), m.Value(4, 1), m.Value(3, 2)})

        game.delegatePaintMode = -1
        game.delegateAreaSelected = -1
        win.HandleMouseClick(280, 120, 1)
        Assert.Equal(2, game.delegateAreaSelected)
    End Sub

    <Fact>
    Public Sub RemovingAnAreaFreesItsUnitsAndItsHexes()
        Dim game As GameClass = NewGame()
        Dim ss As SandStateClass = AutoDelegate(game).sandState
        game.delegateAreaSelected = ss.sandArea(0).id
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        Click(bar, "REMOVE AREA")
        Assert.Equal(-1, ss.sandAreaCounter)
        Assert.All(game.Data.UnitObj, Sub(u) Assert.True(u.Regime <> 0 Or u.sandAIGroup = -1))
        Assert.DoesNotContain(2, ss.sandAreaMatrix.Value.Cast(Of Integer))
        Assert.DoesNotContain(2, ss.sandAreaMatrixOrig.Value.Cast(Of Integer))
    End Sub

    <Fact>
    Public Sub SplitAnAreaByAnHqAndMergeItBack()
        Dim game As GameClass = NewGame()
        game.Data.RegimeObj(0).sandAI = New SandAIClass(False)
        Dim ss As SandStateClass = game.Data.RegimeObj(0).sandAI.sandState
        game.SelectX = 9
        game.SelectY = 5
        Dim bar As New RightSideBar(game, 1000, Nothing, New Rectangle(0, 0, 0, 0))
        Click(bar, "ADD AREA")
        game.EditObj.UnitSelected = 0
        Click(bar, "ADD HQ")
        ss.sandAreaMatrix.SetAllValuesTo(2)
        Dim army As SandAreaClass = ss.FindArea(2)

        ' Split by the corps: its chain, the hexes nearer to it and the objective there go to a new area.
        game.EditObj.UnitSelected = 1
        Click(bar, "SPLIT")
        Assert.Equal(1, ss.sandAreaCounter)
        Dim corps As SandAreaClass = ss.FindArea(3)
        Assert.Equal({"I Corps", "1st Army"}, {corps.name, army.name})
        Assert.Equal({1, 2, 3, 4, 5, 6}, Units(game, corps))
        Assert.Equal({0, 7, 8}, Units(game, army))
        Assert.Equal({3, 2, 3}, {game.Data.UnitObj(6).sandAIGroup, ss.sandAreaMatrix.Value(3, 5), ss.sandAreaMatrix.Value(9, 5)})
        Assert.Equal({-1, 0}, {army.objectiveCounter, corps.objectiveCounter})

        ' Merge: the selected army area takes the corps' area back.
        Click(bar, "MERGE")
        Assert.Equal(0, ss.sandAreaCounter)
        Assert.Equal({0, 1, 2, 3, 4, 5, 6, 7, 8}, Units(game, army))
        Assert.Equal({2, 2, 0}, {game.Data.UnitObj(6).sandAIGroup, ss.sandAreaMatrix.Value(9, 5), army.objectiveCounter})
    End Sub

    <Fact>
    Public Sub PreparedOrdersAimAtTheObjectiveOnlyAsFarAsTheStanceReaches()
        Dim game As GameClass = NewGame()
        Dim sand As SandAIClass = AutoDelegate(game)
        Dim a As SandAreaClass = sand.sandState.sandArea(0)
        ' The enemy town Redford (12,9) is three hexes beyond the river line at column 9.
        a.removeObjective(9, 5)
        a.AddObjective(12, 9)
        Dim u As UnitClass = game.Data.UnitObj(3)
        For Each c As Integer() In {New Integer() {21, 9}, New Integer() {2, 11}, New Integer() {31, 12}}
            a.stance = c(0)
            sand.PrepareExecuteDelegate(True)
            Assert.Equal(c(1), u.sandAItargetX)
        Next
        Assert.Equal(9, u.sandAItargetY)
        Assert.Equal({-1, 1}, {game.Data.UnitObj(1).sandAItargetX, u.sandAISubfront})
        Assert.Equal(a.id, sand.subFrontState.FindArea(1).subFrontForId)
    End Sub

    <Fact>
    Public Sub ARunMovesADelegatedUnitTowardItsObjectiveAndNoOtherUnit()
        Dim game As GameClass = NewGame()
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        ' One area holding the 2nd Infantry Division (unit 3 at 9,11) with the objective 9,5.
        Dim sand As New SandAIClass(False)
        game.Data.RegimeObj(0).sandAI = sand
        Dim a As New SandAreaClass
        a.id = 2
        a.stance = 21
        a.AddUnit(game.Data.HistoricalUnitObj(game.Data.UnitObj(3).Historical).ID, game.Data.UnitObj(3).HistoricalSubPart)
        a.AddObjective(9, 5)
        sand.sandState.AddArea(a)
        sand.ReSetup(True)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        game.FormRef.Screeny = screen
        Dim before() As Integer = game.Data.UnitObj.Select(Function(u) u.X * 100 + u.Y).ToArray()

        ' RUN in the sidebar; the top bar's timer then carries the run out, a unit a step.
        Click(CType(screen.GetWindow(GetType(RightSideBar)), RightSideBar), "RUN")
        Dim t As Date = Date.Now
        Do While game.delegateRunRequest And (Date.Now - t).TotalSeconds < 10
            screen.HandleTimer()
            Threading.Thread.Sleep(20)
        Loop
        Assert.Equal({False, False, True}, {game.delegateRunning, game.DC2AIObj.doingDelegationAI, sand.didRun})
        Dim u3 As UnitClass = game.Data.UnitObj(3)
        Assert.InRange(game.HandyFunctionsObj.Distance(u3.X, u3.Y, 0, 9, 5, 0), 0, 5)
        For i As Integer = 0 To game.Data.UnitCounter
            If i <> 3 Then Assert.Equal(before(i), game.Data.UnitObj(i).X * 100 + game.Data.UnitObj(i).Y)
        Next
    End Sub
End Class
