''' <summary>
''' These tests check movement rules on the sample game from SampleGame: step costs over roads,
''' rivers and bridges; spending AP; refused moves; march mode; and splitting and rejoining a
''' defensive line. Predict runs the move prediction, after which EditObj.TempValue(0).Value(x, y)
''' holds the cost to reach each hex, with 9999 for hexes out of reach. StepCost asks for the cost
''' preview of a single step and takes its x field. ProcessingObj.ExecuteMovement then carries out
''' orders, and GetLowestAp reads the AP left, which starts at 100.
''' </summary>
Public Class MovementTests
    ' Sample game units: 2 = 1st Infantry Division (9,4), 5 = 1st Artillery Regiment (8,5, wheeled).
    Private Const Infantry As Integer = 2
    Private Const Artillery As Integer = 5

    Private Shared Function MakeGame() As GameClass
        Dim game As New GameClass()
        ' MakeSampleGame both receives the game and returns the data that becomes game.Data.
        game.Data = SampleGame.MakeSampleGame(game)
        Return game
    End Function

    ' The map window's call for the order preview (UdsClickUnit, move mode).
    Private Shared Sub Predict(ByVal game As GameClass, ByVal unr As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        ' The flag arguments match the map window's move-mode call, so the costs seen here are the
        ' ones the player is shown.
        game.HandyFunctionsObj.MakeMovePrediction(unr, u.X, u.Y, u.Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, True)
    End Sub

    Private Shared Function StepCost(ByVal game As GameClass, ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer) As Integer
        ' The start hex is passed twice, as both the origin and the current hex, so the cost
        ' covers one step from (fx, fy) to (tx, ty) on map 0.
        Return game.HandyFunctionsObj.MoveApCostPreview(unr, fx, fy, fx, fy, 0, tx, ty, 0, False, False, False, False).x
    End Function

    <Fact>
    Public Sub MoveCostOverRoadRiverAndBridge()
        Dim game As GameClass = MakeGame()
        Dim d As DataClass = game.Data
        ' Wheeled movement along a road uses the road's override cost instead of the landscape's
        ' cost.
        Dim road As Integer = d.RoadTypeObj(0).MoveCostOverrule(SampleGame.MoveWheeled)
        Predict(game, Artillery)
        ' Along the road (8,5)-(9,5): the road's cost, not the plains'.
        Assert.Equal(road, game.EditObj.TempValue(0).Value(9, 5))
        ' Over the major river without a bridge (9,2)-(10,2): plains plus the river's penalty.
        Assert.Equal(d.LandscapeTypeObj(SampleGame.LtPlains).MoveCost(SampleGame.MoveWheeled) + d.RiverTypeObj(1).MovePenalty(SampleGame.MoveWheeled), StepCost(game, Artillery, 9, 2, 10, 2))
        ' Over the bridge (9,5)-(10,5): the road alone, plus the zone of the enemy at (10,4).
        Assert.Equal(road + CInt(d.RuleVar(323)), StepCost(game, Artillery, 9, 5, 10, 5))
        ' Sea is out of reach, and so is the enemy's hex.
        Assert.Equal(9999, game.EditObj.TempValue(0).Value(8, 0))
        ' The enemy's hex is 9999 just like sea.
        Assert.Equal(9999, game.EditObj.TempValue(0).Value(11, 5))
    End Sub

    <Fact>
    Public Sub MoveSpendsTheApOfThePathAndKeepsTheHexLists()
        Dim game As GameClass = MakeGame()
        Dim d As DataClass = game.Data
        Predict(game, Artillery)
        ' The predicted cost is read before the move, because the AP spent must equal it: 100 −
        ' cost is left afterwards.
        Dim cost As Integer = game.EditObj.TempValue(0).Value(6, 5)
        Dim r As OrderResult = game.ProcessingObj.ExecuteMovement(Artillery, 8, 5, 0, 6, 5, 0)
        Assert.True(r.OK)
        ' A BattleUnit of -1 means the move started no combat.
        Assert.Equal(-1, r.BattleUnit)
        Assert.Equal(New Integer() {6, 5}, {d.UnitObj(Artillery).X, d.UnitObj(Artillery).Y})
        ' A UnitCounter of -1 means the origin hex's list is empty; the mover is appended as the
        ' last entry at the destination.
        Assert.Equal(-1, d.MapObj(0).HexObj(8, 5).UnitCounter)
        Assert.Equal(Artillery, d.MapObj(0).HexObj(6, 5).UnitList(d.MapObj(0).HexObj(6, 5).UnitCounter))
        Assert.Equal(100 - cost, game.HandyFunctionsObj.GetLowestAp(Artillery))
        ' CList.counter is the last index, so counter + 1 is the number of entries, here 3.
        Assert.Equal(3, r.CList.counter + 1)
    End Sub

    <Fact>
    Public Sub MoveIsRefusedIntoAFullHexAnUnreachableHexAndItsOwnHex()
        Dim game As GameClass = MakeGame()
        Dim d As DataClass = game.Data
        ' 16 units in (7,5).
        For i As Integer = 1 To 16
            ' Sixteen list entries of unit 0 fill the hex, so no further unit may enter.
            d.MapObj(0).HexObj(7, 5).AddUnitList(0)
        Next
        Assert.False(game.ProcessingObj.ExecuteMovement(Artillery, 8, 5, 0, 7, 5, 0).OK)
        Assert.False(game.ProcessingObj.ExecuteMovement(Artillery, 8, 5, 0, 1, 15, 0).OK)
        ' No Predict call is made in this test, so this 9999 shows that ExecuteMovement fills the
        ' cost table itself.
        Assert.Equal(9999, game.EditObj.TempValue(0).Value(1, 15))
        Assert.False(game.ProcessingObj.ExecuteMovement(Artillery, 8, 5, 0, 8, 5, 0).OK)
        ' None of the three refused orders moves the unit or spends AP.
        Assert.Equal(New Integer() {8, 5, 100}, {d.UnitObj(Artillery).X, d.UnitObj(Artillery).Y, game.HandyFunctionsObj.GetLowestAp(Artillery)})
    End Sub

    <Fact>
    Public Sub MarchModeNeeds25ApAndHalvesRoadCosts()
        Dim game As GameClass = MakeGame()
        Dim d As DataClass = game.Data
        Dim sf As SFClass = d.SFObj(d.UnitObj(Artillery).SFList(0))
        Dim road As Integer = StepCost(game, Artillery, 8, 5, 9, 5)
        ' With 24 AP, below the 25 that march mode needs, moveMode stays 0 and AP is untouched.
        sf.Ap = 24
        game.ProcessingObj.GoToMarchMode(Artillery)
        Assert.Equal(0, d.UnitObj(Artillery).moveMode)
        Assert.Equal(24, sf.Ap)
        sf.Ap = 100
        game.ProcessingObj.GoToMarchMode(Artillery)
        Assert.Equal(1, d.UnitObj(Artillery).moveMode)
        ' With 100 AP, entering march mode costs 25, leaving 75.
        Assert.Equal(75, sf.Ap)
        ' The road cost is halved with integer division, so an odd cost rounds down.
        Assert.Equal(road \ 2, StepCost(game, Artillery, 8, 5, 9, 5))
    End Sub

    <Fact>
    Public Sub DefensiveLineSplitsIntoNewUnitsAndJoinsBack()
        Dim game As GameClass = MakeGame()
        Dim d As DataClass = game.Data
        Dim units As Integer = d.UnitCounter
        ' A split into 2 adds two new units in the same hex, so three units make up the line.
        game.HandyFunctionsObj.DefensiveLineSplit(Infantry, 2)
        Assert.Equal(units + 2, d.UnitCounter)
        Assert.Equal(3, game.HandyFunctionsObj.GetDefensiveLineUnits(Infantry).counter + 1)
        Assert.Equal(3, d.MapObj(0).HexObj(9, 4).UnitCounter + 1)
        ' The newest unit's Qty of 4 and the 12 found after the join fit an even three-way share
        ' of 12.
        Assert.Equal(4, d.SFObj(d.UnitObj(d.UnitCounter).SFList(0)).Qty)
        game.HandyFunctionsObj.DefensiveLineJoin(Infantry)
        Assert.Equal(units, d.UnitCounter)
        Assert.Equal(12, d.SFObj(d.UnitObj(Infantry).SFList(0)).Qty)
        ' After the join, UnitCounter 0 means one unit is left in the hex.
        Assert.Equal(0, d.MapObj(0).HexObj(9, 4).UnitCounter)
        Assert.Equal(-2, d.UnitObj(Infantry).defLineModeHisID)
    End Sub
End Class
