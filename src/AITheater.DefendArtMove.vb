' Plans artillery repositioning for one front of the AI theater and rescores retreat plans by
' supply. SetDefendArtMove works in theater matrix coordinates (map coordinates minus Left/Top).
' It scores every eligible owned hex by its distance to the nearest enemy against the artillery
' range and picks a target, or the n-th best target when threaded. It then checks which artillery
' unit gains enough by going there, walks the path back to a hex the unit can reach, and fills
' MoveList and Score. Rejected targets go into the by-reference pass lists so later calls skip
' them. ApplyFullRetreatSupplyScore sums GetRetreatSupplyGain over the last move per unit in
' MoveList and turns that sum into Score, using map coordinates.
Partial Public Class AITheater

    ''' <summary>
    ''' Lower hex scores are better throughout. Hexes in any of the three pass lists under tag 2 are
    ''' never chosen, and the lists are shared with the caller, so repeated calls move on to new
    ''' hexes. onlyUnitAiID limits the range and reach checks to one artillery unit. threadNumber
    ''' above 0 switches to candidate-list mode. MoveToFrontline only lets units move that have
    ''' neither moved nor attacked.
    ''' </summary>
    Public Sub SetDefendArtMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, stimulateDefend As Integer, Optional MoveToFrontline As Boolean = False, Optional threadNumber As Integer = -1, Optional onlyUnitAiID As Integer = -1)
        ' This stays True and is never changed here, so the walk-back toward a reachable hex below
        ' always runs.
        Dim walkBackToReach As Boolean = True
        ' A fresh MoveList means the Counter test at the end sees only moves from this call;
        ' triedX/triedY at -1 mean no hex has been tried yet.
        MoveList = New AIMoveList()
        Dim candidates As SimpleList
        Dim bestScore, bestX, bestY, hexX, hexY, artRange, artUnitNr, tmp, tmp2 As Integer
        ' 9999 is the ceiling: a target is used only when its final score falls below it.
        bestScore = 9999
        triedX = -1
        triedY = -1
        candidates = New SimpleList()
        ' 2 is the range used when Product is below 6.
        artRange = 2
        artUnitNr = -1
        Dim artNr As Integer
        Dim canReach As Boolean
        Dim artNr2, cityCap As Integer
        Dim moveFrom As Coordinate
        Dim chosenArtNr, chosenUnit, lowestCost, artIdx As Integer
        Dim repeatLoop As Boolean
        Dim currentValue, targetValue As Integer
        Dim chosenUnits As UnitList
        Dim unitNr, unitX, unitY, range, minDifference As Integer
        Dim minRatio As Single
        Dim cityCapUnit, cityCapTarget As Integer
        Dim move As AIMove
        Dim pathCoord As Coordinate

        ' For Product 6 and up, artRange becomes the shortest maximum range among matching
        ' artillery units, at most 12 because of the start value and floored at 1. artUnitNr keeps
        ' the last matching unit found, and the selection step later considers only that unit.
        ' With no match, artRange stays 12 and artUnitNr stays -1.
        If DrawMod.TGame.Data.Product >= 6 Then
            artRange = 12
            For artNr = 0 To front.artUnits.counter
                tmp = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(artNr))
                If tmp > -1 And (onlyUnitAiID = -1 Or onlyUnitAiID = front.artUnits.AIid(artNr)) Then
                    tmp2 = DrawMod.TGame.HandyFunctionsObj.GetMaxArtRange(tmp, 0)
                    If tmp2 < artRange Then
                        artRange = tmp2
                    End If
                    artUnitNr = tmp
                End If
            Next
            If artRange < 1 Then
                artRange = 1
            End If
        End If

        For hexX = 0 To Width
            For hexY = 0 To Height
                ' And binds tighter than Or here: a hex qualifies when Owner is 1 and it is either
                ' in this front's area, or in its attack area with allTroops 0.
                If Owner.Value(hexX, hexY) = 1 AndAlso (FrontArea.Value(hexX, hexY) = front.FrontID Or FrontAreaForAttack.Value(hexX, hexY) = front.FrontID And allTroops.Value(hexX, hexY) = 0) Then
                    canReach = False
                    ' A hex is kept only if at least one eligible artillery unit's move-cost
                    ' matrix has it below 999, the value this code treats as out of reach.
                    For artNr2 = 0 To front.artUnits.counter
                        If (onlyUnitAiID = -1 Or onlyUnitAiID = front.artUnits.AIid(artNr2)) AndAlso MoveCostArtMove(artNr2).Value(hexX, hexY) < 999 Then
                            canReach = True
                        End If
                    Next
                    If canReach Then
                        ' Long range (10 to 12) scores d = enemyUnitDistance best at artRange - 4.
                        ' With artRange 12: d 8 gives 0, d 12 gives 100, d 15 gives 1200 + 3 × 200
                        ' = 1800, and d 2 gives 100 + 10 × 100 = 1100.
                        If artRange >= 10 Then
                            If enemyUnitDistance.Value(hexX, hexY) = artRange Then
                                tmp = 100
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 1 Then
                                tmp = 70
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 2 Then
                                tmp = 50
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 3 Then
                                tmp = 20
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 4 Then
                                tmp = 0
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 5 Then
                                tmp = 40
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 6 Then
                                tmp = 100
                            ElseIf enemyUnitDistance.Value(hexX, hexY) > artRange Then
                                tmp = 1200 + 200 * (enemyUnitDistance.Value(hexX, hexY) - artRange)
                            ElseIf enemyUnitDistance.Value(hexX, hexY) < artRange Then
                                tmp = 100 + 100 * (artRange - enemyUnitDistance.Value(hexX, hexY))
                            Else
                                tmp = 999999
                            End If
                        ElseIf artRange <= 4 Then
                            If enemyUnitDistance.Value(hexX, hexY) = artRange Then
                                tmp = 0
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 1 Then
                                tmp = 0
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 2 Then
                                tmp = 90
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 3 Then
                                tmp = 150
                            ElseIf enemyUnitDistance.Value(hexX, hexY) > artRange Then
                                tmp = 1200 + 200 * (enemyUnitDistance.Value(hexX, hexY) - artRange)
                            ElseIf enemyUnitDistance.Value(hexX, hexY) < artRange Then
                                tmp = 150 + 100 * (artRange - enemyUnitDistance.Value(hexX, hexY))
                            Else
                                tmp = 999999
                            End If
                        Else
                            If enemyUnitDistance.Value(hexX, hexY) = artRange Then
                                tmp = 60
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 1 Then
                                tmp = 40
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 2 Then
                                tmp = 10
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 3 Then
                                tmp = 90
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 4 Then
                                tmp = 150
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 5 Then
                                tmp = 250
                            ElseIf enemyUnitDistance.Value(hexX, hexY) = artRange - 6 Then
                                tmp = 400
                            ElseIf enemyUnitDistance.Value(hexX, hexY) > artRange Then
                                tmp = 1200 + 200 * (enemyUnitDistance.Value(hexX, hexY) - artRange)
                            ElseIf enemyUnitDistance.Value(hexX, hexY) < artRange Then
                                tmp = 500 + 20 * (artRange - enemyUnitDistance.Value(hexX, hexY))
                            Else
                                tmp = 999999
                            End If
                        End If
                        ' After this, even the best table value starts at 10 before the
                        ' adjustments below.
                        tmp += 10
                        ' With VAR_CONSISTENT_OPPORTUNITY, a hex already inside range has its
                        ' score capped. Cities cap it at 200 - 25 × cityLevel (level 2 gives 150),
                        ' hexes with 4 or more roads at 200, bridges at 100, and the cap never
                        ' goes below 0. With none of these, the 99999 start leaves the score as it
                        ' is.
                        If ai.VAR_CONSISTENT_OPPORTUNITY AndAlso enemyUnitDistance.Value(hexX, hexY) < artRange Then
                            cityCap = 99999
                            If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location).Type).cityLevel > 0 Then
                                cityCap = 200 - ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location).Type).cityLevel * 25
                            End If
                            If ai.game.HandyFunctionsObj.HexRoadCount(hexX + Left, hexY + Top, 0) >= 4 Then
                                cityCap = Math.Min(200, cityCap)
                            End If
                            If ai.game.HandyFunctionsObj.HasHexBridge(hexX + Left, hexY + Top, 0) Then
                                cityCap = Math.Min(100, cityCap)
                            End If
                            If cityCap < 0 Then
                                cityCap = 0
                            End If
                            tmp = Math.Min(cityCap, tmp)
                        End If
                        ' A tenth of the defend importance is subtracted, so scores can go
                        ' negative; negative scores rank ahead of all positive ones.
                        tmp -= CInt(HexDefendImportance(hexX, hexY) / 10)
                        ' Each division below pulls the score toward 0, which favours roads, VP
                        ' hexes, supply sources and FuzzyOwnerAssured landscape while scores are
                        ' positive. They compound: a road hex with VP at or above both garrison
                        ' thresholds goes 360 → 180 → 90 → 30 → 10. CInt rounds halves to even.
                        If ai.game.HandyFunctionsObj.HasHexRoad(hexX + Left, hexY + Top, 0) Then
                            tmp = CInt(tmp / 2)
                        End If
                        If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).VP > 0 Then
                            tmp = CInt(tmp / 2)
                            If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).VP >= ai.VAR_GARRISON_RULE1_MIN_VP Then
                                tmp = CInt(tmp / 3)
                            End If
                            If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).VP >= ai.VAR_GARRISON_RULE2_MIN_VP Then
                                tmp = CInt(tmp / 3)
                            End If
                        End If
                        If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location2 > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location2).Type).isSupplySource Then
                            tmp = CInt(tmp / 16)
                        End If
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).LandscapeType).FuzzyOwnerAssured Then
                            tmp = CInt(tmp / 8)
                        End If
                        ' With a thread number, all free hexes are collected instead of keeping
                        ' the minimum. Thread n then takes the candidate at sorted position n - 1,
                        ' lowest first, so parallel threads try different hexes. With fewer candidates than
                        ' that, the score becomes 999999 and nothing moves.
                        If threadNumber > 0 Then
                            If Not passList.Exists(hexX, hexY, 2) Then
                                If Not tempPassList.Exists(hexX, hexY, 2) AndAlso Not tryPassList.Exists(hexX, hexY, 2) Then
                                    ' Each candidate is keyed hexX * 1000 + hexY, carries the
                                    ' score as sort weight and the hex in Data1/Data2, which are
                                    ' read back after sorting.
                                    candidates.Add(hexX * 1000 + hexY, tmp, hexX, hexY, 0, 0, 0, True, False)
                                End If
                            End If
                        ElseIf tmp < bestScore AndAlso Not passList.Exists(hexX, hexY, 2) AndAlso Not tempPassList.Exists(hexX, hexY, 2) AndAlso Not tryPassList.Exists(hexX, hexY, 2) Then
                            bestScore = tmp
                            bestX = hexX
                            bestY = hexY
                        End If
                    End If
                End If
            Next
        Next

        ' In thread mode the branch that lowers bestScore never runs, so with no candidates
        ' bestScore stays 9999 and no move is planned.
        If candidates.Counter > -1 And threadNumber > 0 Then
            candidates.SortHighSpeed()
            If threadNumber - 1 <= candidates.Counter Then
                bestScore = candidates.Weight(threadNumber - 1)
                bestX = candidates.Data1(threadNumber - 1)
                bestY = candidates.Data2(threadNumber - 1)
            Else
                bestX = -1
                bestY = -1
                bestScore = 999999
            End If
        End If

        ' triedX/triedY record the target even if no unit ends up moving there.
        If bestScore < 9999 Then
            triedX = bestX
            triedY = bestY
            chosenUnits = New UnitList()
            ' repeatLoop is False when the condition is tested, so this block makes one pass and
            ' adds at most one unit to chosenUnits.
            Do
                repeatLoop = False
                lowestCost = 9999
                For artIdx = 0 To front.artUnits.counter
                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(artIdx))
                    If (artUnitNr = -1 Or unitNr = artUnitNr) AndAlso unitNr > -1 Then
                        ' range is the unit's maximum range, shortened in steps and then by 2,
                        ' with a floor of 1. For example 12 → 11 → 9, and 25 → 24 → 23 → 21 → 19.
                        ' Before Product 6 it is 2 - 2, raised to 1.
                        range = 2
                        If DrawMod.TGame.Data.Product >= 6 Then
                            range = DrawMod.TGame.HandyFunctionsObj.GetMaxArtRange(unitNr, 0)
                            If range < 1 Then
                                range = 1
                            End If
                            If range >= 10 Then
                                range -= 1
                            End If
                            If range > 18 Then
                                range -= 1
                            End If
                            If range > 21 Then
                                range -= 2
                            End If
                            If range > 24 Then
                                range -= 2
                            End If
                        End If
                        range -= 2
                        If range < 1 Then
                            range = 1
                        End If
                        ' This reads as Not MoveToFrontline Or (not moved And not attacked). The
                        ' cost test against lowestCost keeps the cheapest accepted unit so far.
                        If Not chosenUnits.CheckIfPresent(unitNr) AndAlso MoveCostArtMove(artIdx).Value(bestX, bestY) < lowestCost AndAlso (Not MoveToFrontline Or Not ai.game.Data.UnitObj(unitNr).DidMove And Not ai.game.Data.UnitObj(unitNr).DidAttack) Then
                            ' unitX/unitY index the same theater matrices as bestX/bestY; the Y
                            ' side subtracts Top.
                            unitX = GetMatrixX(ai.game.Data.UnitObj(unitNr).X)
                            unitY = ai.game.Data.UnitObj(unitNr).Y - Top
                            ' A unit already standing on the target is skipped.
                            If Not (unitX = bestX And unitY = bestY) Then
                                ' tmp scores the target with a band table like the one above, but
                                ' using the shortened range; tmp2 below applies the same formula
                                ' to the unit's own hex.
                                If enemyUnitDistance.Value(bestX, bestY) = range Then
                                    tmp = 0
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 1 Then
                                    tmp = 30
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 2 Then
                                    tmp = 60
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 3 Then
                                    tmp = 90
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 4 And range > 5 Then
                                    tmp = 150
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 5 And range > 7 Then
                                    tmp = 250
                                ElseIf enemyUnitDistance.Value(bestX, bestY) = range - 6 And range > 9 Then
                                    tmp = 400
                                ElseIf enemyUnitDistance.Value(bestX, bestY) > range Then
                                    tmp = 1200 + (enemyUnitDistance.Value(bestX, bestY) - range) * 150
                                ElseIf enemyUnitDistance.Value(bestX, bestY) < range Then
                                    tmp = 500 + (range - enemyUnitDistance.Value(bestX, bestY)) * 20
                                Else
                                    tmp = 999999
                                End If
                                ' These branches override the band value. With range 8 or more,
                                ' anything beyond 40% of range becomes 0; otherwise anything at or
                                ' beyond half the range, rounded up, becomes 0. Example, range 9
                                ' and d 3: 500 + 6 × 20 = 620, and since 3 > 2.25 this becomes
                                ' CInt(620 / 3) - 200 = 7.
                                If enemyUnitDistance.Value(bestX, bestY) > range * 0.4 And range >= 8 Then
                                    tmp = 0
                                ElseIf enemyUnitDistance.Value(bestX, bestY) >= Math.Ceiling(range / 2) Then
                                    tmp = 0
                                ElseIf enemyUnitDistance.Value(bestX, bestY) > range * 0.25 And range >= 8 Then
                                    tmp = CInt(tmp / 3)
                                    tmp -= 200
                                End If
                                ' Edge-of-range penalty. With range 8 or more, add 300 × CInt(d -
                                ' 0.7 × range) when d exceeds 70% of range; range 9 and d 9 add
                                ' 300 × CInt(2.7) = 900. Smaller ranges add 300 per hex beyond
                                ' range - 1, so range 5 and d 5 add 300.
                                If range >= 8 Then
                                    If enemyUnitDistance.Value(bestX, bestY) > range * 0.7 Then
                                        tmp += 300 * CInt(enemyUnitDistance.Value(bestX, bestY) - range * 0.7)
                                    End If
                                ElseIf enemyUnitDistance.Value(bestX, bestY) + 1 - range > 0 Then
                                    tmp += 300 * (enemyUnitDistance.Value(bestX, bestY) + 1 - range)
                                End If
                                ' Close-contact penalty. The limit is Ceiling((range + 1) × 0.15),
                                ' which is 2 for range 9, so d 2 adds 400, d 1 adds 800 and d 0
                                ' adds 1200.
                                If enemyUnitDistance.Value(bestX, bestY) <= Math.Ceiling((range + 1) * 0.15) Then
                                    tmp += 400 * CInt(1 + Math.Ceiling((range + 1) * 0.15) - enemyUnitDistance.Value(bestX, bestY))
                                End If

                                ' The unit's current hex gets the identical scoring, so tmp2 and
                                ' tmp can be compared directly.
                                If enemyUnitDistance.Value(unitX, unitY) = range Then
                                    tmp2 = 0
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 1 Then
                                    tmp2 = 30
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 2 Then
                                    tmp2 = 60
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 3 Then
                                    tmp2 = 90
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 4 And range > 5 Then
                                    tmp2 = 150
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 5 And range > 7 Then
                                    tmp2 = 250
                                ElseIf enemyUnitDistance.Value(unitX, unitY) = range - 6 And range > 9 Then
                                    tmp2 = 400
                                ElseIf enemyUnitDistance.Value(unitX, unitY) > range Then
                                    tmp2 = 1200 + (enemyUnitDistance.Value(unitX, unitY) - range) * 150
                                ElseIf enemyUnitDistance.Value(unitX, unitY) < range Then
                                    tmp2 = 500 + (range - enemyUnitDistance.Value(unitX, unitY)) * 20
                                Else
                                    tmp2 = 999999
                                End If
                                If enemyUnitDistance.Value(unitX, unitY) > range * 0.4 And range >= 8 Then
                                    tmp2 = 0
                                ElseIf enemyUnitDistance.Value(unitX, unitY) >= Math.Ceiling(range / 2) Then
                                    tmp2 = 0
                                ElseIf enemyUnitDistance.Value(unitX, unitY) > range * 0.25 And range >= 8 Then
                                    tmp2 = CInt(tmp2 / 3)
                                    tmp2 -= 200
                                End If
                                If range >= 8 Then
                                    If enemyUnitDistance.Value(unitX, unitY) > range * 0.7 Then
                                        tmp2 += 300 * CInt(enemyUnitDistance.Value(unitX, unitY) - range * 0.7)
                                    End If
                                ElseIf enemyUnitDistance.Value(unitX, unitY) + 1 - range > 0 Then
                                    tmp2 += 300 * (enemyUnitDistance.Value(unitX, unitY) + 1 - range)
                                End If
                                If enemyUnitDistance.Value(unitX, unitY) <= Math.Ceiling((range + 1) * 0.15) Then
                                    tmp2 += 400 * CInt(1 + Math.Ceiling((range + 1) * 0.15) - enemyUnitDistance.Value(unitX, unitY))
                                End If

                                ' Same city, junction and bridge caps as in the hex pass, first
                                ' for the current hex and then for the target, each only when that
                                ' hex is inside range.
                                If ai.VAR_CONSISTENT_OPPORTUNITY AndAlso enemyUnitDistance.Value(unitX, unitY) < range Then
                                    cityCapUnit = 99999
                                    If ai.game.Data.MapObj(0).HexObj(unitX + Left, unitY + Top).Location > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(unitX + Left, unitY + Top).Location).Type).cityLevel > 0 Then
                                        cityCapUnit = 200 - ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(unitX + Left, unitY + Top).Location).Type).cityLevel * 25
                                    End If
                                    If ai.game.HandyFunctionsObj.HexRoadCount(unitX + Left, unitY + Top, 0) >= 4 Then
                                        cityCapUnit = Math.Min(200, cityCapUnit)
                                    End If
                                    If ai.game.HandyFunctionsObj.HasHexBridge(unitX + Left, unitY + Top, 0) Then
                                        cityCapUnit = Math.Min(100, cityCapUnit)
                                    End If
                                    If cityCapUnit < 0 Then
                                        cityCapUnit = 0
                                    End If
                                    tmp2 = Math.Min(cityCapUnit, tmp2)
                                End If
                                If ai.VAR_CONSISTENT_OPPORTUNITY AndAlso enemyUnitDistance.Value(bestX, bestY) < range Then
                                    cityCapTarget = 99999
                                    If ai.game.Data.MapObj(0).HexObj(bestX + Left, bestY + Top).Location > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(bestX + Left, bestY + Top).Location).Type).cityLevel > 0 Then
                                        cityCapTarget = 200 - ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(bestX + Left, bestY + Top).Location).Type).cityLevel * 25
                                    End If
                                    If ai.game.HandyFunctionsObj.HexRoadCount(bestX + Left, bestY + Top, 0) >= 4 Then
                                        cityCapTarget = Math.Min(200, cityCapTarget)
                                    End If
                                    If ai.game.HandyFunctionsObj.HasHexBridge(bestX + Left, bestY + Top, 0) Then
                                        cityCapTarget = Math.Min(100, cityCapTarget)
                                    End If
                                    If cityCapTarget < 0 Then
                                        cityCapTarget = 0
                                    End If
                                    tmp = Math.Min(cityCapTarget, tmp)
                                End If
                                tmp2 -= CInt(HexDefendImportance(unitX, unitY) / 10)
                                tmp -= CInt(HexDefendImportance(bestX, bestY) / 10)
                                ' Only the target score is raised, by entrenchment / 300, 10%, and
                                ' move cost / 300 of itself. Example: 300 with entrenchment 60 and
                                ' cost 30 becomes 300 + 60 + 30 + 30 = 420. So entrenchment and
                                ' travel make a move look worse, and a negative target grows more
                                ' negative.
                                tmp += CInt(tmp * DrawMod.TGame.HandyFunctionsObj.GetAverageEntrench(unitNr) / 300) + CInt(tmp * 0.1) + CInt(tmp * MoveCostArtMove(artIdx).Value(bestX, bestY) / 300)
                                currentValue = tmp2
                                targetValue = tmp
                                minDifference = 200
                                minRatio = 0.33F
                                ' Accepted only when the target is lower than the current hex by
                                ' at least 200 and by more than 33% of the current score, and
                                ' costs less than any unit accepted so far. Current 900 and target
                                ' 420 give a gap of 480, above 297 and 200, so the move is
                                ' accepted. Current 300 and target 150 give a gap of 150 and are
                                ' rejected.
                                If Math.Abs(currentValue - targetValue) > currentValue * minRatio And targetValue < currentValue And lowestCost > MoveCostArtMove(artIdx).Value(bestX, bestY) And Math.Abs(currentValue - targetValue) >= minDifference Then
                                    lowestCost = MoveCostArtMove(artIdx).Value(bestX, bestY)
                                    chosenUnit = unitNr
                                    moveFrom = MoveFromArtMove(artIdx).Value(bestX, bestY)
                                    chosenArtNr = artIdx
                                End If
                            End If
                        End If
                    End If
                Next
                ' lowestCost below 999 means a unit was accepted, and its artillery index is
                ' stored in chosenUnits.data. Otherwise the target goes into tempPassList here and
                ' into passList further below.
                If lowestCost < 999 Then
                    chosenUnits.add(chosenUnit, chosenArtNr, -1, -1)
                Else
                    tempPassList.AddCoord(bestX, bestY, 2)
                End If
                repeatLoop = False
            Loop While repeatLoop

            ' Starting at the target, the walk follows MoveFromArtMove back to the first hex whose
            ' move cost fits within the unit's GetLowestAp. It gives up after 99 steps, when a
            ' coordinate is off map, or when it leaves the matrix.
            If chosenUnits.counter > -1 Then
                For artIdx = 0 To chosenUnits.counter
                    unitNr = chosenUnits.unr(artIdx)
                    chosenArtNr = chosenUnits.data(artIdx)
                    pathCoord.onmap = True
                    pathCoord.x = bestX
                    pathCoord.y = bestY
                    If MoveToFrontline Or walkBackToReach Then
                        tmp = 0
                        While pathCoord.onmap And tmp < 99 And pathCoord.x <= Width And pathCoord.y <= Height
                            tmp += 1
                            If MoveCostArtMove(chosenArtNr).Value(pathCoord.x, pathCoord.y) <= ai.game.HandyFunctionsObj.GetLowestAp(unitNr, False) Then
                                Exit While
                            End If
                            pathCoord = MoveFromArtMove(chosenArtNr).Value(pathCoord.x, pathCoord.y)
                        End While
                        ' bestX/bestY now hold the reachable hex the move goes to, while bestScore
                        ' still belongs to the original target and feeds Score below.
                        bestX = pathCoord.x
                        bestY = pathCoord.y
                    End If
                    ' The reachable hex must itself be absent from all three pass lists; otherwise
                    ' no move is added and Score is left unchanged.
                    If pathCoord.onmap AndAlso Not passList.Exists(pathCoord.x, pathCoord.y, 2) AndAlso Not tempPassList.Exists(pathCoord.x, pathCoord.y, 2) AndAlso Not tryPassList.Exists(pathCoord.x, pathCoord.y, 2) Then
                        move = New AIMove()
                        move.UnitAIid = ai.game.Data.UnitObj(unitNr).AIid
                        move.IsArt = True
                        ' Matrix coordinates go back to map coordinates: GetRealX for X and + Top
                        ' for Y.
                        move.MoveTo.x = GetRealX(bestX)
                        move.MoveTo.y = bestY + Top
                        move.MoveTo.onmap = True
                        MoveList.AddMove(move)
                        MoveList.ArtPresent = True
                    End If
                Next
            Else
                ' No unit gained enough, so passList keeps this target out of later calls.
                passList.AddCoord(bestX, bestY, 2)
            End If
        End If

        If MoveList.Counter > -1 Then
            ' Example: bestScore 40 and stimulateDefend 10 give 200 - 40 - 20 = 140. When no move
            ' was added, Score keeps its earlier value.
            Score = 200 - bestScore - stimulateDefend * 2
            If 0 > Score Then
                Score = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes map coordinates. The result is positive when the to hex has lower friendlySupplyMatrix
    ''' values than the from hex, and 0 when either value is negative.
    ''' </summary>
    Public Function GetRetreatSupplyGain(fromX As Integer, fromY As Integer, toX As Integer, toY As Integer) As Integer
        Dim fromSupply As Integer = ai.friendlySupplyMatrix.Value(fromX, fromY)
        Dim fromIdeal, fromSteps As Integer
        Dim walker As Coordinate
        Dim toSupply As Integer = ai.friendlySupplyMatrix.Value(toX, toY)
        fromIdeal = ai.idealFriendlySupplyMatrix.Value(fromX, fromY)
        Dim toIdeal As Integer = ai.idealFriendlySupplyMatrix.Value(toX, toY)
        If fromSupply < 0 OrElse toSupply < 0 Then
            Return 0
        End If
        ' fromSteps counts hops along friendlySupplyMatrixCameFrom until the chain leaves the
        ' theater's map rectangle (Left..Left+Width, Top..Top+Height) or reaches an off-map
        ' coordinate. Passing 399 hops stops the walk and zeroes the count.
        walker.x = fromX
        walker.y = fromY
        walker.onmap = True
        fromSteps = 0
        While walker.onmap
            walker = ai.friendlySupplyMatrixCameFrom.Value(walker.x, walker.y)
            If walker.x > Left + Width Or walker.y > Top + Height Or walker.x < Left Or walker.y < Top Then
                Exit While
            End If
            fromSteps += 1
            If fromSteps > 399 Then
                Exit While
            End If
        End While
        If fromSteps > 399 Then
            fromSteps = 0
        End If
        walker.x = toX
        walker.y = toY
        walker.onmap = True
        Dim toSteps As Integer = 0
        While walker.onmap
            walker = ai.friendlySupplyMatrixCameFrom.Value(walker.x, walker.y)
            If walker.x > Left + Width Or walker.y > Top + Height Or walker.x < Left Or walker.y < Top Then
                Exit While
            End If
            toSteps += 1
            If toSteps > 399 Then
                Exit While
            End If
        End While
        ' If the to walk passed the cap, both counts are zeroed so the step bonus below drops out.
        If fromSteps > 399 Or toSteps > 399 Then
            fromSteps = 0
            toSteps = 0
        End If
        ' Values are capped at 9999 and supply gets +1. When both supply values are at least 5999
        ' but both ideal values are under 1999 with the from hex worse, the ideal values are
        ' compared instead.
        fromSupply = Math.Min(9999, fromSupply) + 1
        toSupply = Math.Min(9999, toSupply) + 1
        fromIdeal = Math.Min(9999, fromIdeal)
        toIdeal = Math.Min(9999, toIdeal)
        If fromSupply >= 5999 And toSupply >= 5999 And fromIdeal < 1999 And toIdeal < 1999 AndAlso fromIdeal > toIdeal Then
            fromSupply = fromIdeal
            toSupply = toIdeal
        End If
        ' Example: supply 50 → 30 and ideal 40 → 25 give (51 - 31) × 10 = 200, plus 15 = 215.
        ' CInt(√215 = 14.66) = 15, times 10 = 150, and 8 from-steps against 5 to-steps make 153.
        ' Negative gains skip the square root and stay linear.
        Dim gain As Integer = fromSupply - toSupply
        gain *= 10
        If fromIdeal > toIdeal And toIdeal < 1999 And fromIdeal < 1999 Then
            gain += fromIdeal - toIdeal
        End If
        If gain > 0 Then
            gain = CInt(Math.Sqrt(gain)) * 10
        End If
        If fromSteps > toSteps Then
            gain += fromSteps - toSteps
        End If
        Return gain
    End Function

    ''' <summary>
    ''' Replaces Score with the total supply gain of MoveList, keeping the previous Score only as a
    ''' tie-break. It also appends the breakdown to logString and returns it.
    ''' </summary>
    Public Function ApplyFullRetreatSupplyScore() As String
        Dim rawScore As Double
        Dim logText As String
        Dim oldScore As Integer = Score
        Dim seenUnits As HashSet(Of Integer)
        Dim totalGain As Long = 0L
        seenUnits = New HashSet(Of Integer)()
        Dim tieBreak, moveNr As Integer
        Dim move As AIMove
        Dim unitX, unitY, unitNr As Integer
        ' Walking backwards through seenUnits means only each unit's last move counts. Off-map
        ' targets are skipped before the unit is marked, so an earlier on-map move of that unit
        ' can still count.
        For moveNr = MoveList.Counter To 0 Step -1
            move = MoveList.Move(moveNr)
            If Not move.MoveTo.onmap Then
                Continue For
            End If
            If Not seenUnits.Add(move.UnitAIid) Then
                Continue For
            End If
            unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(move.UnitAIid)
            If unitNr >= 0 Then
                unitX = ai.game.Data.UnitObj(unitNr).X
                unitY = ai.game.Data.UnitObj(unitNr).Y
                ' Both the unit's position and the target must lie within 0..MapWidth and
                ' 0..MapHeight inclusive, otherwise the move adds nothing.
                If unitX >= 0 AndAlso unitY >= 0 AndAlso unitX <= map.MapWidth AndAlso unitY <= map.MapHeight AndAlso move.MoveTo.x >= 0 AndAlso move.MoveTo.y >= 0 AndAlso move.MoveTo.x <= map.MapWidth AndAlso move.MoveTo.y <= map.MapHeight Then
                    totalGain += GetRetreatSupplyGain(unitX, unitY, move.MoveTo.x, move.MoveTo.y)
                End If
            End If
        Next
        ' tieBreak maps any old Score into the open range -499..499 (140 gives 61, 100000 gives
        ' 494), so after the gain is multiplied by 1000 one point of gain always outranks the old
        ' Score.
        tieBreak = CInt(499.0 * oldScore / (1000.0 + Math.Abs(CDbl(oldScore))))
        rawScore = 1000.0 * totalGain + tieBreak
        ' The Long total times 1000 can exceed Int32, so the value is clamped before CInt.
        Score = CInt(Math.Max(-2147483647.0, Math.Min(2147483646.0, rawScore)))
        ' The value logged as RawScore is the previous Score, before this rescoring.
        logText = " ,FullRetreatSupplyGain: " & totalGain.ToString() & " ,TacticalTie: " & tieBreak.ToString() & " ,RawScore: " & oldScore.ToString()
        logString &= logText
        Return logText
    End Function

End Class
