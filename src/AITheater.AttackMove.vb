Partial Public Class AITheater
    ''' <summary>
    ''' Chooses one side-2 hex as the target. It scores every eligible hex, or takes the
    ''' ThreadNumber-th best in threaded mode. It then gathers direct attackers one at a time,
    ''' cheapest first, until the estimated strength ratio reaches minAttack or a stack limit is
    ''' hit. After that it adds ranged and adjacent artillery. The result is MoveTo and AttackOn
    ''' orders, which are returned in MoveList, and the field Score is set for comparing plans.
    ''' </summary>
    Public Function SetAttackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateAttack As Integer, Optional ByVal forEncircled As Boolean = False, Optional ByVal ThreadNumber As Integer = -1, Optional ByVal checkPerc As Integer = 50, Optional ByRef errList As SimpleList = Nothing, Optional ByVal forcedTargetX As Integer = -1, Optional ByVal forcedTargetY As Integer = -1) As AIMoveList
        ' MoveList is a field that is replaced on every call, and the function returns that same
        ' object. A caller keeping the previous result therefore keeps a list that later calls no
        ' longer touch.
        MoveList = New AIMoveList

        Dim tempInt As Integer = 0
        Dim tempSimple As SimpleList 'hex list
        Dim bestScore As Integer
        Dim tempsingle As Single
        Dim counter As Integer
        Dim counter2 As Integer
        Dim counter3 As Integer
        Dim counter4 As Integer
        Dim counter5 As Integer
        Dim counter6 As Integer
        Dim tempVar2 As Integer
        Dim tempvar3 As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim int1 As Integer
        Dim int2 As Integer
        Dim target As Integer
        Dim tempVar As Integer
        Dim v1 As Single
        Dim tempSingle2 As Single
        Dim tempsingle3 As Single
        Dim concentricWith As Single
        Dim maxConcentric As Single = 1
        Dim attackRatio As Single
        Dim averageLos As Integer = 0
        Dim tempInt1 As Integer
        Dim tempInt2 As Integer
        Dim tempInt3 As Integer
        Dim tempInt4 As Integer
        Dim tempInt5 As Integer
        Dim tempInt6 As Integer
        Dim helphex As Coordinate
        Dim helphex2 As Coordinate
        Dim apPreview As Coordinate
        Dim tempBoolRiver As Boolean
        Dim tempBoolRiver2 As Boolean
        Dim tempBoolRiver3 As Boolean
        Dim tryCount As Integer
        Dim randomSeed As Integer
        Dim seededRandom As Random

        Dim minAttack As Single = 3
        Dim maxAttack As Single = 1.5

        triedX = -1
        triedY = -1
        logstring = "nada2"
        ' Hexes given -9999999 below stay under this starting value, so in the single-best branch
        ' they can never become the target.
        bestScore = -999999
        tempSimple = New SimpleList
        For i = 0 To Width
            For j = 0 To Height
                ' When a forced target is given, every other cell is skipped and only that one hex
                ' can be scored.
                If forcedTargetX >= 0 AndAlso forcedTargetY >= 0 Then
                    If i <> forcedTargetX OrElse j <> forcedTargetY Then Continue For
                End If
                If Owner.Value(i, j) = 2 Then
                    If i + Left = 8 And j + Top = 7 Then
                        tempInt = tempInt
                    End If

                    ' A hex is scored only if it lies in this front's attack area and the front's
                    ' troops can reach it. In encircled mode, reach is not required.
                    If FrontAreaForAttack.Value(i, j) = front.FrontID And (forEncircled = True Or TroopsReach.Value(i, j) > 0) Then
                        If forEncircled = False Then
                            ' The normal score is attack opportunity plus attack importance,
                            ' divided by 1 + landscape defense bonus / 100. For example, 600 on
                            ' terrain with bonus 50 becomes 400.
                            tempInt = HexAttackOpportunity(i, j)
                            tempvar = HexAttackImportance(i, j, 0)
                            tempInt += tempvar
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(i), j + Top).LandscapeType).TempDefenseBonus > 0 Then
                                tempInt /= 1 + (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(i), j + Top).LandscapeType).TempDefenseBonus / 100)
                            End If

                            ' Neighbours that belong to any regime count as accessible, and those
                            ' of the current turn's regime count as own. The score is first
                            ' multiplied by the concentric bonus of the own neighbours. It is then
                            ' cut when few accessible neighbours are own: share 0 gives ×0.15, up
                            ' to 0.2 gives ×0.3, up to 0.3 gives ×0.52, up to 0.4 gives ×0.75. For
                            ' example, 1 own out of 5 gives 0.2, so ×0.3.
                            If ai.VAR_EMPHASIS_FOR_CONCENTRIC = True And troopsstrength.Value(i, j) > 0 Then
                                Dim neigh As New Neighbours
                                Dim ownNeigh As Integer = 0
                                Dim ownNeighAccess As Integer = 0
                                For counter = 0 To 5
                                    helphex = ai.TempHexNeighbour(GetRealX(i), (j + Top), counter)
                                    If helphex.onmap = True Then
                                        If ai.game.Data.MapObj(0).HexObj(helphex.x, helphex.y).Regime <> -1 Then
                                            ownNeighAccess += 1
                                        End If
                                        If ai.game.Data.MapObj(0).HexObj(helphex.x, helphex.y).Regime = ai.game.Data.Turn Then
                                            neigh.data(counter) = 1
                                            ownNeigh += 1
                                        End If
                                    End If
                                Next
                                tempsingle = ai.game.HandyFunctionsObj.GetConcentricBonus(neigh, False, True)
                                If tempInt > 0 And tempsingle > 1 Then
                                    tempInt *= tempsingle
                                End If

                                If ownNeighAccess > 0 Then
                                    tempsingle = ownNeigh / ownNeighAccess
                                    If tempsingle <= 0 Then
                                        tempInt *= 0.15
                                    ElseIf tempsingle <= 0.2 Then
                                        tempInt *= 0.3
                                    ElseIf tempsingle <= 0.3 Then
                                        tempInt *= 0.52
                                    ElseIf tempsingle <= 0.4 Then
                                        tempInt *= 0.75
                                    End If

                                End If
                            End If
                            ' For each neighbour held by another regime, the concentric bonus this
                            ' regime already has around that neighbour is computed, and the
                            ' highest one is kept. A score of 200 with best bonus 1.5 becomes 300
                            ' + 50 = 350.
                            If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC = True And troopsstrength.Value(i, j) > 0 Then
                                tempsingle = 1
                                For counter = 0 To 5
                                    helphex = ai.TempHexNeighbour(GetRealX(i), (j + Top), counter)
                                    If helphex.onmap = True Then
                                        If ai.game.Data.MapObj(0).HexObj(helphex.x, helphex.y).Regime <> ai.game.Data.Turn And ai.game.Data.MapObj(0).HexObj(helphex.x, helphex.y).Regime <> -1 Then
                                            Dim neigh As New Neighbours

                                            For counter2 = 0 To 5
                                                helphex2 = ai.TempHexNeighbour(helphex.x, helphex.y, counter2)
                                                If helphex2.onmap = True Then
                                                    If ai.game.Data.MapObj(0).HexObj(helphex2.x, helphex2.y).Regime = ai.game.Data.Turn Then
                                                        neigh.data(counter2) = 1
                                                    End If
                                                End If
                                            Next

                                            tempSingle2 = ai.game.HandyFunctionsObj.GetConcentricBonus(neigh, False, True)
                                            If tempSingle2 > tempsingle Then
                                                tempsingle = tempSingle2
                                            End If
                                        End If
                                    End If
                                Next

                                If tempInt > 0 And tempsingle > 1 Then
                                    tempInt = CInt(tempInt * tempsingle) + CInt((tempsingle - 1) * 100)
                                End If

                            End If
                            ' Each supply threshold that the hex exceeds subtracts its own amount,
                            ' so a hex beyond all four loses 750 + 250 + 70 + 20 = 1090.
                            If friendlySupplyIdeal.Value(i, j) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                tempInt -= 750
                            End If
                            If friendlySupplyIdeal.Value(i, j) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                tempInt -= 250
                            End If
                            If friendlySupplyIdeal.Value(i, j) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                tempInt -= 70
                            End If
                            If friendlySupplyIdeal.Value(i, j) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                tempInt -= 20
                            End If
                        Else
                            ' The encircled score is attack opportunity plus 200 per point of
                            ' own-front bottleneck. It is divided by the square root of this
                            ' regime's battle stack already on the hex.
                            tempInt = HexAttackOpportunity(i, j)
                            tempInt += FriendlyBottleneckIdealOwnFrontOnly.Value(i, j) * 200

                            If map.HexObj(GetRealX(i), j + Top).BattleStack(ai.game.Data.Turn) > 0 Then
                                tempInt /= Math.Sqrt(map.HexObj(GetRealX(i), j + Top).BattleStack(ai.game.Data.Turn))
                            End If

                            counter2 = 0

                            ' counter2 counts front units whose lowest AP covers either the attack
                            ' cost from some direction or the plain move cost. Exit For stops
                            ' after the first fitting direction, so each unit counts at most once.
                            For counter = 0 To front.units.counter
                                int1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(counter))
                                If int1 > -1 Then
                                    For counter3 = 0 To 5
                                        If ai.game.HandyFunctionsObj.GetLowestAp(int1, False) >= MoveCostAttack(counter, counter3).Value(i, j) Then
                                            counter2 += 1
                                            Exit For
                                        End If
                                        If ai.game.HandyFunctionsObj.GetLowestAp(int1, False) >= MoveCostMove(counter).Value(i, j) Then
                                            counter2 += 1
                                            Exit For
                                        End If
                                    Next counter3
                                End If
                            Next counter

                            ' The score is scaled by half the number of reaching units: 3 units
                            ' give ×1.5. If no unit can reach, the hex is excluded.
                            If counter2 > 0 Then
                                tempInt = tempInt * counter2 / 2
                            Else
                                tempInt = -9999999
                            End If
                        End If

                    Else
                        tempInt = -9999999
                    End If

                    ' A hex with a location or units, whose regime the custom rules say is not
                    ' actually at war with us, is excluded whatever it scored.
                    If (ai.map.HexObj(GetRealX(i), j + Top).Location > -1 Or ai.map.HexObj(GetRealX(i), j + Top).UnitCounter > -1) AndAlso ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.map.HexObj(GetRealX(i), j + Top).Regime, False) Then tempInt = -9999999

                    ' In threaded mode, every hex scoring above -99999 and absent from the three
                    ' pass lists under type 1 is collected. Otherwise only the single best is
                    ' kept, and it must also be absent under type 2.
                    If ThreadNumber > 0 And tempInt > -99999 Then
                        If passList.Exists(i, j, 1) = False Then
                            If tempPassList.Exists(i, j, 1) = False Then
                                If tryPassList.Exists(i, j, 1) = False Then
                                    ' The key encodes i*1000+j, the weight is the score, and
                                    ' Data1/Data2 keep the matrix coordinates for reading back
                                    ' after sorting.
                                    tempSimple.Add(i * 1000 + j, tempInt, i, j, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Else
                        If tempInt > bestScore Then
                            If passList.Exists(i, j, 1) = False Then
                                If tempPassList.Exists(i, j, 1) = False Then
                                    If tryPassList.Exists(i, j, 1) = False Then
                                        If passList.Exists(i, j, 2) = False Then
                                            If tempPassList.Exists(i, j, 2) = False Then
                                                If tryPassList.Exists(i, j, 2) = False Then
                                                    bestScore = tempInt
                                                    bestX = i
                                                    bestY = j
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next j
        Next i

        If bestX + Left = 8 And bestY + Top = 7 Then
            tempInt = tempInt
        End If

        If front.FrontID = 100 Then int1 = int1

        If bestX + Left = 25 And bestY + Top = 14 Then int1 = int1

        ' After the reverse sort, thread 1 takes the highest weight, thread 2 the next, and so on.
        ' A thread number past the end gets -9999, which the next test rejects.
        If ThreadNumber > 0 And tempSimple.Counter > -1 Then
            tempSimple.ReverseSortHighSpeed(False)
            If ThreadNumber - 1 <= tempSimple.Counter Then
                bestScore = tempSimple.Weight(ThreadNumber - 1)
                bestX = tempSimple.Data1(ThreadNumber - 1)
                bestY = tempSimple.Data2(ThreadNumber - 1)
            Else
                bestX = -1
                bestY = -1
                bestScore = -9999
            End If
        End If

        ' With no usable target, bestScore is still -999999 or -9999. The whole planning block is
        ' then skipped and an empty MoveList is returned.
        If bestScore > -9999 Then


            If 39 = bestX + Left And 17 = bestY + Top Then int1 = int1

            If bestX = 7 And bestY = 3 And front.FrontID = 1511 Then int1 = int1

            ' The Do loop ends once tryCount falls below 1. It starts at 1 and every pass
            ' decrements it; a committed attack first sets it to -1.
            tryCount = 1
            Do
                Dim tempBool As Boolean = False 'SPECIAL SIEGE SIMULATION

                ' Counts neighbours that have the same owner as the target. A target with none,
                ' inside less than the 25% enemy supply range, sets tempBool. That flag raises the
                ' readiness bar and doubles the stack limit later.
                tempInt = 0
                For counter = 1 To 6
                    helphex = ai.game.HandyFunctionsObj.HexNeighbour(bestX, bestY, 0, counter)
                    If helphex.onmap = True And helphex.x <= Width And helphex.y <= Height Then
                        If Owner.Value(bestX, bestY) = Owner.Value(helphex.x, helphex.y) Then tempInt += 1
                    End If
                Next counter
                If tempInt = 0 AndAlso ai.enemySupplyMatrix.Value(GetRealX(bestX), bestY + Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    tempBool = True
                    ' When siege simulation is on and the isolated target is a location next to
                    ' sea, every subformation of every unit there has CurrentEntrench capped at
                    ' VAR_SIEGE_SIMULATION_MAX_ENTR. This writes game data directly, not a copy.
                    If ai.VAR_SIEGE_SIMULATION = True AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).Location > -1 AndAlso ai.game.HandyFunctionsObj.IsHexNextToSea(GetRealX(bestX), bestY + Top, 0) Then
                        For counter = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).UnitCounter
                            int1 = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).UnitList(counter)
                            For counter2 = 0 To ai.game.Data.UnitObj(int1).SFCount
                                int2 = ai.game.Data.UnitObj(int1).SFList(counter2)
                                If ai.game.Data.SFObj(int2).CurrentEntrench > ai.VAR_SIEGE_SIMULATION_MAX_ENTR Then
                                    ai.game.Data.SFObj(int2).CurrentEntrench = ai.VAR_SIEGE_SIMULATION_MAX_ENTR
                                End If
                            Next counter2
                        Next counter
                    End If
                End If

                ' A target inside enemy supply (value under 999) gets +100 on bestScore, which
                ' carries into Score at the end.
                If enemySupply.Value(bestX, bestY) < 999 Then bestScore += 100
                triedX = bestX
                triedY = bestY

                If bestX = 19 - Left And bestY = 7 - Top Then bestX = bestX

                ' These are the baseline thresholds, and stance then adjusts maxAttack by
                ' AverageStrength. A defensive front at 3.0 gets 3.75 - 0.25 = 3.5.
                minAttack = 12
                maxAttack = 2.75
                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                    maxAttack = 3.75

                    If front.AverageStrength > 4 Then
                        maxAttack -= 1
                    ElseIf front.AverageStrength > 3.2 Then
                        maxAttack -= 0.5
                    ElseIf front.AverageStrength > 2.7 Then
                        maxAttack -= 0.25
                    ElseIf front.AverageStrength > 2.3 Then
                        maxAttack += 0.25
                    ElseIf front.AverageStrength > 2.1 Then
                        maxAttack += 0.5
                    ElseIf front.AverageStrength > 1.9 Then
                        maxAttack += 0.75
                    ElseIf front.AverageStrength > 1.75 Then
                        maxAttack += 1
                    Else
                        maxAttack += 1.25
                    End If

                End If
                ' An offensive front at 2.5 falls in the last band: 3.25 + 0.6 = 3.85.
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    maxAttack = 3.25
                    If front.AverageStrength > 4.6 Then
                        maxAttack -= 0.8
                    ElseIf front.AverageStrength > 4.2 Then
                        maxAttack -= 0.6
                    ElseIf front.AverageStrength > 3.8 Then
                        maxAttack -= 0.4
                    ElseIf front.AverageStrength > 3.4 Then
                        maxAttack -= 0.2
                    ElseIf front.AverageStrength > 3 Then
                        maxAttack += 0
                    ElseIf front.AverageStrength > 2.8 Then
                        maxAttack += 0.15
                    ElseIf front.AverageStrength > 2.6 Then
                        maxAttack += 0.3
                    ElseIf front.AverageStrength > 2.4 Then
                        maxAttack += 0.45
                    Else
                        maxAttack += 0.6
                    End If
                End If

                ' The second and third tries raise both thresholds: ×2 / ×1.66 on the second, ×3 /
                ' ×2 on the third.
                If tryCount = 3 Then
                    minAttack *= 3
                    maxAttack *= 2
                ElseIf tryCount = 2 Then
                    minAttack *= 2
                    maxAttack *= 1.66
                End If

                'by unit count vs enemy units in front area
                Select Case front.UnitCountRatio
                    ' Ratios below 1.33 change nothing, and the branches that do change something
                    ' require an offensive stance. A ratio of 2.0 gives minAttack ×1.3 and
                    ' maxAttack ×0.9.
                    Case Is < 0.33
                    Case Is < 0.66
                    Case Is < 1.33
                    Case Else
                        If front.UnitCountRatio < 1.6 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            minAttack *= 1.2
                            maxAttack *= 0.95
                        ElseIf front.UnitCountRatio < 2.1 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            minAttack *= 1.3
                            maxAttack *= 0.9
                        ElseIf front.UnitCountRatio < 3.2 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            minAttack *= 1.4
                            maxAttack *= 0.85
                        ElseIf front.UnitCountRatio < 5 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            minAttack *= 1.5
                            maxAttack *= 0.8
                        ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            minAttack *= 1.75
                            maxAttack *= 0.7
                        End If
                End Select

                If front.Stance = DC2Enumerations.FrontStance.Offensive And ai.VAR_ZONES_TYPE = 1 Then

                    If front.AverageStrength >= 4.66 Then
                        maxAttack *= 0.66
                    ElseIf front.AverageStrength >= 4.3 Then
                        maxAttack *= 0.75
                    ElseIf front.AverageStrength >= 4.1 Then
                        maxAttack *= 0.85
                    End If

                End If

                ' On a non-offensive front, a terrain bonus above 50 raises maxAttack by (bonus -
                ' 50) / 200. A bonus of 150 adds 50%.
                If front.Stance <> DC2Enumerations.FrontStance.Offensive Then
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus > 0 Then
                        maxAttack += maxAttack * (Math.Max(ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus - 50, 0) / 200)
                    End If
                End If

                ' Bottleneck values raise minAttack and lower maxAttack. For an offensive front
                ' outside zone type 1, an own-front bottleneck of 100 adds 0.05 * 100/30, about
                ' 16.7%, to minAttack and takes 20% from maxAttack.
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If ai.VAR_ZONES_TYPE = 1 And front.AverageStrength >= 4.2 Then
                        minAttack += (minAttack * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                        maxAttack -= (maxAttack * 0.4 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                        minAttack += (minAttack * 0.05 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                        maxAttack -= (maxAttack * 0.3 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))

                    Else
                        minAttack += (minAttack * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                        maxAttack -= (maxAttack * 0.2 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                        minAttack += (minAttack * 0.05 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                        maxAttack -= (maxAttack * 0.15 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))
                    End If

                Else
                    minAttack += (minAttack * 0.025 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                    maxAttack -= (maxAttack * 0.1 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                    minAttack += (minAttack * 0.025 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                    maxAttack -= (maxAttack * 0.075 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))
                End If

                If ai.VAR_ZONES_TYPE = 1 Then
                    If enemySupply.Value(bestX, bestY) >= 999 Then maxAttack *= 0.8
                Else
                    If enemySupply.Value(bestX, bestY) >= 999 Then maxAttack *= 0.9

                End If

                If forEncircled = True Then
                    maxAttack *= 0.75
                End If

                ' This floor applies before the siege override, so a siege target always restarts
                ' from 1.5 / 16 before the later modifiers.
                If maxAttack < 0.5 Then maxAttack = 0.5

                If tempBool = True Then
                    maxAttack = 1.5
                    minAttack = 16
                End If

                If ai.VAR_MODIFY_MINIMUM_ATTACK > 0 Then maxAttack *= ai.VAR_MODIFY_MINIMUM_ATTACK

                If ai.CustomCalls.HasCustumCalls() = True Then maxAttack *= ai.CustomCalls.CustomRuleTheater_MinimalAttackModifier(GetRealX(bestX), bestY + Top, maxAttack)

                ' A strength-matrix value other than 100 scales maxAttack as a percent: 80 gives
                ' ×0.8.
                If ai.VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD AndAlso ai.VAR_MATRIX_STRENGTH.Value(GetRealX(bestX), bestY + Top) <> 100 Then
                    maxAttack = maxAttack * ai.VAR_MATRIX_STRENGTH.Value(GetRealX(bestX), bestY + Top) / 100
                End If

                If front.OffensiveZone > 0 Then
                    If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
                        maxAttack *= 0.85
                        minAttack *= 0.7
                    ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
                        maxAttack *= 0.6
                        minAttack *= 0.5
                    End If
                End If

                ' minAttack is kept at least 2 above maxAttack: maxAttack 3 with minAttack 4 gives
                ' minAttack 5. maxAttack is then floored at 1.
                If minAttack <= maxAttack + 2 Then minAttack = maxAttack + 2
                If maxAttack < 1 Then maxAttack = 1

                If ai.game.Data.RuleVar(470) > 0 Then 'dc5
                    maxAttack += 0.5
                    If ai.VAR_DC5_ALGO_ALLOWED = 1 Then maxAttack += 0.5
                    maxAttack *= 1.25
                    minAttack *= 1.25
                End If

                ' minAttack becomes its square root, and maxAttack above 1.1 is compressed: 3
                ' becomes 1.1 + 2 * 0.5 = 2.1. Each matching objective with data1 under 1 further
                ' lowers maxAttack and raises minAttack.
                If DrawMod.TGame.Data.Product = 6 Then
                    minAttack = Math.Sqrt(minAttack)
                    If maxAttack > 1.1 Then
                        maxAttack = 1.1 + ((maxAttack - 1) * 0.5)
                    End If
                    If front.objectiveCounter > -1 Then
                        For counter = 0 To front.objectiveCounter
                            If front.objective(counter).x = bestX + Left And front.objective(counter).y = bestY + Top And front.objective(counter).data1 < 1 Then
                                maxAttack *= 0.75
                                minAttack *= 1.5
                            End If
                        Next
                    End If
                End If

                If bestX + Left = 50 And bestY + Top = 1 Then bestX = bestX
                If bestX + Left = 57 And bestY + Top = 5 Then bestX = bestX

                'calculates who needs to move back to attack
                Dim attackerList As New UnitList
                Dim tempArraySimple As New SimpleList
                Dim chokeList As New SimpleList
                Dim tempArraySimple2 As New SimpleList
                Dim maxStrength As Integer = troopsstrength.Value(bestX, bestY)
                ' tempTable holds power already planned to leave each hex and is passed to
                ' HexDefendedScore. stackTempTable holds stack points already planned to arrive at
                ' each attack-from hex.
                Dim tempTable(Width, Height) As Integer
                Dim stackTempTable(Width, Height) As Integer
                Dim movementTargetStrength As Integer = 0
                tempSingle2 = 0
                Dim tempSingleMoving As Integer = 0
                Dim movementMaximumStrength As Integer = 0
                Dim movementStrength2 As Integer = 0
                Dim movementStrength As Integer = 0
                Dim movementMovingSpeed As Integer = 0
                Dim movementTLosArtCount As Integer = 0
                Dim movementMovingCount As Integer = 0
                Dim movementTargetSpeed As Integer = 0
                Dim movementArtCount As Integer = 0
                Dim movementTargetArtCount As Integer = 0
                Dim movementTargetStrength3 As Integer = 0
                Dim movementTargetStrength2 As Integer = 0
                tempsingle = 0
                Dim movementTargetRawStrength As Integer = 0

                If bestX + Left = 26 And bestY + Top = 14 Then bestX = bestX

                ' tempRecon is 100 minus the effective recon, clamped to 0..100. A less-scouted
                ' target therefore has its defender strength weighted up, from ×0.66 at 0 to ×1.32
                ' at 100.
                Dim tempRecon As Integer = ai.game.HandyFunctionsObj.GetEffectiveRecon(ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).MaxRecon)
                tempRecon = 100 - tempRecon
                tempRecon = Math.Min(100, Math.Max(0, tempRecon))

                ' For each defending unit, raw power goes into movementStrength. The adjusted
                ' value passes through supply, experience, morale, entrenchment, recon, readiness,
                ' defensive modifier and HQ steps, and ends in movementMaximumStrength, the
                ' divisor of the attack ratio.
                For counter4 = 0 To ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter
                    int1 = ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitList(counter4)
                    tempInt = ai.game.Data.UnitObj(int1).TempUnitPowerWithoutMatrixAbs
                    movementStrength += tempInt

                    ' 10% of the power stays and 90% scales with SupplyConsume. Power 100 with
                    ' SupplyConsume 50 gives 10 + 45 = 55.
                    tempInt = (tempInt * 0.1) + (tempInt * 0.9 * ai.game.Data.UnitObj(int1).SupplyConsume / 100)

                    tempvar2 = ai.game.HandyFunctionsObj.GetAverageXp(int1)

                    ' Average experience 30 doubles the value; experience 15 gives ×1.5.
                    tempInt = (tempInt * 1) + (tempInt * 1 * tempvar2 / 30)
                    If ai.game.Data.RuleVar(470) > 0 Then 'dc5
                        If tempvar2 < 60 Then
                            tempInt = (tempInt * 0.33) + (tempInt * 0.66 * tempvar2 / 60)
                        End If
                    End If

                    tempvar3 = ai.game.HandyFunctionsObj.GetAverageMor(int1)
                    ' Morale up to 10 keeps 20%, under 20 keeps 40%, under 30 keeps 60%, under 40
                    ' keeps 80%, and 40 or more leaves it unchanged.
                    If tempvar3 <= 10 Then
                        tempInt *= 0.2
                    ElseIf tempvar3 < 20 Then
                        tempInt *= 0.4
                    ElseIf tempvar3 < 30 Then
                        tempInt *= 0.6
                    ElseIf tempvar3 < 40 Then
                        tempInt *= 0.8
                    End If

                    ' Front type 12 ignores entrenchment. Otherwise entrenchment 40 adds 40% on an
                    ' offensive front and 50% on others, because the divisor is 80.
                    If front.FrontType = 12 Then
                        tempInt = tempInt
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        tempInt = tempInt + (tempInt * ai.game.HandyFunctionsObj.GetAverageEntrench(int1) / 100)
                    Else
                        tempInt = tempInt + (tempInt * ai.game.HandyFunctionsObj.GetAverageEntrench(int1) / 80)
                    End If

                    tempInt = (tempInt * 0.66) + (tempInt * 0.33 * tempRecon / 50)

                    tempVar = ai.game.HandyFunctionsObj.GetAverageRdn(int1)
                    tempInt = ((tempInt * 0.5) + (tempInt * 0.5 * tempVar / 100))
                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        ' On an offensive front, tempVar mixes readiness with half the defensive
                        ' modifier, floored at a quarter of readiness. It weights the readiness
                        ' average below, not the strength.
                        tempVar = Math.Max(tempVar / 4, tempVar + (GetAverageDefensiveMod2(int1) / 2))
                    End If
                    tempInt = ((tempInt * 0.1) + (tempInt * 0.9 * (GetAverageDefensiveMod2(int1) + 100) / 100))

                    If front.Stance = DC2Enumerations.FrontStance.Offensive And ai.VAR_ZONES_TYPE = 1 Then
                        tempInt = ((tempInt * 0.22) + (tempInt * 0.75 * (GetAverageDefensiveMod2(int1) + 100) / 100))
                        tempInt = ((tempInt * 0.33) + (tempInt * 0.66 * ai.game.HandyFunctionsObj.GetAverageRdn(int1) / 100))
                        tempvar3 = ai.game.HandyFunctionsObj.GetAverageMor(int1)
                        If tempvar3 < 40 Then
                            tempInt = (tempInt * 0.33) + (tempvar3 * tempInt * 0.66 / 40)
                        End If
                    End If

                    If ai.game.Data.UnitObj(int1).IsHQ = False And ai.game.Data.UnitObj(int1).HQ > -1 Then
                        If ai.game.Data.UnitObj(int1).IsHQ = False And ai.game.Data.UnitObj(int1).HQ > -1 Then
                            tempInt += tempInt * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(int1).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(int1, False) / 100)
                        End If
                    End If

                    ' A unit without land subformations contributes zero defending strength, but
                    ' its stack points and subformation counts are still added.
                    If ai.game.HandyFunctionsObj.HasUnitlandSF(int1) = False Then tempInt = 0
                    movementMaximumStrength += tempInt

                    movementStrength2 += GetUnitDirectRangeModifier(int1, 1) * tempInt
                    movementMovingSpeed += ai.game.HandyFunctionsObj.GetUnitStackPts(int1)
                    tempSingleMoving += tempInt * tempVar

                    For counter = 0 To ai.game.Data.UnitObj(int1).SFCount
                        tempVar = ai.game.Data.UnitObj(int1).SFList(counter)
                        movementMovingCount += ai.game.Data.SFObj(tempVar).Qty
                        movementArtCount += ai.game.Data.SFObj(tempVar).Qty
                        movementTLosArtCount += ai.game.Data.SFObj(tempVar).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(tempVar).Type).Attacks
                    Next counter
                Next counter4

                ' tempSingleMoving becomes the strength-weighted average of tempVar, then a
                ' penalty: under 30 gives -20, under 40 gives -14, under 60 gives -7. These
                ' penalties lower the readiness bars attackers must meet.
                If tempSingleMoving > 0 Then tempSingleMoving /= movementMaximumStrength
                If tempSingleMoving < 30 Then
                    tempSingleMoving = -20
                ElseIf tempSingleMoving < 40 Then
                    tempSingleMoving = -14
                ElseIf tempSingleMoving < 60 Then
                    tempSingleMoving = -7
                Else
                    tempSingleMoving = 0
                End If

                ' A defender stack over the regular limit is scaled down proportionally. A stack
                ' of 150 against a limit of 100 keeps two thirds of the strength, and maxAttack is
                ' blended toward the same factor.
                If movementMovingSpeed > ai.VAR_HEX_STACK_REGULAR Then
                    movementMaximumStrength = (movementMaximumStrength * ai.VAR_HEX_STACK_REGULAR) / movementMovingSpeed
                    maxAttack = (maxAttack * 0.5) + (maxAttack * 0.5 * ai.VAR_HEX_STACK_REGULAR / movementMovingSpeed)
                End If

                'for river mod
                Dim tempSingleRiverPresent As Single = 1
                ' For each hexside of the target with a river that faces a side-1 hex, the lowest
                ' factor is kept. A bridge with a road gives 0.33 and tempBoolRiver; a road
                ' without a bridge gives 0.5 and tempBoolRiver2; no road gives 0.66 and
                ' tempBoolRiver3. This runs only when checkPerc >= 0 and the DC5 algorithm is
                ' allowed.
                For counter = 1 To 6
                    int2 = counter
                    If int2 > 0 Then
                        tempInt = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RiverType(int2 - 1)
                        If tempInt > -1 And checkPerc >= 0 And ai.VAR_DC5_ALGO_ALLOWED = 1 Then
                            helphex = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(bestX), bestY + Top, 0, int2)
                            If helphex.onmap = True AndAlso GetMatrixX(helphex.x) >= 0 AndAlso helphex.y - Top >= 0 AndAlso GetMatrixX(helphex.x) <= Owner.Width AndAlso helphex.y - Top <= Owner.Height Then
                                If Owner.Value(GetMatrixX(helphex.x), helphex.y - Top) = 1 Then

                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RoadType(int2 - 1) > -1 Then
                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).Bridge(int2 - 1) = True Then
                                            tempSingleRiverPresent = Math.Min(tempSingleRiverPresent, 0.33)
                                            tempBoolRiver = True
                                        Else
                                            If ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RoadType(int2 - 1) > -1 Then
                                                tempSingleRiverPresent = Math.Min(tempSingleRiverPresent, 0.5)
                                                tempBoolRiver2 = True
                                            End If
                                        End If
                                    Else
                                        tempSingleRiverPresent = Math.Min(tempSingleRiverPresent, 0.66)
                                        tempBoolRiver3 = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Non-offensive fronts feel half the river effect: 0.5 becomes 0.75.
                If front.Stance <> DC2Enumerations.FrontStance.Offensive And tempSingleRiverPresent <> 1 Then
                    tempSingleRiverPresent = (tempSingleRiverPresent + 1) / 2
                End If

                ' maxAttack is blended halfway toward the river factor: 0.5 gives ×0.75.
                If tempSingleRiverPresent <> 1 Then
                    maxAttack = (maxAttack * tempSingleRiverPresent * 0.5) + (maxAttack * 0.5)
                End If

                If enemySupply.Value(bestX, bestY) >= 999 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If front.AverageStrength >= 4.7 Then
                        maxAttack *= 0.38
                    ElseIf front.AverageStrength >= 4.5 Then
                        maxAttack *= 0.5
                    ElseIf front.AverageStrength >= 4.2 Then
                        maxAttack *= 0.63
                    Else
                        maxAttack *= 0.78
                    End If

                End If

                ' A strengthModifier of 1..99 scales maxAttack and sets minAttack to max(min/2,
                ' min*(mod+100)/200). With modifier 60 and minAttack 10, minAttack becomes 8.
                If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                    maxAttack *= front.strengthModifier / 100
                    minAttack = Math.Max(minAttack / 2, minAttack * ((front.strengthModifier + 100) / 2 / 100))
                End If

                minAttack += 2.5

                ' stackTempSingle starts with this regime's battle stack already on the target.
                ' Each chosen attacker then adds to it, and the total is compared with the stack
                ' prognosis to end gathering.
                Dim stackTempSingle As Integer = ai.map.HexObj(GetRealX(bestX), bestY + Top).BattleStack(ai.game.Data.Turn)

                Dim cTemp As Boolean = False
                Dim bTemp As Integer
                Dim bTemp2 As Integer
                Dim tempMove As AIMove
                Dim scratchValue As Integer
                Dim scratchValue2 As Integer
                Dim tempBoolUnit As Boolean
                Dim bool01 As Boolean
                Dim bool03 As Boolean
                Dim bool04 As Boolean
                Dim hexStack As Integer
                Dim defendImp As Integer
                Dim tempSingleMod As Single
                Dim powerSum As Integer
                Dim entrenchSingle As Single
                ' Each pass scans every front unit and every attack direction and keeps the single
                ' lowest cost in bTemp. That unit is added, with its strength folded into the
                ' ratio. The loop ends when no candidate costs under 9999, when the ratio reaches
                ' minAttack, or when the stack limit is passed.
                Do
                    cTemp = False

                    bTemp = 99999
                    For counter = 0 To front.units.counter
                        int1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(counter))
                        ' Units listed in errList are treated as missing in every phase of this
                        ' function.
                        If int1 > -1 AndAlso Not IsNothing(errList) AndAlso errList.FindNr(ai.game.Data.UnitObj(int1).AIid, -1, -1, -1, -1, -1) > -1 Then int1 = -1
                        If int1 > -1 Then

                            int2 = GetMatrixX(ai.game.Data.UnitObj(int1).X)
                            target = ai.game.Data.UnitObj(int1).Y - Top

                            ' A unit already chosen, or standing outside the theater matrix, is
                            ' not considered again.
                            If attackerList.CheckIfPresent(int1) = False And int2 >= 0 And target >= 0 And int2 <= Width And target <= Height Then
                                For counter3 = 0 To 5

                                    ' Units with TempCategory 5 or 2 are excluded, as are units
                                    ' lacking AP for this direction's attack cost. A protector is
                                    ' also excluded when the defender strength is at most 1 and
                                    ' retreatBackup is not 25.
                                    If (ai.game.Data.UnitObj(int1).TempCategory <> 5 And ai.game.Data.UnitObj(int1).TempCategory <> 2) AndAlso ai.game.HandyFunctionsObj.GetLowestAp(int1, False) >= MoveCostAttack(counter, counter3).Value(bestX, bestY) AndAlso Not (ai.game.Data.UnitObj(int1).TempProtector = True And movementMaximumStrength <= 1 And retreatBackup.Value(bestX, bestY) <> 25) Then
                                        ' The cost starts at 20 plus the attack cost, and lower is
                                        ' better. Each already-chosen unit with the same
                                        ' Historical value subtracts 16, which favours attackers
                                        ' from one formation.
                                        tempInt = 20 + MoveCostAttack(counter, counter3).Value(bestX, bestY)

                                        tempInt -= 16 * CountUnitsWithSameHistoricalPresent(ai.game.Data.UnitObj(int1).Historical, attackerList)

                                        ' A unit farther from enemy units costs less: at distance
                                        ' 3 the cost is multiplied by 0.5 + 0.5/3, about 0.67.
                                        If enemyUnitDistance.Value(int2, target) > 1 Then
                                            tempInt = (tempInt * 0.5) + (tempInt * 0.5 / enemyUnitDistance.Value(int2, target))
                                        End If

                                        ' Dividing twice by readiness/100 and once by
                                        ' SupplyConsume/100 makes worn units far costlier.
                                        ' Readiness 50 alone multiplies the cost by 4.
                                        tempInt /= (Math.Max(1, ai.game.HandyFunctionsObj.GetAverageRdn(int1)) / 100)
                                        tempInt /= (Math.Max(1, ai.game.HandyFunctionsObj.GetAverageRdn(int1)) / 100)
                                        tempInt /= (Math.Max(1, ai.game.Data.UnitObj(int1).SupplyConsume) / 100)
                                        ' A positive offensive modifier lowers the cost: +50 gives
                                        ' 0.1 + 0.9/1.5 = 0.7.
                                        tempInt = (tempInt * 0.1) + (tempInt * 0.9 / ((100 + GetAverageOffensiveMod2(int1)) / 100))

                                        helphex = ai.game.HandyFunctionsObj.HexNeighbour(bestX, bestY, 0, counter3 + 1)
                                        If helphex.onmap = True And helphex.x <= Width And helphex.y <= Height Then
                                            ' AP left after reaching the attack-from hex divides
                                            ' the cost by max(20, left) / 50, so 100 AP left
                                            ' halves it. With 25 or less left the unit is ruled
                                            ' out by a huge cost.
                                            tempInt /= Math.Max(20, ai.game.HandyFunctionsObj.GetLowestAp(int1, False) - MoveCostMove(counter).Value(helphex.x, helphex.y)) / 50
                                        End If
                                        If ai.game.HandyFunctionsObj.GetLowestAp(int1, False) - MoveCostMove(counter).Value(helphex.x, helphex.y) <= 25 Then tempInt = 99999999

                                        ' Protectors cost 20 times more, and are ruled out
                                        ' entirely unless they already stand next to the target.
                                        If ai.game.Data.UnitObj(int1).TempProtector = True Then
                                            tempInt *= 20
                                            If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, int2, target, 0, 9999) > 1 Then tempInt = 99999999

                                        End If

                                        'MODIFIER
                                        tempSingleMod = 0
                                        powerSum = 0
                                        ' The landscape attack modifiers of the unit's
                                        ' subformations are averaged, weighted by PowerPts × Qty,
                                        ' then inverted and squared. An average of 0.8 multiplies
                                        ' the cost by 1.5625. At an average of 1 or more, 100 ×
                                        ' the unit's offensive modifier is also subtracted.
                                        For counter5 = 0 To ai.game.Data.UnitObj(int1).SFCount
                                            tempSingleMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(int1).SFList(counter5)).Type).CombatModAtt(ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType) * ai.game.Data.SFObj(ai.game.Data.UnitObj(int1).SFList(counter5)).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(int1).SFList(counter5)).Type).PowerPts
                                            powerSum += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(int1).SFList(counter5)).Type).PowerPts * ai.game.Data.SFObj(ai.game.Data.UnitObj(int1).SFList(counter5)).Qty
                                        Next counter5
                                        tempSingleMod /= powerSum 'average
                                        tempSingleMod = 1 / tempSingleMod
                                        tempSingleMod = tempSingleMod ^ 2
                                        tempInt *= tempSingleMod
                                        If tempSingleMod <= 1 Then tempInt -= 100 * UnitOffensiveModifier(int1)

                                        'got the power modifier
                                        ai.game.EditObj.TempUnitList = New UnitList
                                        ' The prognosis reads ai.game.EditObj.TempUnitList and the
                                        ' target and order coordinates, so these must be set
                                        ' before each call. Comparing the bonus without and with
                                        ' this unit is what lets a wider encirclement cut the
                                        ' cost: a gain of 0.5 or more divides it by 16. The list
                                        ' is reset afterwards.
                                        For counter5 = 0 To attackerList.counter
                                            ai.game.EditObj.TempUnitList.add(attackerList.unr(counter5), -1, attackerList.data2(counter5), -1)
                                        Next counter5
                                        ai.game.EditObj.TargetX = GetRealX(bestX)
                                        ai.game.EditObj.TargetY = bestY + Top
                                        ai.game.EditObj.OrderX = GetRealX(bestX)
                                        ai.game.EditObj.OrderY = bestY + Top
                                        tempsingle3 = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)

                                        'if the ideal score is higher than the previously achieved maximum score, set the ideal score as new threshold.
                                        ai.game.EditObj.TempUnitList.add(int1, -1, counter3, -1)
                                        concentricWith = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)
                                        If concentricWith > maxConcentric Then maxConcentric = concentricWith

                                        ai.game.EditObj.TempUnitList = New UnitList

                                        If concentricWith > tempsingle3 Then
                                            If concentricWith - tempsingle3 >= 0.75 Then
                                                tempInt /= 25
                                            ElseIf concentricWith - tempsingle3 >= 0.5 Then
                                                tempInt /= 16
                                            ElseIf concentricWith - tempsingle3 >= 0.25 Then
                                                tempInt /= 10
                                            ElseIf concentricWith - tempsingle3 >= 0.1 Then
                                                tempInt /= 6
                                            End If

                                        End If


                                        'TOP UNIT MOVEMENT MODIFIER!
                                        If ai.VAR_TOPUNIT_STIMULUS > 0 Then
                                            scratchValue = ai.game.Data.UnitObj(int1).TempType
                                            ' A top unit whose move type costs at most 33 on the
                                            ' target landscape gets its cost halved, then divided
                                            ' again by a stimulus tier. At stimulus 200 the total
                                            ' is /6.
                                            If scratchValue > -1 And ai.game.Data.UnitObj(int1).TempTopUnit = True Then
                                                scratchValue = ai.game.Data.SFTypeObj(scratchValue).MoveType
                                                scratchValue2 = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType
                                                If ai.game.Data.LandscapeTypeObj(scratchValue2).MoveCost(scratchValue) <= 33 Then
                                                    tempInt /= 2
                                                    If ai.VAR_TOPUNIT_STIMULUS >= 200 Then tempInt /= 3 Else If ai.VAR_TOPUNIT_STIMULUS >= 150 Then tempInt /= 2.5 Else If ai.VAR_TOPUNIT_STIMULUS >= 100 Then tempInt /= 2 Else If ai.VAR_TOPUNIT_STIMULUS >= 50 Then tempInt /= 1.5
                                                End If
                                            End If
                                        End If

                                        'preparing middle part for killscore
                                        If forEncircled = False And front.FrontType <> 12 Then
                                            ' scratchValue lowers the readiness bars as more
                                            ' attackers join and as the concentric bonus rises.
                                            ' With 2 attackers already chosen and a concentric
                                            ' gain over 0.4 it is -30, so with tempSingleMoving -7
                                            ' the 60 bar becomes 23.
                                            scratchValue = 0
                                            If attackerList.counter = 0 Then scratchValue = -6
                                            If attackerList.counter = 1 Then scratchValue = -10
                                            If attackerList.counter = 2 Then scratchValue = -15
                                            If attackerList.counter >= 3 Then scratchValue = -20
                                            If concentricWith > tempsingle3 Then scratchValue -= 10
                                            If concentricWith > tempsingle3 + 0.4 Then scratchValue -= 10

                                            ' The strict readiness bars apply when the defender is
                                            ' stronger than a third of this unit's power. Below
                                            ' that, only readiness under 45 plus the adjustments
                                            ' rules a unit out, and only when the defender exceeds
                                            ' a fifteenth of its power.
                                            If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 3 Then
                                                ' The seed depends only on the game, the front and
                                                ' the round. Every Random built here in one call
                                                ' therefore draws the same first value, and all
                                                ' candidates face the same 60-or-75 bar.
                                                randomSeed = ai.game.Data.GameID + front.FrontID + ai.game.Data.Round
                                                seededRandom = New Random(randomSeed)
                                                If seededRandom.Next(0, 100) < 50 Then
                                                    If ai.game.HandyFunctionsObj.GetAverageRdn(int1) < 60 + tempSingleMoving + scratchValue And front.Stance = DC2Enumerations.FrontStance.Offensive Then tempInt = 99999999
                                                Else
                                                    If ai.game.HandyFunctionsObj.GetAverageRdn(int1) < 75 + tempSingleMoving + scratchValue And front.Stance = DC2Enumerations.FrontStance.Offensive Then tempInt = 99999999
                                                End If
                                            ElseIf ai.game.HandyFunctionsObj.GetAverageRdn(int1) < 45 + tempSingleMoving + scratchValue And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                                If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 15 Then tempInt = 99999999
                                            End If

                                            ' When this rule variable is set, a poor offensive
                                            ' modifier rules the unit out. Below -50 it always
                                            ' does; between -50 and -5 it does only when the
                                            ' defender exceeds a twelfth or a sixth of the unit's
                                            ' power.
                                            If ai.game.Data.RuleVar(434) > 0 Then
                                                If GetAverageOffensiveMod2(int1) < -50 Then
                                                    tempInt = 99999999
                                                ElseIf GetAverageOffensiveMod2(int1) < -25 Then
                                                    If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 12 Then tempInt = 99999999
                                                ElseIf GetAverageOffensiveMod2(int1) < -5 Then
                                                    If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 6 Then tempInt = 99999999
                                                End If
                                            End If


                                            ' Defensive fronts use a readiness bar of 75 and siege
                                            ' targets a bar of 80, each plus the same adjustments
                                            ' and applied when the defender exceeds a sixth of the
                                            ' unit's power.
                                            If ai.game.HandyFunctionsObj.GetAverageRdn(int1) < 75 + tempSingleMoving + scratchValue And front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                                If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 6 Then tempInt = 99999999
                                            End If
                                            If ai.game.HandyFunctionsObj.GetAverageRdn(int1) < 80 + tempSingleMoving + scratchValue And tempBool = True Then
                                                If movementMaximumStrength > ai.game.Data.UnitObj(int1).TempUnitPower / 6 Then tempInt = 99999999
                                            End If
                                        End If

                                        int2 = GetMatrixX(ai.game.Data.UnitObj(int1).X)
                                        target = ai.game.Data.UnitObj(int1).Y - Top
                                        tempInt3 = int1
                                        ' An attack-from hex found in any pass list under type 1
                                        ' or 2 sets the cost to 9999999. That can never beat
                                        ' bTemp's start of 99999, so the hex is blocked.
                                        helphex = MoveFromAttack(counter, counter3).Value(bestX, bestY)
                                        If IsNothing(helphex) = False Then
                                            If helphex.onmap = True Then
                                                If passList.Exists(helphex.x, helphex.y, 1) = True Then tempInt = 9999999
                                                If tempPassList.Exists(helphex.x, helphex.y, 1) = True Then tempInt = 9999999
                                                If tryPassList.Exists(helphex.x, helphex.y, 1) = True Then tempInt = 9999999
                                                If passList.Exists(helphex.x, helphex.y, 2) = True Then tempInt = 9999999
                                                If tempPassList.Exists(helphex.x, helphex.y, 2) = True Then tempInt = 9999999
                                                If tryPassList.Exists(helphex.x, helphex.y, 2) = True Then tempInt = 9999999
                                            End If
                                        End If
                                        If tempInt < bTemp Then

                                            tempBoolUnit = False
                                            int2 = GetMatrixX(ai.game.Data.UnitObj(int1).X)
                                            target = ai.game.Data.UnitObj(int1).Y - Top
                                            tempInt3 = int1
                                            helphex = MoveFromAttack(counter, counter3).Value(bestX, bestY)

                                            bool03 = True
                                            If helphex.y + Top <= ai.game.Data.MapObj(0).MapHeight And helphex.x <= Width Then 'still on map
                                                ' When the unit is not adjacent, or the target is
                                                ' empty, leaving its hex is judged.
                                                ' HexDefendedScore, less defend importance, plus
                                                ' stimulateAttack is compressed above 300: 400
                                                ' becomes 300 + 10×3 = 330.
                                                If ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, int2, target, 0) = -1 Or map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                                                    If bestX = 13 And bestY = 19 Then bestX = bestX
                                                    bTemp2 = HexDefendedScore(int2, target, -1, int1, tempTable(int2, target), 0, True)
                                                    bTemp2 -= HexDefendImportance(int2, target)
                                                    bTemp2 += stimulateAttack
                                                    If bTemp2 > 300 Then bTemp2 = 300 + Math.Sqrt(bTemp2 - 300) * 3

                                                    ' On a defensive front of a regime with ProdBonus of
                                                    ' at least 100, the larger of the target's attack
                                                    ' and defend importance is used as the bar relief.
                                                    scratchValue = HexAttackImportance(bestX, bestY, 0)
                                                    If front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                                        defendImp = HexDefendImportance(bestX, bestY)
                                                        If defendImp > scratchValue Then scratchValue = defendImp
                                                    End If

                                                    ' The stack counted at the attack-from hex includes
                                                    ' units already there, units already planned to go
                                                    ' there, and this unit.
                                                    hexStack = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(helphex.x), helphex.y + Top, 0) + stackTempTable(helphex.x, helphex.y)
                                                    hexStack += ai.game.HandyFunctionsObj.GetUnitStackPts(tempInt3)


                                                    ' Moving away the last unit of a front-area hex with
                                                    ' ForceRatio 1..599 costs a third (offensive) or
                                                    ' half (otherwise) of the target importance.
                                                    If IsLastUnit(int1, front) = True And ForceRatio.Value(int2, target) > 0 And ForceRatio.Value(int2, target) < 600 Then
                                                        If FrontArea.Value(int2, target) = front.FrontID Then
                                                            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                                                bTemp2 -= Math.Abs(scratchValue / 3)
                                                            Else
                                                                bTemp2 -= Math.Abs(scratchValue / 2)
                                                            End If
                                                        End If
                                                    End If

                                                    If tempTable(int2, target) > 0 Then
                                                        int2 = int2
                                                    End If
                                                    If scratchValue > 200 Then
                                                        int2 = int2
                                                    End If

                                                    ' When the stack at the attack-from hex exceeds 66%
                                                    ' of the regular limit, the leave score shrinks in
                                                    ' proportion.
                                                    If hexStack > ai.VAR_HEX_STACK_REGULAR * 0.66 Then bTemp2 *= (ai.VAR_HEX_STACK_REGULAR * 0.66 / hexStack)

                                                    ' A unit next to enemies may leave if its score
                                                    ' reaches 150 minus the importance; otherwise the
                                                    ' bar is 100 minus the importance. retreatBackup 25
                                                    ' or checkPerc of at least 1 allows it anyway, and
                                                    ' the default checkPerc of 50 always does.
                                                    If enemyUnitDistance.Value(int2, target) = 1 Then
                                                        If bTemp2 >= 150 - scratchValue Then tempBoolUnit = True
                                                    Else
                                                        If bTemp2 >= 100 - scratchValue Then tempBoolUnit = True
                                                    End If

                                                    If tempBoolUnit = False Then If retreatBackup.Value(bestX, bestY) = 25 Then tempBoolUnit = True
                                                    If checkPerc >= 1 And tempBoolUnit = False Then tempBoolUnit = True


                                                Else
                                                    ' An adjacent unit attacking an occupied target
                                                    ' stays put, so it is allowed, and bool03 False
                                                    ' skips the supply check below.
                                                    tempBoolUnit = True
                                                    bool03 = False
                                                End If

                                                If forEncircled = True Then
                                                    tempBoolUnit = True
                                                End If


                                                ' A unit under 60% of its supply need is refused
                                                ' when it would move from a supplied target toward a
                                                ' hex beyond the 75% supply range.
                                                If forEncircled = False And bool03 = True AndAlso friendlySupplyIdeal.Value(bestX, bestY) < 999 AndAlso friendlySupplyIdeal.Value(helphex.x, helphex.y) > ai.VAR_SUPPLY_75PERCENT_RANGE AndAlso ai.game.Data.UnitObj(int1).SupplyIn < ai.game.Data.UnitObj(int1).SupplyInReq * 0.6 Then tempBoolUnit = False

                                                ' An attack-from hex listed in the unit's tempCoords
                                                ' is refused unless it is the unit's own hex.
                                                If int1 > -1 AndAlso Not IsNothing(ai.game.Data.UnitObj(int1).tempCoords) AndAlso ai.game.Data.UnitObj(int1).tempCoords.FindSlot(helphex.x + Left, helphex.y + Top, 0) > -1 AndAlso Not (helphex.x + Left = ai.game.Data.UnitObj(int1).X And helphex.y + Top = ai.game.Data.UnitObj(int1).Y) Then tempBoolUnit = False

                                                If tempBoolUnit = True Then
                                                    ' Top units pay more against defensive terrain and
                                                    ' against a river on the side they attack from.
                                                    ' Other units pay this only in proportion to a
                                                    ' positive offensive modifier.
                                                    If ai.game.Data.UnitObj(int1).TempTopUnit = True Then
                                                        tempInt += tempInt * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus / 100)
                                                        If MoveFromAttack(counter, counter3).Value(bestX, bestY).onmap = True Then
                                                            counter2 = ai.game.HandyFunctionsObj.HexFacing(GetRealX(bestX), bestY + Top, 0, GetRealX(MoveFromAttack(counter, counter3).Value(bestX, bestY).x), MoveFromAttack(counter, counter3).Value(bestX, bestY).y + Top, 0)
                                                            scratchValue = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RiverType(counter2 - 1) 'river
                                                            If scratchValue > -1 Then tempInt += tempInt * (ai.game.Data.RiverTypeObj(scratchValue).TempDefenseBonus / 100)
                                                        End If
                                                    Else
                                                        If UnitOffensiveModifier(int1) > 0 Then
                                                            tempInt += tempInt * UnitOffensiveModifier(int1) * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus / 100)
                                                            If MoveFromAttack(counter, counter3).Value(bestX, bestY).onmap = True Then
                                                                counter2 = ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, MoveFromAttack(counter, counter3).Value(bestX, bestY).x, MoveFromAttack(counter, counter3).Value(bestX, bestY).y, 0)
                                                                scratchValue = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RiverType(counter2 - 1) 'river
                                                                If scratchValue > -1 Then tempInt += tempInt * UnitOffensiveModifier(int1) * (ai.game.Data.RiverTypeObj(scratchValue).TempDefenseBonus / 100)
                                                            End If
                                                        End If
                                                    End If
                                                    ' A positive AIHelpCombat raises the cost by that
                                                    ' percent, and DC5 top units are then made cheaper:
                                                    ' absolute ones /1.7, others /1.35.
                                                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat > 0 Then tempInt += tempInt * (ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat / 100)
                                                    If ai.VAR_DC5_ALGO_ALLOWED = 1 Then
                                                        If ai.game.Data.UnitObj(int1).TempTopUnitAbsolute Then
                                                            tempInt /= 1.7
                                                        ElseIf ai.game.Data.UnitObj(int1).TempTopUnit Then
                                                            tempInt /= 1.35
                                                        End If
                                                    End If

                                                    ' If the target is higher, v1 = (1 - diff ×
                                                    ' RuleVar(424)/100)² < 1, so the cost grows. A
                                                    ' difference of 1 with 20 gives 0.64, so ×1.5625. If
                                                    ' the target is lower, v1 > 1 and the cost shrinks.
                                                    scratchValue = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).HeightLevel - ai.game.Data.MapObj(0).HexObj(GetRealX(MoveFromAttack(counter, counter3).Value(bestX, bestY).x), MoveFromAttack(counter, counter3).Value(bestX, bestY).y + Top).HeightLevel
                                                    v1 = 1
                                                    If scratchValue > 0 Then
                                                        v1 = 1 - (scratchValue * ai.game.Data.RuleVar(424) / 100)
                                                        v1 = v1 * v1
                                                    ElseIf scratchValue < 0 Then
                                                        v1 = 1 + (Math.Abs(scratchValue) * ai.game.Data.RuleVar(425) / 100)
                                                    End If
                                                    tempInt /= v1


                                                    ' Only candidates passing every check above can
                                                    ' replace the best. The indexes of the unit and
                                                    ' direction are kept so the commit can read
                                                    ' MoveFromAttack again.
                                                    If tempInt < bTemp Then
                                                        bTemp = tempInt
                                                        tempInt2 = int1
                                                        helphex = MoveFromAttack(counter, counter3).Value(bestX, bestY)
                                                        tempInt1 = counter
                                                        tempInt4 = counter3
                                                    End If
                                                Else
                                                    tempInt = tempInt
                                                End If
                                            End If
                                        End If
                                    End If
                                Next counter3
                            End If
                        End If
                    Next counter
                    ' A winner must cost under 9999. It enters attackerList with the front-unit
                    ' index as data and the direction as data2, and the later order emission reads
                    ' both.
                    If bTemp < 9999 Then
                        tempInt3 = tempInt2
                        helphex = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY)
                        attackerList.add(tempInt3, tempInt1, tempInt4, -1)

                        tempVar = ai.game.HandyFunctionsObj.GetLowestAp(tempInt3, False)

                        For counter = 0 To ai.game.Data.UnitObj(tempInt3).SFCount
                            tempVar2 = ai.game.Data.UnitObj(tempInt3).SFList(counter)
                            movementTargetSpeed += ai.game.Data.SFObj(tempVar2).Qty
                            ' movementTargetSpeed sums the attackers' subformation quantities.
                            ' movementTargetArtCount sums quantity × lowest AP / 70, so a unit
                            ' with 140 AP counts double.
                            movementTargetArtCount += (ai.game.Data.SFObj(tempVar2).Qty * tempVar / 70)
                        Next counter

                        int2 = GetMatrixX(ai.game.Data.UnitObj(tempInt3).X)
                        target = ai.game.Data.UnitObj(tempInt3).Y - Top
                        ' A unit that must move has TempX/TempY set to its attack-from hex. Its
                        ' power is noted as leaving its origin and its stack as arriving, so later
                        ' candidates see both.
                        If helphex.x <> int2 OrElse helphex.y <> target Then
                            ai.game.Data.UnitObj(tempInt3).TempX = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x)
                            ai.game.Data.UnitObj(tempInt3).TempY = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top
                            tempTable(int2, target) = tempTable(int2, target) + ai.game.Data.UnitObj(tempInt3).TempUnitPower
                            stackTempTable(helphex.x, helphex.y) = stackTempTable(helphex.x, helphex.y) + ai.game.HandyFunctionsObj.GetUnitStackPts(tempInt3)
                        Else
                            ai.game.Data.UnitObj(tempInt3).TempX = ai.game.Data.UnitObj(tempInt3).X
                            ai.game.Data.UnitObj(tempInt3).TempY = ai.game.Data.UnitObj(tempInt3).Y
                        End If

                        ' Attacker strength starts from raw power, which also goes into
                        ' movementTargetRawStrength. It then passes through top-unit stimulus, DC5
                        ' top-unit boosts, the combat matrix versus the target, HQ bonus,
                        ' experience, readiness twice, offensive modifier and height.
                        tempvar3 = ai.game.Data.UnitObj(tempInt3).TempUnitPowerWithoutMatrixAbs
                        movementTargetRawStrength += tempvar3

                        If ai.VAR_TOPUNIT_STIMULUS > 0 Then
                            scratchValue = ai.game.Data.UnitObj(tempInt3).TempType
                            If scratchValue > -1 And ai.game.Data.UnitObj(tempInt3).TempTopUnit = True Then
                                scratchValue = ai.game.Data.SFTypeObj(scratchValue).MoveType
                                scratchValue2 = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType
                                If ai.game.Data.LandscapeTypeObj(scratchValue2).MoveCost(scratchValue) <= 33 Then
                                    tempvar3 += tempvar3 * ai.VAR_TOPUNIT_STIMULUS / 100
                                End If
                            End If
                        End If

                        If ai.VAR_DC5_ALGO_ALLOWED = 1 Then
                            If ai.game.Data.UnitObj(tempInt3).TempTopUnitAbsolute Then
                                ' 200/100 adds 200%, so a DC5 absolute top unit counts triple, and
                                ' another top unit counts ×2.33.
                                tempvar3 += tempvar3 * 200 / 100
                            ElseIf ai.game.Data.UnitObj(tempInt3).TempTopUnit Then
                                tempvar3 += tempvar3 * 133 / 100
                            End If
                        End If

                        tempvar3 *= ai.GetCombatMatrixModifierVersusHex(tempInt3, GetRealX(bestX), bestY + Top)

                        If ai.game.Data.UnitObj(tempInt3).IsHQ = False And ai.game.Data.UnitObj(tempInt3).HQ > -1 Then
                            tempvar3 += tempvar3 * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(tempInt3).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(tempInt3, False) / 100)
                        End If

                        tempvar2 = ai.game.HandyFunctionsObj.GetAverageXp(tempInt3)
                        ' Average experience 40 doubles attacker strength, and 20 gives ×1.5.
                        tempvar3 = (tempvar3 * 1) + (tempvar3 * (tempvar2 / 40))


                        If ai.game.Data.RuleVar(470) > 0 Then 'dc5
                            If tempvar2 < 60 Then
                                tempvar3 = (tempvar3 * 0.33) + (tempvar3 * 0.66 * tempvar2 / 60)
                            End If
                        End If

                        ' Readiness is applied twice: at 50 the first step keeps 0.55 and the
                        ' second 0.65, about 0.36 in all.
                        tempvar3 = ((tempvar3 * 0.1) + (tempvar3 * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(tempInt3) / 100)))
                        tempvar3 = ((tempvar3 * 0.3) + (tempvar3 * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(tempInt3) / 100)))
                        tempvar3 = ((tempvar3 * 0.1) + (tempvar3 * 0.9 * ((100 + GetAverageOffensiveMod2(tempInt3)) / 100)))

                        int2 = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).HeightLevel - ai.game.Data.MapObj(0).HexObj(GetRealX(helphex.x), helphex.y + Top).HeightLevel
                        v1 = 1
                        If int2 > 0 Then
                            v1 = 1 - (int2 * ai.game.Data.RuleVar(424) / 100)
                            v1 = v1 * v1
                        ElseIf int2 < 0 Then
                            v1 = 1 + (Math.Abs(int2) * ai.game.Data.RuleVar(425) / 100)
                        End If
                        ' Height uses the same v1 as the cost, so an uphill attack with v1 0.64
                        ' counts at 64% strength.
                        tempvar3 *= v1

                        'movement cost bonus
                        scratchValue2 = MoveCostAttack(tempInt1, tempInt4).Value(bestX, bestY)

                        ' tempInt is the AP left after reaching the attack-from hex. The capped AP
                        ' cost of the final step toward the target is added to it before the AP
                        ' bands below.
                        tempInt = tempVar - scratchValue2

                        If tempInt < 0 Then tempInt = tempInt

                        helphex = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY)
                        ' The preview from the attack-from hex to the target gives an AP figure in
                        ' x and a percent in data2. When data2 is 2..99 strength is scaled by it.
                        ' movementTargetStrength gets the scaled value only if x exceeds 80, but
                        ' movementTargetStrength3 always gets it.
                        apPreview = ai.game.HandyFunctionsObj.MoveApCostPreview(tempInt3, GetRealX(helphex.x), helphex.y + Top, GetRealX(helphex.x), helphex.y + Top, 0, GetRealX(bestX), bestY + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0)

                        counter5 = apPreview.x
                        If counter5 > 80 Then counter5 = 80
                        If apPreview.data2 > 1 And apPreview.data2 < 100 Then
                            If apPreview.x > 80 Then
                                tempvar3 = (tempvar3 * apPreview.data2 / 100)
                                movementTargetStrength += tempvar3
                            Else
                                movementTargetStrength += tempvar3
                                tempvar3 = (tempvar3 * apPreview.data2 / 100)
                            End If
                        Else
                            movementTargetStrength += tempvar3

                        End If

                        'had ap left after moving + discount for second afterdamage fire
                        tempInt += counter5
                        ' Remaining AP sets how much of the attacker's strength counts toward the
                        ' deciding ratio: under 20 gives 20%, rising to 90% under 70. From 70 up
                        ' it is unchanged.
                        If tempInt < 20 Then
                            tempvar3 = tempvar3 * 0.2
                        ElseIf tempInt < 30 Then
                            tempvar3 = tempvar3 * 0.3
                        ElseIf tempInt < 40 Then
                            tempvar3 = tempvar3 * 0.45
                        ElseIf tempInt < 50 Then
                            tempvar3 = tempvar3 * 0.6
                        ElseIf tempInt < 60 Then
                            tempvar3 = tempvar3 * 0.8
                        ElseIf tempInt < 70 Then
                            tempvar3 = tempvar3 * 0.9
                        ElseIf tempInt < 80 Then
                            tempvar3 = tempvar3 * 1
                        ElseIf tempInt < 90 Then
                            tempvar3 = tempvar3 * 1

                        End If

                        movementTargetStrength3 += tempvar3
                        movementTargetStrength2 += GetUnitDirectRangeModifier(tempInt3, 1) * tempvar3
                        If UnitOffensiveModifier(tempInt3) > 0 Then counter6 = counter6
                        If UnitOffensiveModifier(tempInt3) < 0 Then counter6 = counter6
                        ' Each point of offensive modifier adds 75% of the strength again to both
                        ' sums, so modifier 1 makes a unit count ×1.75.
                        movementTargetStrength3 += (tempvar3 * 0.75) * UnitOffensiveModifier(tempInt3)
                        movementTargetStrength += (tempvar3 * 0.75) * UnitOffensiveModifier(tempInt3)
                        ' The ratios divide the attacker sums by the defender strength, floored at
                        ' 0.25: 600 against 200 gives 3. tempsingle is the one compared with
                        ' minAttack.
                        tempsingle = movementTargetStrength3 / (Math.Max(0.25, movementMaximumStrength))
                        tempSingle2 = movementTargetStrength / (Math.Max(0.25, movementMaximumStrength))

                        stackTempSingle += ai.game.HandyFunctionsObj.GetUnitStackPts(tempInt3)

                        ' Setting cTemp asks for another pass. The tests after the loop body may
                        ' clear it.
                        cTemp = True

                        ' When the attackers' AP-weighted count exceeds the defender's
                        ' subformation count, high entrenchment on the target raises the ratio.
                        ' Entrenchment 50 with entrenchSingle 2 gives counter5 25, and the ratio
                        ' is multiplied by (50+50)/(25+50) = 1.33. tempsingle3 here still holds
                        ' the last candidate's concentric prognosis.
                        If DrawMod.TGame.Data.Product = 6 And ai.VAR_DC5_ALGO_ALLOWED >= 1 Then
                            If movementTargetArtCount > movementArtCount And movementMovingCount > 0 Then
                                counter6 = DrawMod.TGame.HandyFunctionsObj.HexAverageEntrenchment(GetRealX(bestX), bestY + Top)
                                entrenchSingle = (movementTargetArtCount / movementArtCount) - 0.5
                                If entrenchSingle > 1 Then
                                    If entrenchSingle > 10 Then entrenchSingle = 10
                                    entrenchSingle *= tempsingle3
                                    entrenchSingle *= tempsingle3
                                    counter5 = counter6 / entrenchSingle
                                    If counter5 < counter6 * 0.2 Then counter5 = counter6 * 0.2
                                    If counter6 > 0 And counter5 > 0 Then
                                        If counter6 > counter5 Then
                                            counter6 += 50
                                            counter5 += 50

                                            tempsingle *= counter6 / counter5
                                            tempSingle2 *= counter6 / counter5

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' After each pass, the concentric bonus of the chosen attackers without
                    ' artillery is recomputed for the final ratio. The stack limit comes from
                    ' maxAttackStackPrognosis. It is doubled for a siege and divided by
                    ' strengthModifier/100, so 60 gives ×1.67.
                    ai.game.EditObj.TempUnitList = New UnitList
                    For counter5 = 0 To attackerList.counter
                        ai.game.EditObj.TempUnitList.add(attackerList.unr(counter5), -1, attackerList.data2(counter5), -1)
                    Next counter5
                    ai.game.EditObj.TargetX = GetRealX(bestX)
                    ai.game.EditObj.TargetY = bestY + Top
                    ai.game.EditObj.OrderX = GetRealX(bestX)
                    ai.game.EditObj.OrderY = bestY + Top
                    tempsingle3 = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, True) 'no artillery

                    tempInt = ai.game.HandyFunctionsObj.maxAttackStackPrognosis(True)
                    If tempBool = True Then tempInt *= 2

                    If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                        tempInt = (tempInt * 100) / front.strengthModifier
                    End If


                    If bestX + Left = 10 And bestY + Top = 23 Then tempInt = tempInt
                    ai.game.EditObj.TempUnitList = New UnitList
                    ' Reaching minAttack ends gathering unless the attackers' raw power is under
                    ' half minAttack times the defender's raw power. With minAttack 10 and a raw
                    ' ratio of 3, gathering continues.
                    If tempsingle >= minAttack Then
                        bool01 = False

                        If movementStrength > 0 And movementTargetRawStrength > 0 Then
                            If CSng(movementTargetRawStrength / movementStrength) < minAttack / 2 Then
                                bool01 = True
                            End If
                        End If

                        If bool01 = False Then cTemp = False

                    End If

                    ' Gathering also stops when the planned stack passes the prognosis times a
                    ' factor. In all-out mode 2 the factor is 1.4 × max(1, √(1/ratio)), so ratio
                    ' 0.25 gives 2.8. In mode 1 it is 1.15, and otherwise it is max(1, √ratio).
                    If forEncircled = False And front.UnitCountRatio > 0 Then
                        If front.OffensiveZone > 0 And ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE > 0 Then
                            If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 And stackTempSingle > tempInt * 1.4 * Math.Max(1, Math.Sqrt(1 / front.UnitCountRatio)) Then
                                cTemp = False
                            End If
                            If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 And stackTempSingle > tempInt * 1.15 * Math.Max(1, Math.Sqrt(1 / front.UnitCountRatio)) Then
                                cTemp = False
                            End If
                        Else
                            If stackTempSingle > tempInt * 1 * Math.Max(1, Math.Sqrt(front.UnitCountRatio / 1)) Then
                                cTemp = False
                            End If
                        End If
                    End If

                Loop Until cTemp = False


                'PART II
                Dim halfRange As Integer
                ' Each artillery unit's range is 2, the unit's max range when Product is 6 or
                ' higher, or 0 below 75% TempLisItemPercentage. The window of range+1 around the
                ' target is searched for the cheapest hex that leaves 40 AP, is within range, and
                ' keeps enemy distance at least halfRange. Range 3 gives halfRange 2.
                If movementMaximumStrength > 0 Then
                    For counter = 0 To front.artUnits.counter
                        int1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(counter))
                        int2 = 2
                        If ai.game.Data.Product >= 6 And int1 > -1 Then
                            int2 = ai.game.HandyFunctionsObj.GetMaxArtRange(int1, 0)
                        End If
                        If int1 > -1 AndAlso ai.game.Data.UnitObj(int1).TempLisItemPercentage < 75 Then int2 = 0

                        If int1 > -1 AndAlso Not IsNothing(errList) AndAlso errList.FindNr(ai.game.Data.UnitObj(int1).AIid, -1, -1, -1, -1, -1) > -1 Then int1 = -1
                        If int1 > -1 And int2 > 0 And int2 < 99 AndAlso tempArraySimple.FindNr(int1, -1, -1, -1, -1, -1) = -1 Then
                            halfRange = int2
                            halfRange = Math.Ceiling(int2 / 2)
                            bTemp = 9999

                            For counter5 = bestX - (int2 + 1) To bestX + (int2 + 1)
                                For counter6 = bestY - (int2 + 1) To bestY + (int2 + 1)
                                    If counter5 >= 0 And counter6 >= 0 And counter5 <= Width And counter6 <= Height Then
                                        If MoveCostArtMove(counter).Value(counter5, counter6) < ai.game.HandyFunctionsObj.GetLowestAp(int1, False) - 40 AndAlso MoveCostArtMove(counter).Value(counter5, counter6) < bTemp Then
                                            If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, counter5, counter6, 0, 9999) <= int2 Then
                                                bool03 = False
                                                If enemyUnitDistance.Value(counter5, counter6) > halfRange - 1 Then bool03 = True
                                                If bool03 = True Then
                                                    bTemp = MoveCostArtMove(counter).Value(counter5, counter6)
                                                    tempInt5 = counter5
                                                    tempInt6 = counter6
                                                    tempInt3 = int1
                                                    helphex = MoveFromArtMove(counter).Value(bestX, bestY)
                                                    tempInt1 = counter
                                                End If
                                            End If
                                        End If
                                    End If
                                Next counter6
                            Next counter5

                            ' With more than 35 AP and the target already in range, the unit stays
                            ' where it is at cost 0. With 35 AP or less it is given a cost that
                            ' keeps it out of the list.
                            If ai.game.HandyFunctionsObj.GetLowestAp(int1, False) > 35 Then
                                If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, ai.game.Data.UnitObj(int1).X - Left, ai.game.Data.UnitObj(int1).Y - Top, 0, 9999) <= int2 Then
                                    bTemp = 0
                                    tempInt5 = ai.game.Data.UnitObj(int1).X - Left
                                    tempInt6 = ai.game.Data.UnitObj(int1).Y - Top
                                    tempInt3 = int1
                                    helphex = MoveFromArtMove(counter).Value(bestX, bestY)
                                    tempInt1 = counter
                                End If
                            Else
                                bTemp = 999994 'temporary do not move fix
                            End If

                            ' Artillery too close to enemies is dropped. That means distance up to
                            ' 3 and at most range - 2 with a move limit over 1, distance up to 2
                            ' with any move limit, or distance 1.
                            tempInt = enemyUnitDistance.Value(ai.game.Data.UnitObj(int1).X - Left, ai.game.Data.UnitObj(int1).Y - Top)
                            If tempInt <= 3 And tempInt <= int2 - 2 And BaseEnemyMoveLimit.Value(ai.game.Data.UnitObj(int1).X - Left, ai.game.Data.UnitObj(int1).Y - Top) > 1 Then
                                bTemp = 999994
                            ElseIf tempInt <= 2 And BaseEnemyMoveLimit.Value(ai.game.Data.UnitObj(int1).X - Left, ai.game.Data.UnitObj(int1).Y - Top) > 0 Then
                                bTemp = 999995
                            ElseIf tempInt <= 1 Then
                                bTemp = 999995
                            End If
                            If bTemp < 9999 Then
                                ' The weight is the move cost, and Data1/Data2 keep the firing hex
                                ' used for the MoveTo orders later.
                                tempArraySimple.Add(int1, bTemp, tempInt5, tempInt6, 0, 0, 0, True, False)
                            End If

                        End If
                    Next counter

                    tempArraySimple.Sort()

                    bool01 = False
                    tempInt4 = 0
                    ' Each unit's expected damage is raw power × readiness twice × combat matrix ×
                    ' AP/100, accumulated in tempInt4. The walk stops after the first unit that
                    ' pushes a limit over. All entries after that one are removed, but that unit
                    ' itself stays.
                    For counter = 0 To tempArraySimple.Counter 'loops through all possible attacking units
                        int1 = tempArraySimple.Id(counter)
                        tempvar3 = ai.game.Data.UnitObj(int1).TempUnitPowerWithoutMatrixAbs
                        tempvar3 = ((tempvar3 * 0.1) + (tempvar3 * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(int1) / 100)))
                        tempvar3 = ((tempvar3 * 0.3) + (tempvar3 * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(int1) / 100)))
                        tempvar3 = (tempvar3 * ai.GetCombatMatrixModifierVersusHex(int1, GetRealX(bestX), bestY + Top))
                        tempvar3 = tempvar3 * ai.game.HandyFunctionsObj.GetLowestAp(int1, False) / 100

                        tempInt4 += tempvar3 'increment currents total added damage
                        'enemy will fire back
                        If tempInt4 > CInt(movementMaximumStrength + 10) * Math.Sqrt(tempArraySimple.Counter + 1) / 3 Then
                            bool01 = True
                        End If
                        'artillery can do as much damage as the units currently in crosshairs
                        If tempInt4 > movementTargetStrength3 * Math.Sqrt(tempArraySimple.Counter + 1) / 2 Then
                            bool01 = True
                        End If
                        'too many artillery
                        If counter > attackerList.counter * Math.Sqrt(tempArraySimple.Counter + 1) Then
                            bool01 = True
                        End If
                        If bool01 = True Then
                            'artillery bool01 cut
                            For counter5 = tempArraySimple.Counter To counter + 1 Step -1
                                tempArraySimple.RemoveNr(counter5)
                            Next counter5
                            Exit For
                        End If
                    Next counter

                    ' Artillery damage counts double against the defender: attackers 300 plus
                    ' artillery 100 against 200 give (300 + 200) / 200 = 2.5.
                    If tempInt4 > 0 Then
                        tempsingle = ((movementTargetStrength3 + (tempInt4 * 2)) / Math.Max(0.1, movementMaximumStrength))
                        tempSingle2 = ((movementTargetStrength + (tempInt4 * 2)) / Math.Max(0.1, movementMaximumStrength))
                    End If

                End If

                v1 = 0
                ' This pass takes units whose range is below 1 and finds the cheapest adjacent hex
                ' from which they can afford the attack cost. It runs only when direct attackers
                ' exist and the ratio is positive.
                If tempsingle > 0 And movementMaximumStrength > 0 And attackerList.counter > -1 Then

                    For counter = 0 To front.artUnits.counter
                        int1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(counter))

                        int2 = 2
                        If int1 > -1 Then
                            int2 = ai.game.HandyFunctionsObj.GetMaxArtRange(int1, 0)
                        End If
                        If int1 > -1 AndAlso Not IsNothing(errList) AndAlso errList.FindNr(ai.game.Data.UnitObj(int1).AIid, -1, -1, -1, -1, -1) > -1 Then int1 = -1
                        If int1 > -1 And int2 < 1 AndAlso tempArraySimple2.FindNr(int1, -1, -1, -1, -1, -1) = -1 Then
                            bTemp = 9999

                            For counter5 = bestX - 1 To bestX + 1
                                For counter6 = bestY - 1 To bestY + 1
                                    If counter5 >= 0 And counter6 >= 0 And counter5 <= Width And counter6 <= Height Then
                                        If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, counter5, counter6, 0, 9999) = 1 Then
                                            counter2 = ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, counter5, counter6, 0) - 1
                                            If MoveCostArtAttack(counter, counter2).Value(bestX, bestY) <= ai.game.HandyFunctionsObj.GetLowestAp(int1, False) Then
                                                If MoveCostArtAttack(counter, counter2).Value(bestX, bestY) < bTemp Then
                                                    bool03 = False
                                                    If enemyUnitDistance.Value(counter5, counter6) > int2 - 1 Then bool03 = True
                                                    If bool03 = True Then
                                                        bTemp = MoveCostArtAttack(counter, counter2).Value(bestX, bestY)
                                                        tempInt = counter5
                                                        tempInt2 = counter6
                                                        tempInt3 = int1
                                                        helphex = MoveFromArtMove(counter).Value(bestX, bestY)
                                                        tempInt1 = counter
                                                        tempInt4 = counter2
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next counter6
                            Next counter5

                            If bTemp < 9999 Then
                                tempArraySimple2.Add(int1, bTemp, tempInt1, tempInt4, 0, 0, 0, True, False)
                                v1 += ai.game.Data.UnitObj(int1).TempUnitPower
                            End If

                        End If
                    Next counter

                    tempArraySimple2.Sort()

                    'artillery bool01
                    bool01 = False

                    For counter = 0 To tempArraySimple2.Counter 'loops through all possible attacking units
                        int1 = tempArraySimple2.Id(counter)

                        If counter > (tempArraySimple2.Counter * Math.Sqrt(tempArraySimple2.Counter + 1)) Then
                            bool01 = True
                        End If
                        If bool01 = True Then
                            'artillery bool01 cut
                            For counter5 = tempArraySimple2.Counter To counter + 1 Step -1
                                tempArraySimple2.RemoveNr(counter5)
                            Next counter5
                            Exit For
                        End If

                    Next counter

                    ' Any unit in this group doubles both ratios, whatever its number or strength.
                    If tempArraySimple2.Counter > -1 Then
                        tempsingle *= 2
                        tempSingle2 *= 2
                    End If
                End If

                bool04 = False 'just to note that is has been reused by the choke point attack below

                ' tempsingle3 is the no-artillery concentric bonus from the last gathering pass,
                ' so encirclement multiplies the final ratios.
                tempsingle *= tempsingle3
                tempSingle2 *= tempsingle3

                Dim ratioSingle As Single = 0
                ' When the attackers' subformation count exceeds three times the defender's
                ' quantity × attacks, the ratio is boosted by the square root, compressed above
                ' 1.5. For example, 120 against 10 × 3 gives √4 = 2, which becomes 1.5 + √0.5 ≈
                ' 2.21.
                If movementTargetSpeed > 0 And movementTLosArtCount > 0 AndAlso movementTargetSpeed > (movementTLosArtCount * 3) Then
                    ratioSingle = Math.Sqrt(movementTargetSpeed / (movementTLosArtCount * 3))
                    If ratioSingle > 1.5 Then
                        ratioSingle = 1.5 + Math.Sqrt(ratioSingle - 1.5)
                    End If
                    tempsingle *= ratioSingle
                    tempSingle2 *= ratioSingle
                End If
                ' An encircled attack with positive stimulateAttack needs only a fifth of the
                ' usual ratio.
                If forEncircled = True And stimulateAttack > 0 Then
                    minAttack /= 5
                End If

                ' When both direct attackers and ranged artillery fall short and the target is
                ' poorly scouted (more than 0.8 × checkPerc), direct attackers and adjacent
                ' artillery are dropped. Only ranged fire can then proceed.
                If tempsingle < minAttack And (attackerList.counter > -1 And tempArraySimple.Counter > -1) AndAlso tempRecon > checkPerc * 0.8 Then
                    attackerList.counter = -1
                    tempArraySimple2.Counter = -1
                End If
                If tempsingle < minAttack And tempsingle > 0 Then


                    tempInt = tempInt
                End If

                ' With checkPerc of at least 50, attackers are moved to their attack-from hexes
                ' here, before the decision. These moves stay in MoveList even if no attack
                ' follows.
                If checkPerc >= 50 And attackerList.counter > -1 Then
                    For counter = 0 To attackerList.counter 'preadjusting unit locations
                        int1 = attackerList.unr(counter)
                        tempInt1 = attackerList.data(counter)
                        tempInt4 = attackerList.data2(counter)
                        If ai.game.Data.UnitObj(int1).X = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x) And ai.game.Data.UnitObj(int1).Y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top Then Continue For
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                        tempMove.MoveTo.x = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x)
                        tempMove.MoveTo.y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top
                        tempMove.MoveTo.onmap = True
                        MoveList.AddMove(tempMove)
                    Next counter
                End If


                ' When the ratio falls short, units with direct intercept fire range 1..14 are
                ' collected. They must be within that range of the target, see it with a temp LOS
                ' of at least 20, and have a non-negative offensive modifier.
                If tempsingle <= minAttack Then

                    'CHOKE POINT ATTACK
                    attackerList = New UnitList
                    counter2 = 0
                    If movementMaximumStrength > 0 Then
                        For counter = 0 To front.units.counter
                            int1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(counter))
                            counter3 = directInterceptFire(counter)
                            If int1 > -1 AndAlso Not IsNothing(errList) AndAlso errList.FindNr(ai.game.Data.UnitObj(int1).AIid, -1, -1, -1, -1, -1) > -1 Then int1 = -1
                            If int1 > -1 And counter3 > 0 And counter3 < 15 AndAlso chokeList.FindNr(int1, -1, -1, -1, -1, -1) = -1 Then
                                int2 = ai.game.Data.UnitObj(int1).X - Left
                                target = ai.game.Data.UnitObj(int1).Y - Top

                                If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, int2, target, 0, 9999) <= counter3 AndAlso MoveTempLos(counter).Value(bestX, bestY) >= 20 AndAlso GetAverageOffensiveMod2(int1) >= 0 Then
                                    chokeList.Add(int1, 0, 0, 0, 0, 0, 0, True, False)
                                    tempvar3 = ai.game.Data.UnitObj(int1).TempUnitPowerWithoutMatrixAbs
                                    tempvar3 = ((tempvar3 * 0.1) + (tempvar3 * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(int1) / 100)))
                                    tempvar3 = ((tempvar3 * 0.3) + (tempvar3 * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(int1) / 100)))
                                    tempvar3 = (tempvar3 * ai.GetCombatMatrixModifierVersusHex(int1, GetRealX(bestX), bestY + Top))
                                    counter2 += tempvar3
                                End If
                            End If
                        Next counter
                    End If
                End If


                ' The attack goes ahead when the ratio beats minAttack, or when only ranged
                ' artillery remains. attackRatio keeps the margin for the score bands, and
                ' tryCount -1 makes this the last pass.
                If tempsingle > minAttack Or (attackerList.counter = -1 And tempArraySimple.Counter > -1) Then


                    If front.FrontID = 480 And bestX + Left = 29 Then tempInt = tempInt

                    'evaluate if move is ready to go
                    attackRatio = tempsingle / minAttack 'save as helper

                    tryCount = -1 'to prevent another loop
                    If tempsingle > 0 And movementMaximumStrength > 0 Then bool04 = bool04
                    If tempInt4 > 0 Then tempInt4 = tempInt4
                    If movementMaximumStrength > 0 And tempArraySimple.Counter = -1 Then counter = counter

                    ' On an occupied target, attackers are moved only when checkPerc is under 50;
                    ' the Exit For avoids duplicating the earlier moves. Adjacent artillery is
                    ' always moved to its MoveFromArtAttack hex.
                    If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter > -1 Then
                        For counter = 0 To attackerList.counter 'preadjusting unit locations
                            If checkPerc >= 50 Then Exit For
                            int1 = attackerList.unr(counter)
                            tempInt1 = attackerList.data(counter)
                            tempInt4 = attackerList.data2(counter)
                            If ai.game.Data.UnitObj(int1).X = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x) And ai.game.Data.UnitObj(int1).Y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top Then Continue For
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.MoveTo.x = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x)
                            tempMove.MoveTo.y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        Next counter
                        For counter = 0 To tempArraySimple2.Counter
                            int1 = tempArraySimple2.Id(counter)
                            tempInt1 = tempArraySimple2.Data1(counter)
                            tempInt4 = tempArraySimple2.Data2(counter)
                            If ai.game.Data.UnitObj(int1).X = GetRealX(MoveFromArtAttack(tempInt1, tempInt4).Value(bestX, bestY).x) And ai.game.Data.UnitObj(int1).Y = MoveFromArtAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top Then Continue For
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.MoveTo.x = GetRealX(MoveFromArtAttack(tempInt1, tempInt4).Value(bestX, bestY).x)
                            tempMove.MoveTo.y = MoveFromArtAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        Next counter
                    End If

                    ' An empty target is simply moved into. An occupied one gets AttackOn, with
                    ' tempAllOut for a river attack at ratio 3 or less. isMode 4 is set when
                    ' (ratio - minAttack) × AverageStrength exceeds 5: ratio 12, minAttack 10 and
                    ' strength 3 give 6.
                    For counter = 0 To attackerList.counter
                        If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                            int1 = attackerList.unr(counter)

                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.MoveTo.x = GetRealX(bestX)
                            tempMove.MoveTo.y = bestY + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)

                        Else
                            int1 = attackerList.unr(counter)
                            bool04 = True

                            tempMove = New AIMove
                            If tempBoolRiver2 Or tempBoolRiver3 Or tempBoolRiver Then
                                If tempsingle <= 3 Then tempMove.tempAllOut = True
                            End If
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.AttackOn.x = GetRealX(bestX)
                            tempMove.AttackOn.y = bestY + Top
                            tempMove.AttackOn.onmap = True
                            Dim modeSingle As Single = (tempsingle - minAttack) * front.AverageStrength
                            If modeSingle > 5 And front.Stance = DC2Enumerations.FrontStance.Offensive Then tempMove.isMode = 4
                            MoveList.AddMove(tempMove)
                        End If
                    Next counter

                    For counter = 0 To tempArraySimple2.Counter
                        If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                            int1 = tempArraySimple2.Id(counter)

                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.MoveTo.x = GetRealX(bestX)
                            tempMove.MoveTo.y = bestY + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)

                        Else
                            int1 = tempArraySimple2.Id(counter)
                            bool04 = True

                            tempMove = New AIMove
                            ' Adjacent artillery attacking across a river gets tempAllOut whatever
                            ' the ratio.
                            If tempBoolRiver2 Or tempBoolRiver3 Or tempBoolRiver Then
                                tempMove.tempAllOut = True
                            End If
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.AttackOn.x = GetRealX(bestX)
                            tempMove.AttackOn.y = bestY + Top
                            tempMove.AttackOn.onmap = True
                            Dim modeSingle As Single = (tempsingle - minAttack) * front.AverageStrength
                            If modeSingle > 5 And front.Stance = DC2Enumerations.FrontStance.Offensive Then tempMove.isMode = 4
                            MoveList.AddMove(tempMove)
                        End If
                    Next counter


                ElseIf tempSingle2 > minAttack And attackerList.counter > -1 Then
                    If attackerList.counter = -1 And tempArraySimple.Counter > -1 Then tempInt = tempInt

                    'evaluate if move is ready to go
                    attackRatio = tempSingle2 / minAttack 'save as helper

                    tryCount = -1

                    If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter > -1 Then
                        For counter = 0 To attackerList.counter 'preadjusting unit locations
                            int1 = attackerList.unr(counter)
                            tempInt1 = attackerList.data(counter)
                            tempInt4 = attackerList.data2(counter)
                            If ai.game.Data.UnitObj(int1).X = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x) And ai.game.Data.UnitObj(int1).Y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top Then Continue For
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.MoveTo.x = GetRealX(MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).x)
                            tempMove.MoveTo.y = MoveFromAttack(tempInt1, tempInt4).Value(bestX, bestY).y + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        Next counter
                    End If

                End If

                ' Ranged artillery gets a MoveTo toward its firing hex when it is elsewhere, then
                ' an AttackOn at the target. Both orders are flagged IsArt and set ArtPresent.
                If tempsingle > minAttack Or (attackerList.counter = -1 And tempArraySimple.Counter > -1) Then

                    For counter = 0 To tempArraySimple.Counter
                        If front.FrontID = 210 Then int1 = int1
                        int1 = tempArraySimple.Id(counter)
                        int2 = tempArraySimple.Data1(counter)
                        target = tempArraySimple.Data2(counter)

                        If ai.game.Data.UnitObj(int1).X <> GetRealX(int2) Or ai.game.Data.UnitObj(int1).Y <> target + Top Then
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                            tempMove.IsArt = True
                            tempMove.MoveTo.x = GetRealX(int2)
                            tempMove.MoveTo.y = target + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.ArtPresent = True
                            MoveList.AddMove(tempMove)
                        End If

                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                        tempMove.IsArt = True
                        tempMove.AttackOn.x = GetRealX(bestX)
                        tempMove.AttackOn.y = bestY + Top
                        tempMove.AttackOn.onmap = True
                        MoveList.ArtPresent = True
                        MoveList.AddMove(tempMove)
                    Next counter

                End If

                'POINT-BLANK EVALUATION
                If tempsingle < minAttack Or (attackerList.counter = -1 And tempArraySimple.Counter = -1 And chokeList.Counter > -1) Then
                    averageLos = 0
                    counter5 = 0
                    counter6 = 0

                    If chokeList.Counter > -1 Then
                        Dim thresholdSingle As Single = 1
                        ' Weaker fronts need a higher ratio before point-blank fire is used:
                        ' AverageStrength 2 needs 2, above 4 needs 0.4, and non-offensive fronts
                        ' add 0.33.
                        If front.AverageStrength <= 2 Then
                            thresholdSingle = 2
                        ElseIf front.AverageStrength <= 2.3 Then
                            thresholdSingle = 1.5
                        ElseIf front.AverageStrength <= 2.6 Then
                            thresholdSingle = 1.25
                        ElseIf front.AverageStrength <= 3 Then
                            thresholdSingle = 1
                        ElseIf front.AverageStrength <= 3.5 Then
                            thresholdSingle = 0.8
                        ElseIf front.AverageStrength <= 4 Then
                            thresholdSingle = 0.6
                        Else
                            thresholdSingle = 0.4
                        End If

                        If front.Stance <> DC2Enumerations.FrontStance.Offensive Then thresholdSingle += 0.33

                        ' This ratio compares range-weighted attacker strength with range-weighted
                        ' defender strength, not the ratio used for minAttack.
                        tempSingle2 = movementTargetStrength2 / Math.Max(1, movementStrength2)

                        If tempSingle2 >= thresholdSingle Then
                            For counter = 0 To chokeList.Counter
                                int1 = chokeList.Id(counter)
                                int2 = chokeList.Data1(counter)
                                target = chokeList.Data2(counter)

                                ' Choke-point fire is emitted as an art attack with IsTransportAir
                                ' also set. averageLos gathers each firing unit's temp LOS at the
                                ' target for the score.
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(int1).AIid
                                tempMove.IsArt = True
                                tempMove.IsTransportAir = True
                                tempMove.AttackOn.x = GetRealX(bestX)
                                tempMove.AttackOn.y = bestY + Top
                                tempMove.AttackOn.onmap = True
                                MoveList.ArtPresent = True
                                MoveList.AddMove(tempMove)

                                tempInt3 = -1
                                For counter2 = 0 To front.units.counter
                                    If front.units.unr(counter2) = int1 Then
                                        tempInt3 = counter2
                                        Exit For
                                    End If
                                Next counter2
                                counter5 += MoveTempLos(tempInt3).Value(bestX, bestY)
                                counter6 += 1
                            Next counter
                        End If
                    End If
                    If counter6 > 0 Then
                        averageLos = counter5 / counter6
                    End If
                End If


                ' The final counts of ranged artillery, direct attackers and choke units are kept
                ' for the score adjustments after the loop.
                tempInt1 = tempArraySimple.Counter
                tempInt2 = attackerList.counter
                tempInt3 = chokeList.Counter
                tryCount -= 1
            Loop Until tryCount < 1
        End If

        ' A score is computed only when some order was written, and starts from bestScore / 1.5 -
        ' 2 × stimulateAttack. For example, 900 with no stimulus gives 600. It is then multiplied
        ' by the best concentric bonus seen during gathering.
        If MoveList.Counter > -1 Then

            'determining score
            Score = ((bestScore / 1.5) - (stimulateAttack * 2))
            If maxConcentric > 1 Then Score *= maxConcentric

            If ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                Score /= 1.5
            End If
            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                Score /= 1.5
            End If

            ' Fewer own units against enemy units raise the score, up to ×1.66 below 0.33, while
            ' ratios of 4.5 or more cut it to ×0.7.
            If front.UnitCountRatio < 0.33 Then
                Score = Score * 1.66
            ElseIf front.UnitCountRatio < 0.66 Then
                Score = Score * 1.44
            ElseIf front.UnitCountRatio < 0.85 Then
                Score = Score * 1.25
            ElseIf front.UnitCountRatio < 1.5 Then
                Score = Score * 1.15
            ElseIf front.UnitCountRatio < 2.1 Then
                Score = Score * 1
            ElseIf front.UnitCountRatio < 3.5 Then
                Score = Score * 0.9
            ElseIf front.UnitCountRatio < 4.5 Then
                Score = Score * 0.8
            Else
                Score = Score * 0.7
            End If

            ' River flags add to attackRatio before the bands: a bridge crossing +1.2, a road
            ' crossing +0.6, a plain river +0.2.
            If tempBoolRiver = True Then attackRatio += 1.2
            If tempBoolRiver2 = True Then attackRatio += 0.6
            If tempBoolRiver3 = True Then attackRatio += 0.2
            ' attackRatio is 0 when no attack order was committed, so the bands are skipped for
            ' move-only plans.
            If attackRatio > 0 Then
                If attackRatio < 1.1 Then
                    Score = Score * 0.4
                ElseIf attackRatio < 1.2 Then
                    Score = Score * 0.5
                ElseIf attackRatio < 1.3 Then
                    Score = Score * 0.6
                ElseIf attackRatio < 1.4 Then
                    Score = Score * 0.7
                ElseIf attackRatio < 1.6 Then
                    Score = Score * 0.8
                ElseIf attackRatio < 2 Then
                    Score = Score * 0.9
                ElseIf attackRatio < 2.5 Then
                    Score = Score * 1
                ElseIf attackRatio < 3 Then
                    Score = Score * 1.1
                ElseIf attackRatio < 3.5 Then
                    Score = Score * 1.2
                Else
                    Score = Score * 1.3
                End If
            End If

            int1 = 0 'average moral
            int2 = 0
            For counter = 0 To MoveList.Counter
                counter2 = MoveList.Move(counter).UnitAIid

                If counter2 > -1 Then
                    counter2 = ai.game.HandyFunctionsObj.GetUnitByAIid(counter2)
                    If counter2 > -1 Then
                        int1 += (ai.game.HandyFunctionsObj.GetAverageRdn(counter2) * ai.game.Data.UnitObj(counter2).TempUnitPowerAbs)
                        int2 += ai.game.Data.UnitObj(counter2).TempUnitPowerAbs
                    End If
                End If

            Next counter

            If int2 > 0 Then
                ' The power-weighted readiness of every unit in MoveList is applied twice. At 80
                ' the score is multiplied by 0.8 and then by 0.33 + 0.66 × 0.8, about 0.69 in all.
                tempSingle2 = (int1 / int2) / 100 '30-160
                Score *= tempSingle2
                Score = (Score * 0.33) + (Score * 0.66 * tempSingle2)
            End If
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                Score = (Score * 2) + 50
            End If

            Score /= 2.5

            If front.Stance = DC2Enumerations.FrontStance.Offensive Then

                ' An offensive attack with only ranged artillery gets ×0.66. One with only
                ' choke-point fire gets ×0.66 × averageLos / 100.
                If tempInt2 < 0 And tempInt1 > -1 And tempInt3 < 0 Then
                    Score = Score * 0.66
                ElseIf tempInt2 < 0 And tempInt3 > -1 Then
                    Score = Score * 0.66 * averageLos / 100
                End If
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then
                If tempInt2 < 0 And tempInt1 > -1 And tempInt3 < 0 Then
                    Score = Score * 0.85
                ElseIf tempInt2 < 0 And tempInt3 > -1 Then
                    Score = Score * 1.22 * averageLos / 100
                End If
            End If



            If (front.Stance = DC2Enumerations.FrontStance.Offensive And ai.VAR_ZONES_TYPE = 1) Then

                ' On zone-type-1 offensive fronts, when own units outnumber enemy units in the
                ' front area at least 5 to 1 (after strengthModifier), the score grows by the
                ' square root. For example, 9 to 1 gives ×3.
                If FrontAreaForAttack.Value(bestX, bestY) = front.FrontID And enemyUnitsInFrontArea > 0 Then
                    tempSingle2 = (front.units.counter + 1) / enemyUnitsInFrontArea
                    If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then tempSingle2 = tempSingle2 * 100 / (front.strengthModifier)
                    If tempSingle2 >= 5 Then
                        Score = Score * Math.Sqrt(tempSingle2)
                    End If
                End If

                If front.AverageStrength >= 4.66 Then
                    Score *= 1.6
                ElseIf front.AverageStrength >= 4.3 Then
                    Score *= 1.4
                ElseIf front.AverageStrength >= 4.1 Then
                    Score *= 1.2
                End If
            End If

            If front.Stance = DC2Enumerations.FrontStance.Offensive Then Score *= 3

            ' A target outside this front's own area gets a tenth of the score when sandUsage is
            ' set.
            If front.sandUsage = True AndAlso FrontArea.Value(bestX, bestY) <> front.FrontID Then
                Score /= 10
            End If


            Score += 0

        End If
        ' An empty list means no target was chosen or no attack was worth ordering, and Score then
        ' keeps its earlier value.
        Return MoveList
    End Function

End Class
