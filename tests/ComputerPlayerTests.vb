''' <summary>
''' Tests the computer player on the sample game, with the turn handed to Eastmark, regime 1. Some
''' tests run a whole turn through DoTurn and check that Eastmark's land units end nearer Westport
''' and that every unit sits on a legal hex. Others call StartTurn first, then read ai.frontList and
''' drive one front, theater or world score directly. ComputerToMove is the shared setup, and
''' DistanceToEnemy is summed before and after a turn to measure progress. Several tests remove a
''' unit after the fronts were built, so the AI must cope with stale unit references.
''' </summary>
Public Class ComputerPlayerTests
    ''' <summary>The sample game with the turn handed to Eastmark (regime 1, the computer), its units readied.</summary>
    Private Function ComputerToMove() As GameClass
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        ' Turn is set to 1 before StartRegimeTurn, so the readying step runs for Eastmark's units
        ' and not Westland's.
        game.Data.Turn = 1
        Call New TurnClass(game).StartRegimeTurn()
        Return game
    End Function

    ''' <summary>Summed distance of Eastmark's land combat units to Westport (3, 3), Westland's city.</summary>
    Private Function DistanceToEnemy(ByVal game As GameClass) As Integer
        Dim d As DataClass = game.Data
        Dim sum As Integer = 0
        For u As Integer = 0 To d.UnitCounter
            ' Or does not short-circuit, so HasUnitlandSF is called for every unit, including
            ' other regimes' units and headquarters, before the unit is skipped.
            If d.UnitObj(u).Regime <> 1 Or d.UnitObj(u).IsHQ Or Not game.HandyFunctionsObj.HasUnitlandSF(u) Then Continue For
            ' The sum falls when the counted units get nearer overall, even if one of them moves
            ' away from Westport.
            sum += game.HandyFunctionsObj.Distance(d.UnitObj(u).X, d.UnitObj(u).Y, 0, 3, 3, 0)
        Next
        Return sum
    End Function

    <Fact>
    Public Sub ComputerTurnMovesTowardTheEnemyAndOnlyOntoLegalHexes()
        Dim game As GameClass = ComputerToMove()
        Dim d As DataClass = game.Data
        ' This is a lambda rather than a value, so each call recounts the hexes Westland (regime
        ' 0) holds on map 0 at that moment.
        Dim westland As Func(Of Integer) = Function() d.MapObj(0).HexObj.Cast(Of HexClass)().Count(Function(h) h.Regime = 0)
        Dim before As Integer = DistanceToEnemy(game)
        Dim held As Integer = westland()
        game.DC2AIObj.DoTurn()
        ' The comparison is strict, so a turn in which no counted unit gets any nearer fails here.
        Assert.True(DistanceToEnemy(game) < before)
        ' It takes Westland's hexes.
        Assert.True(westland() < held)
        For u As Integer = 0 To d.UnitCounter
            Dim unit As UnitClass = d.UnitObj(u)
            ' Units with a negative X are not on a hex and have no hex entry to check.
            If unit.X < 0 Then Continue For
            Dim h As HexClass = d.MapObj(0).HexObj(unit.X, unit.Y)
            ' On the hex it names, never a land unit at sea, never in a full hex, never beside an
            ' enemy unit in one hex.
            Assert.Contains(u, h.UnitList.Take(h.UnitCounter + 1))
            ' UnitCounter at most 15 means at most 16 units in one hex.
            Assert.True(h.UnitCounter <= 15)
            If game.HandyFunctionsObj.HasUnitlandSF(u) Then Assert.False(d.LandscapeTypeObj(h.LandscapeType).IsSea)
            ' Every unit listed in the hex must share the checked unit's regime, so no hex holds
            ' both sides.
            For i As Integer = 0 To h.UnitCounter
                Assert.Equal(unit.Regime, d.UnitObj(h.UnitList(i)).Regime)
            Next
        Next
    End Sub

    <Fact>
    Public Sub WorldScoresTakingAnEnemyTownAboveGivingUpAnOwnTown()
        Dim game As GameClass = ComputerToMove()
        Dim ai As DC2AIClass = game.DC2AIObj
        ai.StartTurn()
        Dim world As New AIWorld(ai, ai.frontList)
        ' Millbrook (7, 9) is Westland's town, Redford (12, 9) Eastmark's; both are worth 5 VP.
        Dim take As AIWorld = world.Clone()
        take.frontList = ai.frontList
        ' Setting Millbrook's owner entry to 1 hands the Westland town to Eastmark.
        take.owner.Value(7, 9) = 1
        Dim giveUp As AIWorld = world.Clone()
        giveUp.frontList = ai.frontList
        giveUp.owner.Value(12, 9) = 2
        Assert.True(take.GetScore("", False, ai.frontList, True) > giveUp.GetScore("", False, ai.frontList, True))
    End Sub

    <Fact>
    Public Sub ComputerTurnIsPlayedAfterADelegatedRun()
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        ' GetUninitializedObject creates a Form1 without running its constructor, so no window is
        ' made.
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        game.FormRef.Screeny = screen
        ' AUTO (the I Corps area) as the sidebar runs it, then RUN, carried out by the timer.
        Dim sand As New SandAIClass(False)
        game.Data.RegimeObj(0).sandAI = sand
        sand.AutoSetup(5, False, -1)
        sand.ReSetup(True)
        sand.PrepareExecuteDelegate(False)
        sand.PrepareExecuteDelegate(True)
        game.delegateRunRequest = True
        Dim t As Date = Date.Now
        ' The timer is pumped until the run clears delegateRunRequest or 20 seconds pass; on a
        ' timeout the asserts below fail instead.
        Do While game.delegateRunRequest And (Date.Now - t).TotalSeconds < 20
            screen.HandleTimer()
            Threading.Thread.Sleep(20)
        Loop
        ' The 2nd Infantry Division has left 9,11 for the objective.
        Assert.True(sand.didRun And game.Data.UnitObj(3).Y <> 11)
        ' After Westland's delegated run, the next regime to move must be Eastmark (1).
        Assert.Equal(1, New TurnClass(game).NextRegime())
        Dim before As Integer = DistanceToEnemy(game)
        game.DC2AIObj.DoTurn()
        Assert.True(DistanceToEnemy(game) < before)
    End Sub

    <Fact>
    Public Sub ComputerTurnIsPlayedWithUnitsThatUseNoSupply()
        Dim game As GameClass = ComputerToMove()
        Dim d As DataClass = game.Data
        For u As Integer = 0 To d.UnitCounter
            ' Only Eastmark's units are set to consume no supply; Westland's are left unchanged.
            If d.UnitObj(u).Regime = 1 Then d.UnitObj(u).SupplyConsume = 0
        Next
        Dim before As Integer = DistanceToEnemy(game)
        game.DC2AIObj.DoTurn()
        Assert.True(DistanceToEnemy(game) < before)
    End Sub

    <Fact>
    Public Sub FallbackPlanSkipsAFrontUnitThatIsGone()
        Dim game As GameClass = ComputerToMove()
        Dim ai As DC2AIClass = game.DC2AIObj
        ai.StartTurn()
        Dim front As AIFront = Nothing
        For i As Integer = 0 To ai.frontList.Counter
            ' There is no exit, so the last ground front with at least two units is kept, and one
            ' unit still remains after the removal below.
            If ai.frontList.Front(i).FrontType = 1 And ai.frontList.Front(i).units.counter > 0 Then front = ai.frontList.Front(i)
        Next
        Dim th As New AITheater(ai, front, ai.frontList)
        th.Initialize(1)
        ' The front's first unit is destroyed after the fronts were set.
        game.Data.RemoveUnit(game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(0)))
        th.SetFallbackMove(New PassHexList, New PassHexList, New PassHexList, 1)
        ' Counter above -1 means the fallback plan produced at least one move.
        Assert.True(th.MoveList.Counter > -1)
        For i As Integer = 0 To th.MoveList.Counter
            ' Each planned move must name a unit that still exists, so the removed unit is not
            ' ordered anywhere.
            Assert.True(game.HandyFunctionsObj.GetUnitByAIid(th.MoveList.Move(i).UnitAIid) > -1)
        Next
    End Sub

    ''' <summary>The first ground front of the computer player's turn that has headquarters.</summary>
    Private Function GroundFrontWithHQ(ByVal ai As DC2AIClass) As AIFront
        For i As Integer = 0 To ai.frontList.Counter
            ' orgUnits.counter above -1 means the front has at least one headquarters; with no
            ' such front the caller receives Nothing.
            If ai.frontList.Front(i).FrontType = 1 And ai.frontList.Front(i).orgUnits.counter > -1 Then Return ai.frontList.Front(i)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub GroundFrontIsPlayedAfterItsHeadquartersIsGone()
        Dim game As GameClass = ComputerToMove()
        Dim ai As DC2AIClass = game.DC2AIObj
        ai.StartTurn()
        Dim front As AIFront = GroundFrontWithHQ(ai)
        ' The headquarters is lost in the turn, after the fronts were set up.
        game.Data.RemoveUnit(front.orgUnits.unr(0))
        ai.PlayGroundFront(front, 1)
        ' Playing the front clears the stale headquarters entry to -1 instead of using the removed
        ' unit.
        Assert.Equal(-1, front.orgUnits.unr(0))
    End Sub

    <Fact>
    Public Sub SpreadOfAFrontWithoutUnitsStartsFromTheFloor()
        Dim game As GameClass = ComputerToMove()
        Dim ai As DC2AIClass = game.DC2AIObj
        ai.StartTurn()
        Dim front As AIFront = GroundFrontWithHQ(ai)
        Dim th As New AITheater(ai, front, ai.frontList)
        th.Initialize(1)
        ' All its combat units have left the front: only artillery or headquarters stay.
        front.units = New AIUnitList
        th.MakeSpreadMatrix()
        Assert.NotNull(th.spreadMatrixFriendly)
    End Sub

    <Fact>
    Public Sub FirstArtilleryThreadTakesTheBestFiringHex()
        Dim game As GameClass = ComputerToMove()
        Dim ai As DC2AIClass = game.DC2AIObj
        ai.StartTurn()
        Dim front As AIFront = Nothing
        For i As Integer = 0 To ai.frontList.Counter
            ' The last ground front with artillery is kept.
            If ai.frontList.Front(i).FrontType = 1 And ai.frontList.Front(i).artUnits.counter > -1 Then front = ai.frontList.Front(i)
        Next
        Dim th As New AITheater(ai, front, ai.frontList)
        th.Initialize(1)
        ' Both runs clone the same initialized theater, so they start from the same state and
        ' differ only in the extra thread argument 1.
        Dim alone As AITheater = th.Clone
        alone.SetDefendArtMove(New PassHexList, New PassHexList, New PassHexList, 0, True)
        Dim thread1 As AITheater = th.Clone
        thread1.SetDefendArtMove(New PassHexList, New PassHexList, New PassHexList, 0, True, 1)
        Assert.True(alone.triedX > -1)
        ' xUnit compares the two arrays element by element, so the coordinates must match on both
        ' axes.
        Assert.Equal({alone.triedX, alone.triedY}, {thread1.triedX, thread1.triedY})
    End Sub
End Class
