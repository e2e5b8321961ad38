' Turns the theater's matrices into AIMove orders for the current front's units, with one method
' for each kind of move: advancing on a target hex, filling a defensive zone, placing reserves and
' artillery, rebasing air units, planning air transport, and sending engineers to bridge work.
' Most methods seed an AIMatrix with 0 on goal hexes and 9999 elsewhere, expand it into a cost
' field, score every matrix hex a unit can reach, and keep the best. All scoring uses matrix
' coordinates (0..Width, 0..Height), which are turned into map coordinates with GetRealX(x) and y
' + Top when an order is written. Each call replaces MoveList. MoveCostMove(i), MoveFromMove(i)
' and the art arrays must already hold data for the i-th unit of front.units or front.artUnits.
Partial Public Class AITheater


    ''' <summary>
    ''' For every front unit that has neither moved nor attacked and is not on the target hex,
    ''' orders a move to the hex it can reach this turn that scores nearest to the front's target.
    ''' MoveCostMove is indexed by the unit's position in front.units, so both lists must keep the
    ''' same order.
    ''' </summary>
    Public Sub SetStrategicMove()
        'moves groups towards nearest target hex
        Dim bestX As Integer
        Dim bestY As Integer
        Dim lowestCost As Integer
        Dim tempCost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loopA As Integer
        Dim loopB As Integer
        Dim tempUnit As Integer
        Dim tempMove As AIMove
        Dim tempNeed As AIMatrix
        Dim cx As Integer

        ' A new list on each call, so orders from an earlier call on this theater are replaced.
        MoveList = New AIMoveList
        tempNeed = New AIMatrix(ai, Width, Height, Top, Left)
        ' Only the target cell is seeded with 0. After the expansion the values act as a need
        ' field, where lower means closer to the target.
        tempNeed.SetAllValuesTo(9999)
        tempNeed.Value(front.targetX, front.targetY) = 0
        tempNeed.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, False, True, 999, False, 1.0F, 0, Nothing, -1, -1, -1, -1) 'we expand our friendly supply this way so we count enemy ZOCS also

        If front.targetX = 13 And front.targetY = 18 Then cx = cx

        ' front.units.counter is the last index, so the loop covers every listed unit. With
        ' counter -1 nothing runs.
        For loopA = 0 To front.units.counter
            ' A result of -1 is treated as no unit and skipped.
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopA))
            If tempUnit > -1 Then
                If ai.game.Data.UnitObj(tempUnit).DidMove = False And ai.game.Data.UnitObj(tempUnit).DidAttack = False Then
                    ' A unit already standing on the target hex gets no order.
                    If ai.game.Data.UnitObj(tempUnit).X <> front.targetX Or ai.game.Data.UnitObj(tempUnit).Y <> front.targetY Then

                        lowestCost = 9999999
                        bestX = -1
                        'now we find the cheapest possible hex to move to
                        For x = 0 To Width
                            For y = 0 To Height
                                ' Only hexes whose move cost fits within the unit's lowest AP are
                                ' candidates, so the chosen hex is one MoveCostMove marks as
                                ' reachable this turn.
                                If MoveCostMove(loopA).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False) Then
                                    ' Need is weighted by 100, so distance to the target dominates
                                    ' and move cost only breaks ties while it stays under 100.
                                    ' Example: need 3 with cost 20 scores 320 and beats need 4
                                    ' with cost 0 at 400, and need 2 with cost 90 scores 290 and
                                    ' beats both. Since 9999 * 100 is still below the start value
                                    ' 9999999, a reachable hex can win even when its need is 9999.
                                    ' On equal scores the strict < keeps the first hex found in
                                    ' x-then-y order.
                                    If tempNeed.Value(x, y) * 100 + MoveCostMove(loopA).Value(x, y) < lowestCost Then
                                        lowestCost = tempNeed.Value(x, y) * 100
                                        lowestCost += MoveCostMove(loopA).Value(x, y)
                                        bestX = x
                                        bestY = y
                                    End If


                                End If
                            Next y
                        Next x

                        ' bestX stays -1 only when no hex passed the AP test. In that case the
                        ' unit gets no order.
                        If bestX > -1 Then
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                            ' The matrix column and row are turned back into map coordinates for
                            ' the order.
                            tempMove.MoveTo.x = GetRealX(bestX)
                            tempMove.MoveTo.y = bestY + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        End If

                    End If
                End If
            End If
        Next loopA

    End Sub


    ''' <summary>
    ''' Chooses at most one move for the whole front. Over all idle units, and all reachable hexes
    ''' that are not in any of the three pass lists, it takes the single unit-and-hex pair with the
    ''' lowest cost, and prefers empty hexes inside the front's own zone. The chosen matrix hex goes
    ''' to triedX/triedY and its exposure value to Score. The pass lists are only read here.
    ''' </summary>
    Public Sub SetDefensiveZoneMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList)

        'moves groups towards the defending zone in the target hex. First it tries to set them in hexes that belong to the zone
        Dim bestX As Integer = 0
        Dim bestY As Integer = 0
        Dim lowestCost As Integer = 0
        Dim tempCost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loopB As Integer
        Dim loopC As Integer
        Dim loopA As Integer
        Dim tempUnit As Integer = -1
        Dim moveBetter As Boolean
        Dim tempMove As AIMove
        Dim exposureModifier As Integer
        Dim bestExposure As Integer = 0
        Dim tempNeed As AIMatrix

        MoveList = New AIMoveList
        ' Score and triedX/triedY are reset first, so a caller reads 0 and -1 when no move was
        ' found.
        Score = 0
        triedX = -1
        triedY = -1
        tempNeed = New AIMatrix(ai, Width, Height, Top, Left)
        For x = 0 To Width
            For y = 0 To Height
                tempNeed.Value(x, y) = 9999
                ' A zone cell belongs to this front when its value plus 1000000 equals FrontID.
                ' Only such cells that this side owns (Owner 1) are seeded with 0.
                If ai.VAR_MATRIX_ZONES.Value(GetRealX(x), y + Top) + 1000000 = front.FrontID Then
                    If Owner.Value(x, y) = 1 Then
                        tempNeed.Value(x, y) = 0
                    End If
                End If
            Next y
        Next x

        ' Turns the seeded zone cells into the need field that the scoring below multiplies by
        ' 100.
        tempNeed.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, False, True, True, 0, False, 1.0F, 0, Nothing, -1, -1, -1, -1)

        ' lowestCost and bestX are set once, outside the unit loop, so units compete with each
        ' other and only the overall best pair survives. loopC records which unit owns that pair.
        lowestCost = 99999
        bestX = -1
        For loopA = 0 To front.units.counter
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopA))
            If tempUnit > -1 Then
                If ai.game.Data.UnitObj(tempUnit).DidMove = False And ai.game.Data.UnitObj(tempUnit).DidAttack = False Then
                    For x = 0 To Width
                        For y = 0 To Height

                            ' The unit's own hex is never a candidate, so each order is a real
                            ' move.
                            If GetRealX(x) <> ai.game.Data.UnitObj(tempUnit).X Or y + Top <> ai.game.Data.UnitObj(tempUnit).Y Then
                                If MoveCostMove(loopA).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False) Then
                                    ' A hex present in any of the three lists is never chosen.
                                    ' This method does not add to them.
                                    If passList.Exists(x, y, 3) = False Then
                                        If tempPassList.Exists(x, y, 3) = False Then
                                            If tryPassList.Exists(x, y, 3) = False Then
                                                tempCost = tempNeed.Value(x, y) * 100
                                                moveBetter = True

                                                ' Target inside this front's zone: exposure starts
                                                ' at 700, and the cost gets the stacking discount
                                                ' below.
                                                If ai.VAR_MATRIX_ZONES.Value(GetRealX(x), y + Top) + 1000000 = front.FrontID Then
                                                    exposureModifier = 700
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) + 1000000 = front.FrontID Then
                                                        ' When the unit already stands in the zone, a move
                                                        ' to another zone hex is allowed only if the
                                                        ' UnitCounter of its own hex is at least two above
                                                        ' the target's. Example: source 2 and target 0 gives
                                                        ' 1 > 0, so the move is allowed. Source 1 and target
                                                        ' 0 gives 0 <= 0, so it is refused. Inside the zone
                                                        ' a unit only moves from a larger stack to a clearly
                                                        ' smaller one.
                                                        If ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y).UnitCounter - 1 <= ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter Then
                                                            moveBetter = False
                                                        End If
                                                    End If

                                                    If moveBetter = True Then
                                                        ' The emptier the target hex, the larger the
                                                        ' divisor, the bigger the fixed subtraction and the
                                                        ' higher the recorded exposure. Example: a seeded
                                                        ' zone hex has need 0, so it scores -10 at
                                                        ' UnitCounter -1, -8 at 0, -6 at 1 and -4 at 2 or
                                                        ' more, and the emptiest one wins. A need of 3 gives
                                                        ' 300. That becomes 43 - 10 = 33 when the hex is
                                                        ' empty (CInt rounds 42.86 to 43) and 150 - 4 = 146
                                                        ' at 2 or more.
                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = -1 Then
                                                            tempCost = CInt(tempCost / 7)
                                                            tempCost -= 10
                                                            exposureModifier = 2000
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = 0 Then
                                                            tempCost = CInt(tempCost / 5)
                                                            tempCost -= 8
                                                            exposureModifier = 1700
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = 1 Then
                                                            tempCost = CInt(tempCost / 3)
                                                            tempCost -= 6
                                                            exposureModifier = 1300
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter >= 2 Then
                                                            tempCost = CInt(tempCost / 2)
                                                            tempCost -= 4
                                                            exposureModifier = 1000
                                                        End If
                                                    End If
                                                Else
                                                    ' Outside the zone: exposure is 500 and there is no
                                                    ' discount. A unit that already stands in the zone
                                                    ' is never pulled out to such a hex.
                                                    exposureModifier = 500
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) + 1000000 = front.FrontID Then
                                                        moveBetter = False
                                                    End If
                                                End If

                                                ' Against the start value of 99999, a hex outside
                                                ' the zone needs a need of 999 or less to qualify
                                                ' (999 * 100 = 99900), so hexes still at 9999 are
                                                ' never picked.
                                                If tempCost < lowestCost And moveBetter = True Then
                                                    lowestCost = tempCost
                                                    bestX = x
                                                    bestExposure = exposureModifier
                                                    bestY = y
                                                    loopC = tempUnit
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next y
                    Next x
                End If
            End If
        Next loopA

        If bestX > -1 Then
            ' triedX/triedY keep matrix coordinates, while the order gets map coordinates.
            triedX = bestX
            triedY = bestY
            tempMove = New AIMove
            tempMove.UnitAIid = ai.game.Data.UnitObj(loopC).AIid
            tempMove.MoveTo.x = GetRealX(bestX)
            tempMove.MoveTo.y = bestY + Top
            tempMove.MoveTo.onmap = True
            MoveList.AddMove(tempMove)
            ' Score is the exposure of the chosen hex: 2000, 1700, 1300 or 1000 for a zone hex
            ' from empty to stacked, and 500 for a hex outside the zone.
            Score = bestExposure
        End If

    End Sub

    ''' <summary>
    ''' Moves the front's land units and then its artillery toward a goal area. The goal is the
    ''' owned hexes of this front, or of the target front when TargetFrontID is above 0. Each unit
    ''' picks a hex that balances goal distance, route cost and range to enemy units. The order is
    ''' then cut back along the stored route to the farthest hex the unit can reach this turn. Land
    ''' and artillery use separate cost arrays, weights and routes but start from the same seeded
    ''' goal matrix, and DidMove and DidAttack are not checked.
    ''' </summary>
    Public Sub SetReserveMove()

        Dim bestX As Integer
        Dim bestY As Integer
        Dim centerX As Integer
        Dim centerY As Integer
        Dim lowestCost As Integer
        Dim tempCost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim pathHex As Coordinate
        Dim rangeToEnemy As Integer
        Dim loopA As Integer
        Dim loopB As Integer
        Dim loopC As Integer
        Dim tempUnit As Integer
        Dim TargetList As SimpleList
        Dim fromCount As Integer
        Dim tempMove As AIMove
        Dim tempNeed As AIMatrix
        Dim tempCoverMatrix As AIMatrix
        Dim newRange As Integer
        Dim CounterNeighbourFronts As Integer
        Dim check2 As Integer
        Dim tempFront As AIFront
        Dim tempFront2 As AIFront

        MoveList = New AIMoveList
        tempNeed = New AIMatrix(ai, Width, Height, Top, Left)
        For x = 0 To Width
            For y = 0 To Height
                tempNeed.Value(x, y) = 9999
                ' A TargetFrontID of 0 or below gathers the reserve on its own front's owned
                ' hexes. A higher value gathers it on the target front's owned hexes.
                If front.TargetFrontID <= 0 Then
                    If ai.frontMatrix.Value(GetRealX(x), y + Top) = front.FrontID Then
                        If Owner.Value(x, y) = 1 Then
                            tempNeed.Value(x, y) = 0
                        End If
                    End If
                Else
                    If ai.frontMatrix.Value(GetRealX(x), y + Top) = front.TargetFrontID Then
                        If Owner.Value(x, y) = 1 Then
                            tempNeed.Value(x, y) = 0
                        End If
                    End If
                End If
            Next y
        Next x

        If front.TargetFrontID > 0 Then
            tempFront = frontList.FindFront(front.TargetFrontID)
            If IsNothing(tempFront) = False Then
                ' For a target front with Stance 4 or FrontType 12, the seeded 0 value is spread
                ' further with ExpandSpecificValueForSameRegime before the goal field is built.
                If tempFront.Stance = 4 Or tempFront.FrontType = 12 Then
                    CounterNeighbourFronts = 0
                    TargetList = tempFront.GetNeighbourFrontList
                    For check2 = 0 To TargetList.Counter
                        tempFront2 = frontList.FindFront(TargetList.Id(check2))
                        If tempFront2.Stance = 4 Then
                            CounterNeighbourFronts += 1
                        End If
                    Next check2

                    ' TargetList.Counter is the last index, so Counter + 1 is the number of
                    ' neighbours. The spread reaches VAR_FRONTLINE_DEPTH only when every
                    ' neighbouring front is at Stance 4 and the target front has no friendly zero
                    ' border. Otherwise it is 1.
                    If CounterNeighbourFronts = TargetList.Counter + 1 And tempFront.HasFriendlyZeroBorder() = False Then
                        '### we don't use Ranged matrices, because then would count enemy ZOCs as well!!!!
                        tempNeed.ExpandSpecificValueForSameRegime(0, ai.VAR_FRONTLINE_DEPTH)

                        tempNeed = tempNeed
                    Else
                        tempNeed.ExpandSpecificValueForSameRegime(0, 1)

                        tempNeed = tempNeed

                    End If

                End If
            End If
        End If


        ' The seeded goal matrix is kept so that the land pass and the artillery pass can each
        ' clone it and expand it with their own move type.
        tempCoverMatrix = tempNeed.Clone

        centerX = 0
        centerY = 0
        fromCount = 0
        ' The goal center is the rounded average matrix position of all 0 cells. Example: 0 cells
        ' at (2,3), (4,5) and (5,5) give 11/3 and 13/3, which CInt rounds to (4,4). With no 0
        ' cells the center stays (0,0).
        For x = 0 To Width
            For y = 0 To Height
                If tempNeed.Value(x, y) = 0 Then
                    centerX += x
                    centerY += y
                    fromCount += 1
                End If

            Next y
        Next x

        If fromCount > 0 Then
            centerX = CInt(centerX / fromCount)
            centerY = CInt(centerY / fromCount)
        End If

        rangeToEnemy = 999

        ' With no land units the whole land pass is skipped.
        If front.units.counter > -1 Then
            For loopB = 0 To front.units.counter
                tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopB))
                If tempUnit > -1 Then
                    ' rangeToEnemy becomes the smallest value, over all units, of 1.5 times the
                    ' unit's distance to the goal center plus 8. For example, a nearest unit 6
                    ' hexes away gives 6 * 1.5 + 8 = 17. The value is then passed to the expansion
                    ' below.
                    tempCost = CInt(DrawMod.TGame.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y, 0, GetRealX(centerX), centerY + Top, 0, 9999) * 1.5) + 8
                    If tempCost < rangeToEnemy Then rangeToEnemy = tempCost
                End If
            Next loopB

            tempNeed = tempCoverMatrix.Clone
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(0))
            ' The move type comes from the first unit in front.units, so all land units are scored
            ' against one shared goal field.
            tempNeed.ExpandAsSimplifiedSupplyRouteMatrixFAST_IgnoreOwner(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(tempUnit).TempType).MoveType, Owner, 1, rangeToEnemy)

            For loopB = 0 To front.units.counter
                tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopB))
                If tempUnit > -1 Then
                    ' The empty branches skip units that have nothing to do: a unit already on a 0
                    ' cell of the goal field when a target front is set, or a unit inside its own
                    ' front when FrontType is not 2.
                    If front.TargetFrontID > 0 And tempNeed.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) = 0 Then
                    ElseIf front.FrontType <> 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) = front.FrontID Then
                    Else
                        'OK, now we found the closest unit and recalculated the move matrix around it. So we now can handle the rest
                        lowestCost = 99999999
                        bestX = -1
                        For x = 0 To Width
                            For y = 0 To Height
                                ' Any hex with a move cost under 999 is a candidate, not only the
                                ' ones reachable this turn. The walk below cuts the order back to
                                ' this turn's reach.
                                If MoveCostMove(loopB).Value(x, y) < 999 Then

                                    tempCost = tempNeed.Value(x, y) * 6

                                    newRange = Math.Min(10, Math.Max(1, enemyUnitDistance.Value(x, y)))
                                    tempCost += CInt(MoveCostMove(loopB).Value(x, y) / 2)
                                    fromCount = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1
                                    ' The cost is six times the goal need plus half the route
                                    ' cost. It is then shaped by enemy distance, clamped to 1..10:
                                    ' doubled at 1 or 2, unchanged at 3, and four times as large
                                    ' at 4 or more, which favours hexes 3 away from enemies.
                                    ' Example: need 2 and move cost 40 give 12 + 20 = 32. That
                                    ' stays 32 at range 3, becomes 64 at range 2 and 128 at range
                                    ' 5.
                                    If newRange >= 1 And newRange <= 2 Then
                                        tempCost *= 2
                                    ElseIf newRange >= 1 And newRange <= 3 Then
                                        tempCost += 0
                                    Else
                                        tempCost += tempCost * 3
                                    End If


                                    If tempCost < lowestCost Then
                                        lowestCost = tempCost
                                        bestX = x
                                        bestY = y
                                    End If
                                End If
                            Next y
                        Next x

                        If bestX > -1 Then
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                            pathHex.x = bestX
                            pathHex.y = bestY
                            pathHex.onmap = True

                            Dim walking As Boolean = True
                            Dim Counter6 As Integer = 0
                            Dim lowestap8 As Integer
                            lowestap8 = ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False)
                            Dim lowestcost8, tempcost8 As Integer
                            lowestcost8 = 9999


                            ' The route is followed back from the chosen hex through MoveFromMove
                            ' while the hex still costs more than the unit's lowest AP, and the
                            ' walk stops at the first hex within that AP. It also stops when a
                            ' step fails to lower the cost below the previous one, and after 300
                            ' steps. A predecessor with onmap False ends the loop with walking
                            ' still True, so no order follows.
                            While pathHex.onmap = True And walking = True
                                Counter6 += 1
                                ' A hex outside the matrix window ends the walk, and the check
                                ' after the loop then gives no order.
                                If pathHex.x > Width Or pathHex.y > Height Then
                                    walking = False
                                Else
                                    tempcost8 = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y, 0, pathHex.x, pathHex.y, 0, 9999)

                                    If MoveCostMove(loopB).Value(pathHex.x, pathHex.y) > lowestap8 And MoveCostMove(loopB).Value(pathHex.x, pathHex.y) < lowestcost8 Then
                                        lowestcost8 = MoveCostMove(loopB).Value(pathHex.x, pathHex.y)

                                        pathHex = MoveFromMove(loopB).Value(pathHex.x, pathHex.y)
                                    Else
                                        walking = False
                                    End If
                                End If
                                If Counter6 > 299 Then Exit While
                            End While

                            ' If the step cap ended the walk while walking was still True, no move
                            ' is added for this unit.
                            If walking = False Then
                                If pathHex.x > Width Or pathHex.y > Height Then
                                Else
                                    If pathHex.x = ai.game.Data.UnitObj(tempUnit).X + Left And pathHex.y = ai.game.Data.UnitObj(tempUnit).Y + Top Then
                                        loopA = loopA
                                    ElseIf MoveCostMove(loopB).Value(pathHex.x, pathHex.y) > 0 Then
                                        tempMove.MoveTo.x = GetRealX(pathHex.x)
                                        tempMove.MoveTo.y = pathHex.y + Top
                                        tempMove.MoveTo.onmap = True
                                        MoveList.AddMove(tempMove)
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            Next loopB
        End If

        rangeToEnemy = 999

        ' Artillery repeats the land pass with front.artUnits, the art cost and route arrays, a
        ' fresh clone of the seeded goal matrix, and a recomputed rangeToEnemy.
        If front.artUnits.counter > -1 Then
            For loopB = 0 To front.artUnits.counter
                tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopB))
                If tempUnit > -1 Then
                    tempCost = CInt(DrawMod.TGame.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y, 0, GetRealX(centerX), centerY + Top, 0, 9999) * 1.5) + 8
                    If tempCost < rangeToEnemy Then rangeToEnemy = tempCost
                End If
            Next loopB

            tempNeed = tempCoverMatrix.Clone
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(0))
            ' Unlike the land pass, this uses the full supply route expansion rather than the
            ' owner-ignoring fast one. It takes the first artillery unit's move type and
            ' rangeToEnemy.
            tempNeed.ExpandAsSimplifiedSupplyRouteMatrix(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(tempUnit).TempType).MoveType, Owner, 1, True, False, True, rangeToEnemy, False, 1.0F, 0, Nothing, -1, -1, -1, -1)

            For loopB = 0 To front.artUnits.counter
                tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopB))
                If tempUnit > -1 Then
                    If front.TargetFrontID > 0 And tempNeed.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) = 0 Then
                    ElseIf front.FrontType <> 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) = front.FrontID Then

                    Else
                        'OK, now we found the closest unit and recalculated the move matrix around it. So we now can handle the rest
                        lowestCost = 99999999
                        bestX = -1
                        ' When MoveCostArtMove is Nothing or shorter than front.artUnits, the unit
                        ' has no candidates and gets no order.
                        If IsNothing(MoveCostArtMove) = False Then
                            If loopB <= MoveCostArtMove.GetUpperBound(0) Then
                                For x = 0 To Width
                                    For y = 0 To Height
                                        If MoveCostArtMove(loopB).Value(x, y) < 999 Then

                                            tempCost = tempNeed.Value(x, y) * 2

                                            newRange = Math.Min(10, Math.Max(1, enemyUnitDistance.Value(x, y)))
                                            tempCost += CInt(MoveCostArtMove(loopB).Value(x, y) / 2)
                                            fromCount = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1
                                            If fromCount > 3 And front.TargetFrontID = 200 Then fromCount = fromCount

                                            ' Artillery weights goal need by 2 instead of 6. It
                                            ' adds a stacking penalty from fromCount = UnitCounter
                                            ' + 1, which is heaviest near enemies: fromCount * 10
                                            ' * (fromCount + 1) at range 1..3, fromCount * 4 *
                                            ' (fromCount + 1) at 4..5, and fromCount * 10 beyond
                                            ' that. Example: UnitCounter -1 gives fromCount 0 and
                                            ' no penalty. UnitCounter 1 gives fromCount 2, so the
                                            ' penalty is 60 at range 2, 24 at range 4 and 20 at
                                            ' range 8.
                                            If newRange >= 1 And newRange <= 3 Then
                                                tempCost += fromCount * 10 * (fromCount + 1)
                                            ElseIf newRange >= 1 And newRange <= 5 Then
                                                tempCost += fromCount * 4 * (fromCount + 1)
                                            Else
                                                tempCost += fromCount * 10
                                            End If


                                            If tempCost < lowestCost Then
                                                lowestCost = tempCost
                                                bestX = x
                                                bestY = y
                                            End If

                                        End If
                                    Next y
                                Next x
                            End If
                        End If

                        If bestX > -1 Then
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                            pathHex.x = bestX
                            pathHex.y = bestY
                            pathHex.onmap = True

                            Dim walking As Boolean = True
                            Dim Counter6 As Integer = 0
                            Dim lowestap8 As Integer
                            lowestap8 = ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False)

                            ' The artillery walk has no test that each step lowers the cost, and
                            ' it stops after 100 steps. Otherwise it cuts the order back to this
                            ' turn's reach in the same way as the land walk.
                            While pathHex.onmap = True And walking = True
                                Counter6 += 1
                                If pathHex.x > Width Or pathHex.y > Height Then
                                    walking = False
                                Else
                                    If MoveCostArtMove(loopB).Value(pathHex.x, pathHex.y) > lowestap8 Then
                                        pathHex = MoveFromArtMove(loopB).Value(pathHex.x, pathHex.y)
                                    Else
                                        walking = False
                                    End If
                                End If
                                If Counter6 > 99 Then Exit While
                            End While

                            If walking = False Then
                                If pathHex.x > Width Or pathHex.y > Height Then
                                Else
                                    If MoveCostArtMove(loopB).Value(pathHex.x, pathHex.y) > 0 Then
                                        tempMove.MoveTo.x = GetRealX(pathHex.x)
                                        tempMove.MoveTo.y = pathHex.y + Top
                                        tempMove.MoveTo.onmap = True
                                        MoveList.AddMove(tempMove)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next loopB
        End If

    End Sub

    ''' <summary>
    ''' For each idle unit, picks the airfield hex with the highest score that lies inside the front
    ''' area and is reachable this turn, and orders a move there. Here a higher score wins. Because
    ''' the best starts at 0, only positive scores are ever chosen, and a unit whose candidates all
    ''' score 0 or less gets no order.
    ''' </summary>
    Public Sub SetAirMove()

        Dim bestX As Integer
        Dim bestY As Integer
        Dim lowestCost As Integer
        Dim tempCost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loopA As Integer
        Dim loopB As Integer
        Dim loopC As Integer
        Dim tempUnit As Integer
        Dim tempMove As AIMove

        MoveList = New AIMoveList
        For loopB = 0 To front.units.counter
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopB))
            If tempUnit > -1 Then
                If ai.game.Data.UnitObj(tempUnit).DidMove = False And ai.game.Data.UnitObj(tempUnit).DidAttack = False Then

                    lowestCost = 0
                    bestX = -1
                    For x = 0 To Width
                        For y = 0 To Height
                            If MoveCostMove(loopB).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False) Then
                                If FrontArea.Value(x, y) > 0 And ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(x), Top + y, 0) Then
                                    ' The score starts at front area times 50 plus enemy distance
                                    ' times 50 (1000 when that distance is 0). It then loses 2000,
                                    ' 1000 or 500 at enemy distance 1, 2 or 3. Example: front area
                                    ' 4, enemy distance 5, move cost 30 and no supply or stack
                                    ' terms give 200 + 250 - 30 = 420. At enemy distance 2 the
                                    ' same hex gives 200 + 100 - 1000 - 30 = -730 and is never
                                    ' chosen.
                                    tempCost = FrontArea.Value(x, y) * 50
                                    If enemyDistance.Value(x, y) = 0 Then
                                        tempCost += 1000
                                    Else
                                        tempCost += enemyDistance.Value(x, y) * 50
                                    End If

                                    If enemyDistance.Value(x, y) = 1 Then tempCost -= 2000
                                    If enemyDistance.Value(x, y) = 2 Then tempCost -= 1000
                                    If enemyDistance.Value(x, y) = 3 Then tempCost -= 500

                                    ' The three supply tests are independent, so a hex that passes
                                    ' several thresholds gets each deduction.
                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                        tempCost -= 500
                                    End If
                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                        tempCost -= 1000
                                    End If
                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        tempCost -= 1500
                                    End If


                                    ' The stack modifier is scaled by 1000, so a modifier of 0.5
                                    ' adds 500.
                                    tempCost += CInt(1000 * ai.game.HandyFunctionsObj.GetAirFieldStackModifier(x, y, tempUnit))

                                    ' The route's move cost is subtracted, so between two equal
                                    ' fields the nearer one scores higher.
                                    tempCost -= MoveCostMove(loopB).Value(x, y)
                                    If ai.game.Data.UnitObj(tempUnit).X = x And ai.game.Data.UnitObj(tempUnit).Y = y Then
                                        tempCost += 100
                                    End If

                                    If tempCost > lowestCost Then
                                        lowestCost = tempCost
                                        bestX = x
                                        bestY = y
                                    End If
                                End If
                            End If
                        Next y
                    Next x

                    If bestX > -1 Then
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                        tempMove.MoveTo.x = GetRealX(bestX)
                        tempMove.MoveTo.y = bestY + Top
                        tempMove.MoveTo.onmap = True

                        MoveList.AddMove(tempMove)
                    End If
                End If
            End If
        Next loopB
    End Sub

    ''' <summary>
    ''' Picks a base airfield for each idle unit with the same scoring as SetAirMove. It then marks
    ''' the order as an air transport with an attack point at the target front.
    ''' </summary>
    Public Sub SetAirTransportMove()

        Dim bestX As Integer
        Dim bestY As Integer
        Dim lowestCost As Integer
        Dim tempCost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loopA As Integer
        Dim loopB As Integer
        Dim loopC As Integer
        Dim tempUnit As Integer
        Dim tempMove As AIMove
        Dim targetFront As AIFront
        Dim targetHex As Coordinate
        Dim TargetList As SimpleList
        Dim check As Integer

        MoveList = New AIMoveList
        For loopB = 0 To front.units.counter
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopB))
            If tempUnit > -1 Then
                If ai.game.Data.UnitObj(tempUnit).DidMove = False And ai.game.Data.UnitObj(tempUnit).DidAttack = False Then

                    lowestCost = 0
                    bestX = -1
                    For x = 0 To Width
                        For y = 0 To Height
                            If MoveCostMove(loopB).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False) Then
                                If FrontArea.Value(x, y) > 0 And ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(x), Top + y, 0) Then
                                    tempCost = FrontArea.Value(x, y) * 50
                                    If enemyDistance.Value(x, y) = 0 Then
                                        tempCost += 1000
                                    Else
                                        tempCost += enemyDistance.Value(x, y) * 50
                                    End If

                                    If enemyDistance.Value(x, y) = 1 Then tempCost -= 2000
                                    If enemyDistance.Value(x, y) = 2 Then tempCost -= 1000
                                    If enemyDistance.Value(x, y) = 3 Then tempCost -= 500

                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                        tempCost -= 500
                                    End If
                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                        tempCost -= 1000
                                    End If
                                    If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        tempCost -= 1500
                                    End If

                                    tempCost += CInt(1000 * ai.game.HandyFunctionsObj.GetAirFieldStackModifier(x, y, tempUnit))

                                    tempCost -= MoveCostMove(loopB).Value(x, y)
                                    If ai.game.Data.UnitObj(tempUnit).X = x And ai.game.Data.UnitObj(tempUnit).Y = y Then
                                        tempCost += 100
                                    End If

                                    If tempCost > lowestCost Then
                                        lowestCost = tempCost
                                        bestX = x
                                        bestY = y
                                    End If
                                End If
                            End If
                        Next y
                    Next x

                    If bestX > -1 Then
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                        tempMove.MoveTo.x = GetRealX(bestX)
                        tempMove.MoveTo.y = bestY + Top
                        tempMove.MoveTo.onmap = True

                        ' The attack point starts at the target front's average coordinate. When
                        ' that coordinate is off the map, the move is added without AttackOn and
                        ' without the air flags.
                        targetFront = frontList.FindFront(front.TargetFrontID)
                        targetHex = targetFront.GetAverageFrontCoordinate(-1)

                        If targetHex.onmap = True Then

                            TargetList = New SimpleList

                            ' Scans a 13 by 13 box around the average coordinate, clipped to
                            ' 0..Width and 0..Height, for units whose AIGroup equals the target
                            ' front ID. Each such unit adds one entry, weighted by distance to the
                            ' average point. Airfield hexes are offset by -1000, so they sort
                            ' apart from the other hexes.
                            For x = targetHex.x - 6 To targetHex.x + 6
                                For y = targetHex.y - 6 To targetHex.y + 6


                                    If x >= 0 And y >= 0 And x <= Width And y <= Height Then

                                        For check = 0 To ai.map.HexObj(x, y).UnitCounter
                                            If ai.game.Data.UnitObj(ai.map.HexObj(x, y).UnitList(check)).AIGroup = front.TargetFrontID Then
                                                If ai.game.HandyFunctionsObj.IsHexAirfield(x, y, 0) = True Then
                                                    TargetList.Add(check, -1000 + ai.game.HandyFunctionsObj.Distance(x, y, 0, targetHex.x, targetHex.y, 0, 9), x, y, 0, 0, 0, True, False)
                                                Else
                                                    TargetList.Add(check, ai.game.HandyFunctionsObj.Distance(x, y, 0, targetHex.x, targetHex.y, 0, 9), x, y, 0, 0, 0, True, False)
                                                End If
                                            End If

                                        Next check
                                    End If


                                Next y
                            Next x

                            ' After sorting, the entry at the last index supplies the attack hex.
                            ' With no entries, the average coordinate itself is used.
                            If TargetList.Counter > -1 Then
                                TargetList.Sort()
                                targetHex.x = TargetList.Data1(TargetList.Counter)
                                targetHex.y = TargetList.Data2(TargetList.Counter)
                            End If

                            tempMove.AttackOn.onmap = True
                            tempMove.AttackOn.x = targetHex.x
                            tempMove.AttackOn.y = targetHex.y
                            ' IsTransportAir and IsAir are only set together with AttackOn.
                            tempMove.IsTransportAir = True
                            tempMove.IsAir = True

                        End If
                        MoveList.AddMove(tempMove)
                    End If
                End If
            End If
        Next loopB
    End Sub

    ''' <summary>
    ''' For each front unit, either sends it toward the nearest front coordinate or, when it stands
    ''' on Coords(0), orders work on one of that hex's six sides. Coords(0).data1 selects the job: 1
    ''' builds a bridge (BridgeToo) on a river-and-road side without one, and 0 blows an existing
    ''' bridge (BlowToo) on such a side. Only Coords(0) is ever worked on; the other coordinates
    ''' only serve as move goals. DidMove and DidAttack are not checked.
    ''' </summary>
    Public Sub SetEngineerMoveForDelegation()
        Dim bestValue As Integer
        Dim workX As Integer
        Dim tempCost As Integer
        Dim y As Integer
        Dim loopA As Integer
        Dim loopB As Integer
        Dim loopC As Integer
        Dim tempUnit As Integer
        Dim tempMove As AIMove
        Dim movingToWorkHex As Boolean = False
        Dim bridgeApply As Boolean
        Dim chosenCounter As Integer = -1
        Dim workY As Integer
        Dim tempBool As Boolean
        Dim tempApply As Boolean
        Dim tempMatrix As AIMatrix

        MoveList = New AIMoveList
        For loopB = 0 To front.units.counter
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopB))
            If tempUnit > -1 Then
                bestValue = 99999
                workX = -1
                tempBool = False
                movingToWorkHex = False
                ' A unit counts as on site only when it stands exactly on Coords(0). In that case
                ' the movement part is skipped.
                If front.coordCount > -1 Then
                    If front.Coords(0).x = ai.game.Data.UnitObj(tempUnit).X Then
                        If front.Coords(0).y = ai.game.Data.UnitObj(tempUnit).Y Then
                            tempBool = True
                            ' From here on, workX holds the matrix column, workY the matrix row, and
                            ' bestValue the best distance value.
                            workX = front.Coords(0).x - Left
                            workY = front.Coords(0).y - Top
                        End If
                    End If
                End If

                If workX = -1 And tempBool = False Then
                    tempMatrix = New AIMatrix(ai, Width, Height, Top, Left)
                    tempMatrix.SetAllValuesTo(9999)
                    For loopC = 0 To front.coordCount
                        ' Every front coordinate is seeded with 0, so the unit is sent toward
                        ' whichever coordinate its reachable hexes lie nearest to. GetMatrixX and
                        ' y - Top give matrix indices, the counterparts of GetRealX and y + Top.
                        tempMatrix.Value(GetMatrixX(front.Coords(loopC).x), front.Coords(loopC).y - Top) = 0
                    Next loopC
                    bestValue = 9999
                    tempMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, True, 0, False, 1.0F, 0, Nothing, -1, -1, -1, -1)

                    For loopA = 0 To Width
                        For y = 0 To Height
                            If MoveCostMove(loopB).Value(loopA, y) <= ai.game.HandyFunctionsObj.GetLowestAP(tempUnit, False) Then
                                ' Hexes still at 9999 are never chosen, because bestValue starts at
                                ' 9999 and the test is strict. If nothing better is reachable,
                                ' workX stays -1 and no move is made.
                                If tempMatrix.Value(loopA, y) < bestValue Then
                                    bestValue = tempMatrix.Value(loopA, y)
                                    workX = loopA
                                    movingToWorkHex = True
                                    workY = y
                                End If
                            End If
                        Next y
                    Next loopA


                    If workX > -1 Then
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                        tempMove.MoveTo.x = GetRealX(workX)
                        tempMove.MoveTo.y = workY + Top
                        tempMove.MoveTo.onmap = True
                        MoveList.AddMove(tempMove)
                        movingToWorkHex = True

                    End If
                End If

                ' This block runs only when the unit stands on Coords(0). There movingToWorkHex is
                ' still False, so the check below always passes.
                If workX > -1 And tempBool = True Then
                    chosenCounter = -1
                    tempApply = False
                    bridgeApply = False
                    If front.coordCount > -1 Then
                        ' Any data1 other than 0 or 1 leaves both flags False, and no side is
                        ' chosen.
                        If front.Coords(0).data1 = 1 Then
                            tempApply = True
                        ElseIf front.Coords(0).data1 = 0 Then
                            bridgeApply = True
                        End If
                    End If

                    ' Sides 0 to 5 are checked in order. The first side with both RiverType and
                    ' RoadType above -1 whose bridge state fits the job is used. When no side
                    ' fits, chosenCounter stays -1 and no order is given.
                    For loopC = 0 To 5
                        If ai.map.HexObj(GetRealX(workX), workY + Top).RiverType(loopC) > -1 And ai.map.HexObj(GetRealX(workX), workY + Top).RoadType(loopC) > -1 Then
                            If ai.map.HexObj(GetRealX(workX), workY + Top).Bridge(loopC) = False And tempApply = True Then
                                chosenCounter = loopC
                                Exit For
                            ElseIf ai.map.HexObj(GetRealX(workX), workY + Top).Bridge(loopC) = True And bridgeApply = True Then
                                chosenCounter = loopC
                                Exit For
                            End If
                        End If
                    Next loopC

                    If chosenCounter > -1 Then

                        If ai.game.Data.UnitObj(tempUnit).X = workX + Left And ai.game.Data.UnitObj(tempUnit).Y = workY + Top Then
                            If movingToWorkHex = False Then
                                ' the unit is on the right spot and we will use it to build the object
                                If bridgeApply = True Then
                                    ' These orders carry only the side index in BlowToo or
                                    ' BridgeToo, with no MoveTo.
                                    tempMove = New AIMove
                                    tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                                    tempMove.BlowToo = chosenCounter
                                    MoveList.AddMove(tempMove)
                                ElseIf tempApply = True Then
                                    tempMove = New AIMove
                                    tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                                    tempMove.BridgeToo = chosenCounter
                                    MoveList.AddMove(tempMove)
                                End If
                            End If
                        End If
                    End If
                End If
                If workX = -1 Then
                    workX = workX
                End If
            End If
        Next loopB


    End Sub


End Class
