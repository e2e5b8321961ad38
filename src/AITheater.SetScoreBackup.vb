Partial Public Class AITheater

    ''' <summary>
    ''' Scores the current move list of the front. Kept as a backup of the score function.
    ''' </summary>
    ''' <param name="AttackX">value -2 is used for a generalized score</param>
    Public Function SetScore_BACKUP(ByVal doLog As Boolean, Optional ByVal IsAttack As Boolean = False, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal RetreatToEnmDist As Integer = -1, Optional ByVal dlmSplitUnitNr As Integer = -1, Optional ByVal slowEnemyAction As Boolean = False) As String
        Dim maxAdvance As Integer
        Dim doubleCheck As Boolean
        Dim loc, loc2, tempCoord As Coordinate
        Dim val2, val3, val8, val9, val4, val5 As Single
        Dim val1 As Single = 0
        Dim val1b As Single = 0
        Dim doDefaultScore As Boolean
        Dim tempOwnScoreCorrected As Single
        Dim sumTroopsAfter, startHexes As Integer
        Dim midHexes As Integer = 0
        Dim initHexes2, finalHexes2 As Integer
        Dim midHexesTot As Integer = 0
        Dim initHexesTot2, sumFriendlyStrength As Integer
        Dim tempMatrix3 As AIMatrix
        Dim udr, unitListPass As Integer
        Dim i As Integer = 0
        Dim ScoreFriendlyAfterMove, ScoreFriendlyOutOfArea As Integer
        Dim tempscoreFriendlyBeforeMove, encRat7, encRat8 As Single
        Dim encRat As Single = 0
        Dim encRat2 As Single = 0
        Dim encRat3 As Single = 0
        Dim encRat4 As Single = 0
        Dim SchwerPuntAttUnits, SchwerPuntDefUnits As Integer
        Dim realX, realY, j As Integer
        Dim fullyArtOnly As Boolean
        Dim artAttX, artAttY As Integer
        Dim objectiveHexes As CoordList
        Dim validFlag, FinalStandAttack As Integer
        ' Starts as Nothing, and VB's & operator treats Nothing as an empty string, so the first
        ' append below needs no initial value.
        Dim retParameter As String = Nothing
        Dim scoreMod As Single
        Dim schwerpunktScore As Integer
        Dim retreatDoOwnCheck As Boolean
        Dim temp As Integer = 0
        Dim temp2, temp3, temp4, temp5 As Integer
        Dim val2BeforeProtection As Single
        Dim tempMatrix2b As AIMatrix
        Dim hexBase As Integer
        Dim initialSupply, tempMatrix, tempMatrix2, weight2a As AIMatrix
        Dim unitNr, tempWeight, origX, origY As Integer
        Dim unitX As Integer = 0
        Dim unitY As Integer = 0
        Dim realX2 As Integer = 0
        Dim realY2 As Integer = 0
        Dim tempX2, tempY2, loopCounter As Integer
        Dim enemySupportedDLM As SimpleList
        Dim truePower, dlmX, dlmY As Integer
        Dim attackBoolArt, attackBool As Boolean
        Dim tempMoveList As AIMoveList
        Dim tempDistance, tempDistanceV2, artScore, distWeight As Integer
        Dim tempMatrix6, weight2a2 As AIMatrix
        Dim fictiveWeight, hexDiff As Integer
        Dim poolList As SimpleList
        Dim tempCounter As Integer
        Dim defZoneExtra As Single
        Dim tempCounter2, slotWeight As Integer
        Dim WeightDenominator() As Integer
        Dim bestWeight As Integer
        Dim val2BeforeDist, distMod, attackMod As Single
        Dim divisor As Integer
        Dim tempValue, artValue As Single
        Dim checkIntercept As Boolean
        Dim interceptHigh, interceptMid, interceptCount, interceptSum, interceptLow As Integer
        Dim tempBool1 As Boolean
        Dim reductor, ReducedByAttTaken As Single
        Dim baUnitList As AIUnitList = Nothing
        Dim needsProtectionScore, protectionBase As Single
        Dim moveStep, dirIndex As Integer
        Dim front2 As AIFront
        Dim sandRatio As Single
        Dim sandWeight, sandScore, spreadFull, spreadWeight, spreadLocal, spreadScore As Integer
        Dim spreadValid As Boolean
        Dim vigor, vigorBase, entrench, entrenchBase, defLineUnits, stackEntrench, stackPower, entrenchAtt, entrenchBaseAtt As Integer

        ' troopsExpanded starts from allTroops.Clone, passed through
        ' ExpandAndAddValueForSameOwner2 with Owner as the owner matrix. It is read, and halved,
        ' only in the pool-spill loop that runs after the enemy simulations, where an enemy hex's
        ' value is compared with the value on a neighbouring own hex.
        Dim troopsExpanded As AIMatrix = allTroops.Clone
        troopsExpanded.ExpandAndAddValueForSameOwner2(999999, Owner, 1)
        ' tookNonFriendlyHex is set here at ProdBonus 250 or more, or at 100 or more on maps under
        ' 10000 hexes (a 90 by 100 map qualifies, 100 by 100 does not). Nothing in this method
        ' sets it back to False, so a True left by an earlier call carries over. It gates the
        ' ResetOwner calls further down.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 Then
            tookNonFriendlyHex = True
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso map.MapWidth * map.MapHeight < 10000 Then
            tookNonFriendlyHex = True
        End If

        ' Split simulation: truePower is the unit's absolute power raised by its average defensive
        ' modifier percent, after which 90% of it is scaled by SupplyConsume percent and 10% is
        ' kept flat. Example: power 1000 with modifier 20 gives 1200; with SupplyConsume 50 this
        ' becomes CInt(1200 * 0.9 * 0.5) + CInt(120) = 660.
        If dlmSplitUnitNr > -1 Then
            truePower = DrawMod.TGame.Data.UnitObj(dlmSplitUnitNr).TempUnitPowerWithoutMatrixAbs
            truePower += CInt(truePower * (DrawMod.TGame.HandyFunctionsObj.GetAverageDefensiveMod(dlmSplitUnitNr) / 100))
            truePower = CInt(truePower * 0.9 * (DrawMod.TGame.Data.UnitObj(dlmSplitUnitNr).SupplyConsume / 100)) + CInt(truePower * 0.1)

            ' Unit coordinates are converted to theater-matrix coordinates by subtracting Left and
            ' Top; every AIMatrix here is indexed from 0 to Width and 0 to Height.
            dlmX = ai.game.Data.UnitObj(dlmSplitUnitNr).X - Left
            dlmY = ai.game.Data.UnitObj(dlmSplitUnitNr).Y - Top

            ' loopCounter starts at 1 and goes up once per qualifying neighbour, so a value above
            ' 1 after the loop means at least one candidate hex was found.
            loopCounter = 1
            enemySupportedDLM = New SimpleList

            ' Neighbour directions run 1 to 6; the direction is stored as the list entry's Data3,
            ' so the second pass can recompute the same neighbour after sorting.
            For i = 1 To 6
                loc = ai.game.HandyFunctionsObj.HexNeighbour(dlmX, dlmY, 0, i)

                If loc.onmap = True AndAlso (loc.x <= Width And loc.y <= Height) Then
                    If FrontArea.Value(loc.x, loc.y) = front.FrontID AndAlso Owner.Value(loc.x, loc.y) = 1 Then

                        temp2 = 0
                        ' temp2 becomes 1 only on defensive fronts, and only when this neighbour
                        ' itself touches a hex whose FrontArea is 0. It doubles the weight given
                        ' to that candidate below.
                        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                            For j = 1 To 6
                                tempCoord = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(loc.x, loc.y, 0, j)
                                If tempCoord.onmap = True And tempCoord.x <= Width And tempCoord.y <= Height AndAlso FrontArea.Value(tempCoord.x, tempCoord.y) = 0 Then
                                    temp2 = 1
                                End If
                            Next
                        End If

                        ' A neighbour qualifies only when it holds less than a third of truePower.
                        ' Its weight is enemyPressureFull there, times 2 when temp2 is 1, and its
                        ' key packs the coordinates as x * 1000 + y.
                        If Owner.Value(loc.x, loc.y) = 1 And allTroops.Value(loc.x, loc.y) < truePower / 3 Then
                            loopCounter += 1
                            enemySupportedDLM.Add(loc.x * 1000 + loc.y, enemyPressureFull.Value(loc.x, loc.y) * (temp2 + 1), loc.x, loc.y, i, 0, 0, True, False)
                        ElseIf Owner.Value(loc.x, loc.y) = 2 And allTroops.Value(loc.x, loc.y) < truePower / 9 Then
                            loopCounter += 1
                            enemySupportedDLM.Add(loc.x * 1000 + loc.y, 999999 + temp2 * 1000, loc.x, loc.y, i, 0, 0, True, False)
                        End If
                    End If
                End If
            Next

            ' After ReverseSortHighSpeed, the first loopCounter entries are used. loopCounter is
            ' capped at 3 and at the list size, and truePower is split evenly over them with 1
            ' added: 660 over three neighbours gives CInt(220) + 1 = 221 moved to each.
            If loopCounter > 1 Then
                enemySupportedDLM.ReverseSortHighSpeed(False)
                loopCounter = 3
                If enemySupportedDLM.Counter + 1 < loopCounter Then
                    loopCounter = enemySupportedDLM.Counter + 1
                End If
                truePower = CInt(truePower / loopCounter) + 1
                ' The transfer runs only when the list holds at least two entries (Counter of 1 or
                ' more). Each chosen neighbour gains the share in allTroops, the unit's own hex
                ' loses it, and the neighbour is marked as owner 1. These are the shared matrices,
                ' so the change remains for the rest of this call.
                If loopCounter >= 1 And enemySupportedDLM.Counter >= 1 Then
                    For j = 0 To Math.Max(1, loopCounter) - 1
                        i = enemySupportedDLM.Data3(j)
                        loc = ai.game.HandyFunctionsObj.HexNeighbour(dlmX, dlmY, 0, i)

                        If loc.onmap = True AndAlso (loc.x <= Width And loc.y <= Height) Then
                            allTroops.Value(dlmX, dlmY) -= truePower
                            allTroops.Value(loc.x, loc.y) += truePower

                            Owner.Value(loc.x, loc.y) = 1
                        End If
                    Next
                End If
            End If
        End If

        ' When Product is 6 the base Score is rebuilt: a non-artillery attack in the plan gives
        ' 500 to 600 plus a root of the previous Score, and anything else gives a flat 500.
        ' Example: a previous Score of 99 on an offensive front gives 550 + CInt(Sqrt(100)) = 560,
        ' or 600 + CInt(100 ^ 0.66) = 621 when VAR_ZONES_TYPE is 1.
        If DrawMod.TGame.Data.Product = 6 Then
            'Only attack priority if there are already units moving
            attackBool = False
            attackBoolArt = False
            For i = MoveList.Counter To 0 Step -1
                With MoveList.Move(i)
                    If .AttackOn.onmap = True Then
                        If .IsArt = True Then
                            attackBoolArt = True
                        Else
                            attackBool = True
                        End If
                    End If
                End With
            Next

            If attackBool = True Then
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        Score = 600 + CInt((Math.Max(1, Score) + 1) ^ 0.66)
                    Else
                        Score = 550 + CInt(Math.Sqrt(Math.Max(1, Score) + 1))
                    End If
                Else
                    Score = 500 + CInt(Math.Sqrt(Math.Max(1, Score) + 1))
                End If
            ElseIf attackBoolArt = True Then
                Score = 500 'ARTY LIKES to also move and not only attack
            ElseIf MoveList.Counter > -1 Then
                'Units can or only move
                Score = 500
            Else
                Score = 500
            End If
        End If

        ' An empty plan returns early with a very low sentinel score, unless AttackX is -2 (the
        ' generalized score) or a split unit is being simulated; in those cases an empty list is
        ' still scored.
        If MoveList.Counter = -1 And AttackX <> -2 And dlmSplitUnitNr <= -1 Then
            Score = -9999999
            logString = "NO MOVES = NO SCORE"
            Return "NO MOVES = NO SCORE"
        End If

        ' FinalStandAttack sets how many of the later enemy simulations and averaging passes are
        ' skipped, since those are gated on values below 1, 2 or 3.
        FinalStandAttack = 0

        ' On offensive fronts in zone type 1, the tier comes from average strength, unit count
        ' ratio and out-of-supply percent. The tier then loses 1 (floored at 0) and offensive
        ' fronts add 1 back, so tiers 0 and 1 both end at 1, tier 2 stays 2 and tier 3 stays 3.
        ' Example: strength 4.8, ratio 0.8 and 10% out of supply pick tier 2, which ends at 2.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            If ai.VAR_ZONES_TYPE = 1 Then
                If front.AverageStrength >= 5 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 15 Then
                    FinalStandAttack = 3
                ElseIf front.AverageStrength >= 4.66 And front.UnitCountRatio > 0.75 And front.StatAvgPercentageOutOfSupply < 20 Then
                    FinalStandAttack = 2
                ElseIf front.AverageStrength >= 4.33 And front.UnitCountRatio > 0.66 And front.StatAvgPercentageOutOfSupply < 25 Then
                    FinalStandAttack = 1
                ElseIf front.AverageStrength >= 4 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 30 Then
                    FinalStandAttack = 1
                End If
            End If

            FinalStandAttack -= 1
            If 0 > FinalStandAttack Then FinalStandAttack = 0
        End If

        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            FinalStandAttack += 1
        End If

        ' Capped at 3 here; the prognosis-mode and slowEnemyAction adjustments further down can
        ' still raise it to 4 or more.
        If FinalStandAttack > 3 Then FinalStandAttack = 3

        ' EnemyMoveLimit is rebuilt as an enemy reach map. Each enemy unit that is not already the
        ' target of a non-artillery attack in the plan adds, on every hex it can reach, its power
        ' scaled by 100 minus the move cost, never less than 10%. Example: power 200 adds 120 at
        ' cost 40, and 20 at cost 95. If there are no enemy units the field is left as it was,
        ' which is why later reads test EnemyUnitCounter or IsNothing first.
        If EnemyUnitCounter > -1 Then
            EnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)
            For i = 0 To EnemyUnitCounter
                unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(i))
                origX = ai.game.Data.UnitObj(unitNr).X
                origY = ai.game.Data.UnitObj(unitNr).Y

                validFlag = 1

                For j = 0 To MoveList.Counter
                    With MoveList.Move(j)
                        If Not IsNothing(.AttackOn) Then
                            If .AttackOn.onmap = True Then
                                If .IsArt = False Then
                                    If .AttackOn.x = origX And .AttackOn.y = origY Then
                                        validFlag = 0
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next

                If validFlag = 1 Then
                    For realX = 0 To Width
                        For realY = 0 To Height
                            ' Only hexes whose move cost is below 999 count as reachable here.
                            If EnemyMoveCost(i).Value(realX, realY) < 999 Then
                                temp = 100 - EnemyMoveCost(i).Value(realX, realY)
                                If 10 > temp Then
                                    temp = 10
                                End If
                                EnemyMoveLimit.Value(realX, realY) += CInt(ai.game.Data.UnitObj(unitNr).TempUnitPower * temp / 100)
                            End If
                        Next
                    Next
                End If
            Next
            ' The thresholds used against EnemyMoveLimit further down (2, 5, 10, 15, 20, 25, 30)
            ' apply to the values left after Percentify.
            EnemyMoveLimit.Percentify()
        End If

        ' The -2 marker only serves to bypass the empty-plan exit above; from here on the method
        ' treats it as no attack coordinate.
        If AttackX = -2 Then
            AttackX = -1
        End If

        ' enemyDistance is a shared field; it is overwritten from enemyUnitDistance on every call,
        ' and the distance, intercept, protection and entrenchment terms all read it.
        enemyDistance = enemyUnitDistance.Clone

        ' tempMatrix3 is built from Owner through RemoveValuesByMask,
        ' ExpandAndAddValueForAnyRegime and a subtraction of 1. It is read only at the artillery
        ' target hex, where a value above 1 lowers and divides artScore.
        tempMatrix3 = Owner.Clone

        tempMatrix3.RemoveValuesByMask(Owner, 2, -1)
        tempMatrix3.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        tempMatrix3.SetAllValuesSubtractWith(1)

        tempMatrix2 = New AIMatrix(ai, Width, Height, Top, Left)
        tempMatrix2b = New AIMatrix(ai, Width, Height, Top, Left)

        maxAdvance = 0
        SchwerPuntDefUnits = 0
        SchwerPuntAttUnits = 0
        ScoreFriendlyAfterMove = 0
        ScoreFriendlyOutOfArea = 0
        objectiveHexes = New CoordList
        tempscoreFriendlyBeforeMove = 0
        tempOwnScoreCorrected = 0

        doDefaultScore = False

        ' doDefaultScore applies only in zone type 2 to weak defensive fronts, with a strength
        ' limit that tightens as rounds pass: 2.3 in round 1, 2.2 up to round 2, 2.1 up to round
        ' 4, 2.0 up to round 8, and 1.9 in any round. Strength 2.05 qualifies in round 3 but not
        ' in round 5. It damps the distance and hex terms and strengthens the supply terms.
        If ai.VAR_ZONES_TYPE = 2 Then
            If front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.3 And ai.game.Data.Round <= 1 Then
                doDefaultScore = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.2 And ai.game.Data.Round <= 2 Then
                doDefaultScore = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.1 And ai.game.Data.Round <= 4 Then
                doDefaultScore = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2 And ai.game.Data.Round <= 8 Then
                doDefaultScore = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 1.9 Then
                doDefaultScore = True
            End If
        End If

        ' Supply for side 1 is computed from the post-move Owner before any enemy simulation and
        ' kept as initialSupply for the intercept check. tempMatrix2 itself is recomputed several
        ' times below, so each read uses the latest computation.
        Setsupplymatrix(tempMatrix2, Owner, 1, False, 0, -1, True)
        initialSupply = tempMatrix2.Clone

        ' Keeps only moves whose MoveTo lies inside the theater matrix and rebuilds MoveList
        ' without the others. Walking backwards means the indices still to be visited do not move
        ' when a later entry is dropped. The rebuilt list holds the same AIMove objects, not
        ' clones.
        For i = MoveList.Counter To 0 Step -1
            If MoveList.Move(i).MoveTo.onmap = True Then

                unitX = MoveList.Move(i).MoveTo.x
                unitY = MoveList.Move(i).MoveTo.y

                If GetMatrixX(unitX) <= Width And unitY - Top <= Height And unitX >= 0 And unitY >= 0 Then
                    Continue For
                End If

                tempMoveList = New AIMoveList
                For j = 0 To MoveList.Counter
                    If j <> i Then
                        tempMoveList.AddMove(MoveList.Move(j))
                    End If
                Next

                MoveList = tempMoveList
            End If
        Next

        ' fullyArtOnly is cleared by an empty plan or by any non-artillery move seen in the unit
        ' loop below; artAttX and artAttY end as the last artillery attack target in matrix
        ' coordinates.
        fullyArtOnly = True
        artAttX = -1
        artAttY = -1

        If MoveList.Counter = -1 Then
            fullyArtOnly = False
        End If

        ' First unit pass. For every front unit, the destination is finalTo if set, else MoveTo,
        ' else the current hex. A later order for the same unit overrides an earlier one. An
        ' attack-only order leaves the destination at the current hex.
        For i = 0 To front.units.counter

            temp2 = front.units.AIid(i)
            temp = ai.game.HandyFunctionsObj.GetUnitByAIid(temp2)

            unitX = ai.game.Data.UnitObj(temp).X - Left
            unitY = ai.game.Data.UnitObj(temp).Y - Top

            'DEFAULT TO CURRENT LOCATION
            realX2 = unitX
            realY2 = unitY

            tempX2 = unitX
            tempY2 = unitY

            For j = 0 To MoveList.Counter
                With MoveList.Move(j)
                    If .IsArt = False Then
                        fullyArtOnly = False
                    End If

                    If .IsArt = True And .AttackOn.x > 0 Then
                        artAttX = .AttackOn.x - Left
                        artAttY = .AttackOn.y - Top
                    End If

                    If .UnitAIid = temp2 Then
                        If .finalTo.onmap = True Then
                            realX2 = .finalTo.x - Left
                            realY2 = .finalTo.y - Top
                        ElseIf .MoveTo.onmap = True Then
                            realX2 = .MoveTo.x - Left
                            realY2 = .MoveTo.y - Top
                        ElseIf .AttackOn.onmap = True Then
                            tempX2 = .AttackOn.x - Left
                            tempY2 = .AttackOn.y - Top
                        End If
                    End If
                End With
            Next

            ' Destinations with a negative matrix coordinate fall back to the current hex, so the
            ' matrix reads below never use a negative index from this source.
            If realX2 = -1 Then
                realX2 = unitX
                realY2 = unitY
            End If

            If realX2 <= -1 Then
                realX2 = unitX
                realY2 = unitY
            End If
            If realY2 <= -1 Then
                realX2 = unitX
                realY2 = unitY
            End If

            ' Only units whose current hex is within the 25 percent supply range of tempMatrix2
            ' take part in the distance sums.
            If tempMatrix2.Value(unitX, unitY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then

                ' Both distances get penalties for a low Advance value and for lying outside the
                ' front's attack area, and the destination's penalties are the larger ones. Each
                ' is then capped at the other plus 15. Example: before 4 with Advance 0 becomes 4
                ' + 20 + 10 = 34; after 2 in a good hex stays 2; the cap cuts 34 to 17, so this
                ' unit's advance is 15.
                tempDistance = enemyDistance.Value(unitX, unitY)
                tempDistanceV2 = enemyDistance.Value(realX2, realY2)

                If Advance.Value(unitX, unitY) < 1 Then
                    tempDistance += 20
                End If
                If Advance.Value(realX2, realY2) < 1 Then
                    tempDistanceV2 += 30
                End If

                If Advance.Value(unitX, unitY) < 3 Then
                    tempDistance += 10
                End If
                If Advance.Value(realX2, realY2) < 3 Then
                    tempDistanceV2 += 20
                End If

                If FrontAreaForAttack.Value(unitX, unitY) <> front.FrontID Then
                    tempDistance += 15
                End If

                If FrontAreaForAttack.Value(realX2, realY2) <> front.FrontID Then
                    tempDistanceV2 += 25
                End If

                If tempDistance > tempDistanceV2 + 15 Then
                    tempDistance = tempDistanceV2 + 15
                End If
                If tempDistanceV2 > tempDistance + 15 Then
                    tempDistanceV2 = tempDistance + 15
                End If

                If doDefaultScore = False Or enemyDistance.Value(unitX, unitY) >= 3 Or front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    'hindrance is hindrance, being there doesn't improve enemy hindrance
                    If Not (unitX = realX2 And unitY = realY2) Then

                        ' maxAdvance keeps the largest single-unit gain in clamped distance; after
                        ' the cap above it never exceeds 15.
                        temp3 = tempDistance - tempDistanceV2

                        If temp3 > maxAdvance Then
                            maxAdvance = temp3
                        End If

                        ' Each moved unit adds (1 + distance) * 100 before and after, so 17 and 2
                        ' contribute 1800 and 300. On FrontType 3 both are scaled by (100 -
                        ' Advance) percent at the respective hex.
                        If front.FrontType = 3 Then
                            tempscoreFriendlyBeforeMove += CInt((1 + tempDistance) * 100 * Math.Max(0, 100 - Advance.Value(unitX, unitY)) / 100)
                            tempOwnScoreCorrected += CInt((1 + tempDistanceV2) * 100 * Math.Max(0, 100 - Advance.Value(realX2, realY2)) / 100)
                        Else
                            tempscoreFriendlyBeforeMove += (1 + tempDistance) * 100
                            tempOwnScoreCorrected += (1 + tempDistanceV2) * 100
                        End If
                    End If
                End If

                ' Strong defensive fronts add a further distance * 100 for every unit that passed
                ' the supply test, moved or not, so a unit that stays adds equally to both sums.
                If front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength >= 2.75 Then
                    tempscoreFriendlyBeforeMove += tempDistance * 100
                    tempOwnScoreCorrected += tempDistanceV2 * 100
                End If

            End If
        Next

        ' finalOrigEnemyUnits counts the enemy units standing on enemy hexes of this front's area
        ' (UnitCounter + 1 per hex) and is compared with initOrigEnemyUnits further down.
        ' sumFriendlyStrength is the own troop weight in the area before any enemy reply.
        finalOrigEnemyUnits = 0
        sumFriendlyStrength = 0

        For realX = 0 To Width
            For realY = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(realX), Top + realY).UnitCounter > -1 Then
                    If FrontArea.Value(realX, realY) = front.FrontID And Owner.Value(realX, realY) = 2 Then
                        finalOrigEnemyUnits += ai.game.Data.MapObj(0).HexObj(GetRealX(realX), Top + realY).UnitCounter + 1
                    End If
                End If
                If FrontArea.Value(realX, realY) = front.FrontID And Owner.Value(realX, realY) = 1 Then
                    sumFriendlyStrength += allTroops.Value(realX, realY)
                End If
            Next
        Next

        ' Ratios 5 and 6 are taken straight after the plan, before any enemy simulation, and are
        ' later compared with initEncRatio5 and initEncRatio6.
        finalEncRatio5 = GetTroopsRatioOutOfSupply(tempMatrix2, allTroops, Owner, 1)
        finalEncRatio6 = GetTroopsFrontRatioOutOfSupply(tempMatrix2, allTroops, Owner, 1)

        ' tempMatrix (owner) and weight2a (troop weight) are the working copies that the enemy
        ' simulations and averaging passes change; Owner and allTroops stay as the post-plan
        ' baseline.
        tempMatrix = Owner.Clone
        weight2a = allTroops.Clone

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            If ai.game.Data.RuleVar(455) > 0 Then
                If tookNonFriendlyHex = True Then
                    ResetOwner(tempMatrix, weight2a, False)
                End If
            End If
        End If

        ' For a plan made only of artillery with a target, weights are first averaged around the
        ' target. artScore is then built from the target stack's power-weighted average
        ' entrenchment (temp3), its HQ count (temp2), its stack points (temp) and tempMatrix3 at
        ' the target (temp5).
        If fullyArtOnly And artAttX > 0 And artAttY > 0 Then

            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, True, 1, 3, -1, -1, False, artAttX, artAttY, False)

            'GET EFFECTIVENESS FACTOR
            temp = DrawMod.TGame.HandyFunctionsObj.GetHexStackPts(artAttX + Left, artAttY + Top, 0)
            temp2 = 0
            temp3 = 0
            temp4 = 0
            artScore = 0
            For i = 0 To DrawMod.TGame.Data.MapObj(0).HexObj(artAttX + Left, artAttY + Top).UnitCounter
                j = DrawMod.TGame.Data.MapObj(0).HexObj(artAttX + Left, artAttY + Top).UnitList(i)

                If DrawMod.TGame.Data.UnitObj(j).IsHQ = True Then
                    temp2 += 1
                End If

                temp3 += DrawMod.TGame.HandyFunctionsObj.GetAverageEntrench(j) * DrawMod.TGame.Data.UnitObj(j).TempUnitPowerAbs

                temp4 += DrawMod.TGame.Data.UnitObj(j).TempUnitPowerAbs
            Next

            temp5 = tempMatrix3.Value(artAttX, artAttY)
            temp3 = CInt(temp3 / temp4)

            ' Lightly entrenched targets score highest (150 below 25). Above 100, the score rises
            ' again only when temp5 is at most 1; otherwise it is 25. The result is divided by
            ' temp5, floored at 1. Example: entrenchment 120 gives 75 with temp5 of 1, but CInt(25
            ' / 3) = 8 with temp5 of 3.
            If temp3 < 25 Then
                artScore = 150
            ElseIf temp3 < 50 Then
                artScore = 75
            ElseIf temp3 < 100 Then
                artScore = 50
            ElseIf temp3 < 150 And temp5 <= 1 Then
                artScore = 75
            ElseIf temp3 < 200 And temp5 <= 1 Then
                artScore = 100
            ElseIf temp5 <= 1 Then
                artScore = 125
            Else
                artScore = 25
            End If

            artScore = CInt(artScore / Math.Max(1, temp5))

            ' The multipliers stack: one HQ triples, two or more multiply by 6, and the
            ' stack-point steps above 100, 200, 300 and 400 each multiply again. Example: 75 with
            ' one HQ and 250 stack points gives 225, then CInt(337.5) = 338, then 1014.
            If temp2 > 0 Then
                artScore *= 3
            End If
            If temp2 > 1 Then
                artScore *= 2
            End If
            If temp > 100 Then
                artScore = CInt(artScore * 1.5)
            End If
            If temp > 200 Then
                artScore = CInt(artScore * 3)
            End If
            If temp > 300 Then
                artScore *= 6
            End If
            If temp > 400 Then
                artScore *= 10
            End If

            ' Each move scales artScore by its unit's GetArtPercent in turn, so the factors
            ' compound: two units at 50 leave a quarter.
            For i = 0 To MoveList.Counter
                j = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                temp5 = DrawMod.TGame.HandyFunctionsObj.GetArtPercent(j, False)
                artScore = CInt(artScore * temp5 / 100)
            Next

            Score += artScore
        End If

        ' Lower FinalStandAttack values run more of these gated
        ' AverageAndDivideValuesForSameRegime passes on weight2a; the same gating pattern recurs
        ' before each group of GetEnemyMove calls.
        If FinalStandAttack < 3 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 3, True, -1, -1, False)
        End If

        If FinalStandAttack < 2 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 2, True, -1, -1, False)
        End If

        ' startHexes is the front-area hex count before any enemy reply; it carries weight 8 in
        ' the finalHexes blend.
        startHexes = GetInitialFrontAreaHexes(weight2a, tempMatrix, 1, Nothing)

        ' doubleCheck comes from front.Strength of 3.9 or more, retreatDoOwnCheck from an average
        ' strength of 4.55 or more. A supply source, a high VP share or a unit count ratio above
        ' 1.66 clears them. Further down they raise the enemy-supply and distance multipliers and
        ' skip some of the GetEnemyMove calls.
        doubleCheck = False
        retreatDoOwnCheck = False
        If front.Strength >= 3.9 Then
            doubleCheck = True
        End If

        If front.AverageStrength >= 4.55 Then
            retreatDoOwnCheck = True
        End If

        If front.hasSupplySource = True Or front.vpScoreAveragePercent >= 66 Then
            doubleCheck = False
            retreatDoOwnCheck = False
        ElseIf front.vpScoreAveragePercent >= 50 Then
            retreatDoOwnCheck = False
        End If

        If front.UnitCountRatio > 1.66 Then
            doubleCheck = False
            retreatDoOwnCheck = False
        ElseIf front.UnitCountRatio > 2.5 Then
            retreatDoOwnCheck = False
        End If

        ' The prognosis mode shifts FinalStandAttack: 1 or more adds 1, and 2 or more adds
        ' another, each only while the value is below 4. Negative modes subtract and clear the
        ' check flags. Example: 3 with mode 2 becomes 4 and then stops, which skips every gated
        ' pass.
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 And FinalStandAttack < 4 Then
            FinalStandAttack += 1
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 2 And FinalStandAttack < 4 Then
            FinalStandAttack += 1
        End If

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= -1 And FinalStandAttack > 0 Then
            FinalStandAttack -= 1
            retreatDoOwnCheck = False
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = -2 And FinalStandAttack > 0 Then
            FinalStandAttack -= 1
            doubleCheck = False
        End If

        ' The raise for slowEnemyAction is undone just before the late simulations, so it only
        ' affects the passes in between; slowEnemyAction also skips the two GetEnemyMove calls
        ' that follow.
        If slowEnemyAction = True Then
            FinalStandAttack += 1
        End If

        If slowEnemyAction = False Then
            Call GetEnemyMove(3, True, tempMatrix, weight2a, 1, False, False, False, 1)
        End If
        If FinalStandAttack < 3 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 3, True, -1, -1, False)
        End If

        If slowEnemyAction = False Then
            Call GetEnemyMove(40, True, tempMatrix, weight2a, 1, False, False, False, 1)
        End If

        ' Mid-stage snapshot, taken only when ProdBonus is 100 or more: supply for both sides,
        ' out-of-supply ratios encRat to encRat4, and the hex counts midHexes and midHexesTot.
        ' Otherwise these keep their zero start until they are replaced from the next snapshot.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso tookNonFriendlyHex = True Then
                ResetOwner(tempMatrix, weight2a, False)
            End If

            Setsupplymatrix(tempMatrix2, tempMatrix, 1, False, 0, -1, True)

            encRat = GetTroopsRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)
            encRat2 = GetTroopsFrontRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)

            midHexes = GetInitialFrontAreaHexes(weight2a, tempMatrix, 1, Nothing)
            midHexesTot = GetInitialHexes(weight2a, tempMatrix, 1, Nothing)

            Setsupplymatrix(tempMatrix2b, tempMatrix, 2, False, 0, -1, True)

            ' The enemy-side ratios are computed against troopsstrength, while the own-side ratios
            ' use allTroops.
            encRat3 = GetTroopsRatioOutOfSupply(tempMatrix2b, troopsstrength, tempMatrix, 2)
            encRat4 = GetTroopsFrontRatioOutOfSupply(tempMatrix2b, troopsstrength, tempMatrix, 2)
        End If

        If fullyArtOnly And artAttX > 0 And artAttY > 0 Then
            'soften the weights
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, True, 1, 1, -1, -1, False, artAttX, artAttY, False)
        End If

        weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 1, 10, -1, -1, True, -1, -1, False)

        If FinalStandAttack < 2 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 2, True, -1, -1, False)
        End If

        If FinalStandAttack < 1 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 1, True, -1, -1, False)
        End If

        If FinalStandAttack < 3 Then
            'First assume least effective move by enemy and create likely front
            GetEnemyMove(10, True, tempMatrix, weight2a, 1, False, False, False, 1)

            If doubleCheck = False Then
                GetEnemyMove(4, True, tempMatrix, weight2a, 1, True, True, True, 1)
            End If
        End If

        weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 1, 10, -1, -1, True, -1, -1, False)

        If slowEnemyAction = True Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 1, 6, -1, -1, True, -1, -1, False)
        End If

        If FinalStandAttack < 3 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 4, True, -1, -1, False)
        End If
        If FinalStandAttack < 2 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 3, True, -1, -1, False)
        End If
        If FinalStandAttack < 1 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 2, True, -1, -1, False)
        End If

        If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 AndAlso tookNonFriendlyHex = True Then
            ResetOwner(tempMatrix, weight2a, False)
        End If

        ' Second unit pass, feeding the sand ratio. A destination inside the front area that is
        ' supplied and owned counts the unit's full power as kept. Otherwise the power counts as
        ' out of area: a tenth for offensive attack-area hexes, 0.66 or a half in the extra-defend
        ' area, and the full power anywhere else.
        For i = 0 To front.units.counter

            temp2 = front.units.AIid(i)
            temp = ai.game.HandyFunctionsObj.GetUnitByAIid(temp2)

            unitX = ai.game.Data.UnitObj(temp).X - Left
            unitY = ai.game.Data.UnitObj(temp).Y - Top

            'DEFAULT TO CURRENT LOCATION
            realX2 = unitX
            realY2 = unitY

            tempX2 = unitX
            tempY2 = unitY

            For j = 0 To MoveList.Counter
                With MoveList.Move(j)
                    If .UnitAIid = temp2 Then
                        If .finalTo.onmap = True Then
                            realX2 = .finalTo.x - Left
                            realY2 = .finalTo.y - Top
                        ElseIf .MoveTo.onmap = True Then
                            realX2 = .MoveTo.x - Left
                            realY2 = .MoveTo.y - Top
                        ElseIf .AttackOn.onmap = True Then
                            tempX2 = .AttackOn.x - Left
                            tempY2 = .AttackOn.y - Top
                        End If
                    End If
                End With
            Next

            If realX2 = -1 Then
                realX2 = unitX
                realY2 = unitY
            End If

            If FrontArea.Value(realX2, realY2) = front.FrontID And tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE And Owner.Value(realX2, realY2) = 1 Then
                ScoreFriendlyAfterMove += DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs
            ElseIf FrontAreaForAttack.Value(realX2, realY2) = front.FrontID And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                ScoreFriendlyOutOfArea += CInt(DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs / 10)
            ElseIf frontAreaForExtraDefend.Value(realX2, realY2) = front.FrontID Then
                'not too bad, it is defensible for further action
                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                    ScoreFriendlyOutOfArea += CInt(DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs * 0.66)
                Else
                    ScoreFriendlyOutOfArea += CInt(DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs / 2)
                End If
            Else
                'it's entirely lost!
                ScoreFriendlyOutOfArea += DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs
            End If

            ' For units that are not TempTopUnit, front objectives within a 5 by 5 square around
            ' the destination add the unit's power divided by (distance + 1) ^ 4: distance 0 keeps
            ' all of it, 1 a sixteenth and 2 an eighty-first. Objectives with data1 of 0 count
            ' only on the destination hex itself.
            tempX2 = realX2
            tempY2 = realY2

            If DrawMod.TGame.Data.UnitObj(temp).TempTopUnit = False Then

                For realX2 = tempX2 - 2 To tempX2 + 2
                    For realY2 = tempY2 - 2 To tempY2 + 2
                        If realX2 >= 0 And realY2 >= 0 And realX2 <= Width And realY2 <= Height Then
                            If ai.frontMatrix.Value(realX2 + Left, realY2 + Top) = front.FrontID And tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE And Owner.Value(realX2, realY2) = 1 Then
                                For j = 0 To front.objectiveCounter
                                    If ((front.objective(j).data1 = 0 And realX2 = tempX2 And realY2 = tempY2) Or front.objective(j).data1 = 1) AndAlso front.objective(j).x = realX2 + Left AndAlso front.objective(j).y = realY2 + Top Then

                                        distWeight = DrawMod.TGame.HandyFunctionsObj.Distance(realX2, realY2, 0, tempX2, tempY2, 0, 9999) + 1
                                        distWeight = distWeight * distWeight * distWeight * distWeight

                                        If distWeight < 1 Then
                                            distWeight = 1
                                        End If

                                        ' objectiveHexes accumulates per hex: data1 sums the
                                        ' weighted power and data2 keeps the largest objective
                                        ' data1 seen, which the sand scoring reads later.
                                        temp3 = objectiveHexes.FindSlot(realX2 + Left, realY2 + Top, 0)
                                        If temp3 = -1 Then
                                            objectiveHexes.AddCoord(realX2 + Left, realY2 + Top, 0, CInt(DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs / distWeight), front.objective(j).data1)
                                        Else
                                            objectiveHexes.coord(temp3).data1 += CInt(DrawMod.TGame.Data.UnitObj(temp).TempUnitPowerAbs / distWeight)
                                            objectiveHexes.coord(temp3).data2 = Math.Max(objectiveHexes.coord(temp3).data2, front.objective(j).data1)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next

            End If

        Next

        ' Objectives with data1 below 1 that no unit reached are added with weight 0. They raise
        ' objectiveHexes.counter, which divides the sand shares, but score nothing, since sand
        ' scoring requires data1 above 0.
        For j = 0 To front.objectiveCounter
            If front.objective(j).data1 < 1 Then
                temp3 = objectiveHexes.FindSlot(front.objective(j).x, front.objective(j).y, 0)
                If temp3 = -1 Then
                    objectiveHexes.AddCoord(front.objective(j).x, front.objective(j).y, 0, 0, front.objective(j).data1)
                End If
            End If
        Next

        ' On defensive fronts, objectives that the enemy barely reaches (BaseEnemyMoveLimit below
        ' 2) are dropped; objectives outside the matrix are kept.
        If front.Stance = DC2Enumerations.FrontStance.Defensive And EnemyUnitCounter > -1 Then
            For j = objectiveHexes.counter To 0 Step -1
                temp = objectiveHexes.coord(j).x - Left
                temp2 = objectiveHexes.coord(j).y - Top

                If temp >= 0 And temp2 >= 0 And temp <= Width And temp2 <= Height Then
                    If BaseEnemyMoveLimit.Value(temp, temp2) < 2 Then
                        objectiveHexes.RemoveCoord(j)
                    End If
                End If
            Next
        End If

        'Addition for checking valid encirclement
        Setsupplymatrix(tempMatrix2, tempMatrix, 1, False, 0, -1, True)
        ' Second snapshot, after the early enemy simulations. When ProdBonus is below 100 it also
        ' stands in for the mid-stage snapshot that was skipped above.
        encRat7 = GetTroopsRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)
        encRat8 = GetTroopsFrontRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)

        initHexes2 = GetInitialFrontAreaHexes(weight2a, tempMatrix, 1, Nothing)
        initHexesTot2 = GetInitialHexes(weight2a, tempMatrix, 1, Nothing)

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            encRat = encRat7
            encRat2 = encRat8
            midHexes = initHexes2
            midHexesTot = initHexesTot2
        End If

        ' FriendlySupplyAfterEnemyMove is refreshed only when Stance equals 1, from this snapshot,
        ' before the late simulations run.
        If front.Stance = 1 Then
            FriendlySupplyAfterEnemyMove = tempMatrix2.Clone
        End If

        If slowEnemyAction = True Then
            FinalStandAttack -= 1
        End If

        ' Late enemy simulations, at reduced weights of 0.66 and 0.5. FinalStandAttack below 1
        ' runs up to four further calls, below 2 up to two, below 3 one; the three latter groups
        ' also require ProdBonus above 0.
        If FinalStandAttack < 2 Then
            If doubleCheck = False Then
                Call GetEnemyMove(3, True, tempMatrix, weight2a, 1, False, False, False, 0.66)
            End If

            Call GetEnemyMove(4, True, tempMatrix, weight2a, 1, True, False, False, 0.66)
        End If

        weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 1, 5, -1, -1, True, -1, -1, False)

        If FinalStandAttack < 2 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 12, -1, 3, True, -1, -1, False)
        End If

        If FinalStandAttack < 1 Then
            weight2a = weight2a.AverageAndDivideValuesForSameRegime(1, tempMatrix, False, 2, 6, -1, 2, True, -1, -1, False)
        End If

        If FinalStandAttack < 1 Then
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                Call GetEnemyMove(25, True, tempMatrix, weight2a, 1, False, False, False, 0.5)

                If doubleCheck = False Then
                    Call GetEnemyMove(30, True, tempMatrix, weight2a, 1, True, False, False, 0.5)
                End If

                If doubleCheck = False Then
                    Call GetEnemyMove(35, True, tempMatrix, weight2a, 1, False, False, False, 0.5)
                End If
                If retreatDoOwnCheck = False Then
                    Call GetEnemyMove(40, True, tempMatrix, weight2a, 1, True, False, False, 0.5)
                End If
            End If
        ElseIf FinalStandAttack < 2 Then
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                Call GetEnemyMove(25, True, tempMatrix, weight2a, 1, False, False, False, 1)

                If doubleCheck = False Then
                    Call GetEnemyMove(35, True, tempMatrix, weight2a, 1, False, False, False, 0.5)
                End If
            End If
        ElseIf FinalStandAttack < 3 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
            Call GetEnemyMove(25, True, tempMatrix, weight2a, 1, False, False, False, 0.5)
        End If

        'Find hexes not used which are close around the war zone, if there is a pool of forces
        For realX = 0 To Width
            For realY = 0 To Height
                ' Pool spill: an enemy-held hex that survived the simulation, with expanded
                ' troops, takes over an adjacent own hex when it outnumbers it by a factor of 4, 8
                ' or 12, depending on FriendlyBottleneckIdealOwnFrontOnly there. Example: 900
                ' against 100 with a bottleneck of 50 exceeds 8 times 100, so the hex flips. Both
                ' hexes then get half of the enemy weight and troops, so the same enemy hex is
                ' weaker for the next neighbour it checks.
                If Owner.Value(realX, realY) = 2 And troopsExpanded.Value(realX, realY) > 0 And tempMatrix.Value(realX, realY) = 2 Then
                    For udr = 0 To 5
                        loc = ai.TempHexNeighbour(realX, realY, udr)
                        If loc.onmap = True AndAlso (loc.x >= 0 And loc.y >= 0 And loc.x <= Width And loc.y <= Height) Then

                            If FriendlyBottleneckIdealOwnFrontOnly.Value(loc.x, loc.y) > 75 Then
                                If Owner.Value(loc.x, loc.y) = 1 And tempMatrix.Value(loc.x, loc.y) = 1 Then
                                    If troopsExpanded.Value(realX, realY) > troopsExpanded.Value(loc.x, loc.y) * 4 Then
                                        tempMatrix.Value(loc.x, loc.y) = 2
                                        weight2a.Value(loc.x, loc.y) += CInt(weight2a.Value(realX, realY) / 2)
                                        weight2a.Value(realX, realY) = CInt(weight2a.Value(realX, realY) / 2)
                                        troopsExpanded.Value(loc.x, loc.y) = CInt(troopsExpanded.Value(realX, realY) / 2)
                                        troopsExpanded.Value(realX, realY) = CInt(troopsExpanded.Value(realX, realY) / 2)
                                    End If
                                End If
                            ElseIf FriendlyBottleneckIdealOwnFrontOnly.Value(loc.x, loc.y) > 32 Then
                                If Owner.Value(loc.x, loc.y) = 1 And tempMatrix.Value(loc.x, loc.y) = 1 Then
                                    If troopsExpanded.Value(realX, realY) > troopsExpanded.Value(loc.x, loc.y) * 8 Then
                                        tempMatrix.Value(loc.x, loc.y) = 2
                                        weight2a.Value(loc.x, loc.y) += CInt(weight2a.Value(realX, realY) / 2)
                                        weight2a.Value(realX, realY) = CInt(weight2a.Value(realX, realY) / 2)
                                        troopsExpanded.Value(loc.x, loc.y) = CInt(troopsExpanded.Value(realX, realY) / 2)
                                        troopsExpanded.Value(realX, realY) = CInt(troopsExpanded.Value(realX, realY) / 2)
                                    End If
                                End If
                            ElseIf (Owner.Value(loc.x, loc.y) = 1 And tempMatrix.Value(loc.x, loc.y) = 1) AndAlso troopsExpanded.Value(realX, realY) > troopsExpanded.Value(loc.x, loc.y) * 12 Then
                                tempMatrix.Value(loc.x, loc.y) = 2
                                weight2a.Value(loc.x, loc.y) += CInt(weight2a.Value(realX, realY) / 2)
                                weight2a.Value(realX, realY) = CInt(weight2a.Value(realX, realY) / 2)
                                troopsExpanded.Value(loc.x, loc.y) = CInt(troopsExpanded.Value(realX, realY) / 2)
                                troopsExpanded.Value(realX, realY) = CInt(troopsExpanded.Value(realX, realY) / 2)
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' This ResetOwner call depends only on tookNonFriendlyHex, not on ProdBonus or
        ' RuleVar(455) as the earlier ones do.
        If tookNonFriendlyHex = True Then
            ResetOwner(tempMatrix, weight2a, False)
        End If

        ' Final supply for both sides, from the fully simulated owner matrix.
        Setsupplymatrix(tempMatrix2, tempMatrix, 1, False, 0, -1, True)
        Setsupplymatrix(tempMatrix2b, tempMatrix, 2, False, 0, -1, True)

        finalEncRatio1 = GetTroopsRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)
        finalEncRatio2 = GetTroopsFrontRatioOutOfSupply(tempMatrix2, allTroops, tempMatrix, 1)

        ' The own-side ratios are blends of three stages. At ProdBonus 100 or more the weights are
        ' 3, 2 and 1 over 6: mid 0.1, early 0.2 and final 0.4 give 0.183. Below 100 the mid stage
        ' equals the early one, so that stage gets two thirds of the weight.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            finalEncRatio1 = (encRat * 3 + encRat7 * 2 + finalEncRatio1) / 6
            finalEncRatio2 = (encRat2 * 3 + encRat8 * 2 + finalEncRatio2) / 6
        Else
            finalEncRatio1 = (encRat * 2 + encRat7 * 2 + finalEncRatio1 * 2) / 6
            finalEncRatio2 = (encRat2 * 2 + encRat8 * 2 + finalEncRatio2 * 2) / 6
        End If

        finalEncRatio3 = GetTroopsRatioOutOfSupply(tempMatrix2b, troopsstrength, tempMatrix, 2)
        finalEncRatio4 = GetTroopsFrontRatioOutOfSupply(tempMatrix2b, troopsstrength, tempMatrix, 2)

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            encRat3 = finalEncRatio3
            encRat4 = finalEncRatio4
        End If

        ' The enemy-side ratios take the larger of the mid value and (3 * mid + final) / 5: mid
        ' 0.2 and final 0.5 give 0.22. Below ProdBonus 100 the mid value equals the final one.
        finalEncRatio3 = Math.Max(encRat3, (encRat3 * 3 + finalEncRatio3) / 5)
        finalEncRatio4 = Math.Max(encRat4, (encRat4 * 3 + finalEncRatio4) / 5)

        finalHexes = GetInitialFrontAreaHexes(weight2a, tempMatrix, 1, Nothing)
        finalHexesTot = GetInitialHexes(weight2a, tempMatrix, 1, Nothing)

        finalHexes2 = finalHexes

        ' On FrontType 1 with ProdBonus of 100 or more, a further simulation on copies
        ' (tempMatrix6, weight2a2) gives finalHexes2, the hexes still held after a more expansive
        ' enemy reply. The main matrices are left untouched by it.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 And front.FrontType = 1 Then

            weight2a2 = weight2a.Clone
            tempMatrix6 = tempMatrix.Clone

            ' With added fictive power, three rounds each add weight to enemy hexes in the front's
            ' extended, defend or attack areas: addedFictivePower / FrontHexes / 5 per hex
            ' (without the / 5 when defensive), half of it flat and the rest scaled by
            ' EnemyMoveLimit percent. Example: 5000 over 50 hexes gives 20; at a reach of 50 a hex
            ' gains 10 + 10.
            If front.addedFictivePower > 0 Then
                For j = 1 To 3
                    fictiveWeight = CInt(front.addedFictivePower / front.FrontHexes / 5)
                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                        fictiveWeight = CInt(front.addedFictivePower / front.FrontHexes)
                    End If
                    For realX = 0 To Width
                        For realY = 0 To Height
                            If (ai.extendedMatrix.Value(realX + Left, realY + Top) = front.FrontID Or frontAreaForExtraDefend.Value(realX, realY) = front.FrontID Or FrontAreaForAttack.Value(realX, realY) = front.FrontID) AndAlso tempMatrix6.Value(realX, realY) = 2 Then
                                If Not IsNothing(EnemyMoveLimit) Then
                                    If EnemyMoveLimit.Value(realX, realY) > 0 Then
                                        weight2a2.Value(realX, realY) += CInt(fictiveWeight * EnemyMoveLimit.Value(realX, realY) / 100)
                                    End If
                                End If
                                weight2a2.Value(realX, realY) += CInt(fictiveWeight * 0.5)
                            End If
                        Next
                    Next

                    Call GetEnemyMove(3, False, tempMatrix6, weight2a2, 1, False, True, True, 0.25)
                Next
            Else
                weight2a2 = weight2a2.AverageValuesForAnyRegimeWithSpecificMask(3, tempMatrix6, 2, False, False)

                weight2a2 = weight2a2.AverageValuesForAnyRegimeWithSpecificMask(1, tempMatrix6, 1, False, False)
                Call GetEnemyMove(3, True, tempMatrix6, weight2a2, 1, False, True, False, 0.25)

                weight2a2 = weight2a2.AverageValuesForAnyRegimeWithSpecificMask(1, tempMatrix6, 1, False, False)
                Call GetEnemyMove(7, True, tempMatrix6, weight2a2, 1, False, True, False, 0.25)

                Call GetEnemyMove(2, False, tempMatrix6, weight2a2, 1, False, True, False, 0.25)

                weight2a2 = weight2a2.AverageValuesForAnyRegimeWithSpecificMask(4, tempMatrix6, 2, False, False)

                Call GetEnemyMove(3, False, tempMatrix6, weight2a2, 1, False, True, False, 0.25)

                weight2a2 = weight2a2.AverageValuesForAnyRegimeWithSpecificMask(5, tempMatrix6, 2, False, False)
                Call GetEnemyMove(8, False, tempMatrix6, weight2a2, 1, False, True, False, 0.25)
            End If

            ' ResetOwner is applied to the copies unconditionally in this branch, unlike the gated
            ' calls on tempMatrix.
            Call ResetOwner(tempMatrix6, weight2a2, False)

            finalHexes2 = GetInitialFrontAreaHexes(weight2a2, tempMatrix6, 1, Nothing)
        End If

        ' hexDiff is how many more hexes the expansive reply takes. It is scaled by stance and
        ' unit ratio and subtracted again from finalHexes2; a negative difference is shrunk first.
        ' Example: defensive, 40 against 30 with ratio 0.8 gives 20, so finalHexes2 becomes 10.
        ' The blend with 40 for each other stage is then (320 + 160 + 80 + 40 + 50) / 20 = 32.5,
        ' and CInt rounds it to 32.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 And finalHexes2 <> finalHexes And finalHexes > 0 Then
            hexDiff = finalHexes - finalHexes2

            'First check for superior situation AFTER expansive move
            If front.Stance = DC2Enumerations.FrontStance.Defensive Then

                If front.UnitCountRatio < 0.43F Then
                    'keep as it is
                ElseIf front.UnitCountRatio < 0.7F Then
                    hexDiff = CInt(hexDiff * 1.5)
                ElseIf front.UnitCountRatio < 1 Then
                    hexDiff *= 2
                Else
                    hexDiff *= 3
                End If

                If hexDiff < 0 Then
                    hexDiff = CInt(hexDiff / 6)
                End If

            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Or front.Stance = DC2Enumerations.FrontStance.Sandbag Then

                If front.UnitCountRatio < 0.43F Then
                    hexDiff = CInt(hexDiff / 3)
                ElseIf front.UnitCountRatio < 0.7F Then
                    hexDiff = CInt(hexDiff / 2)
                ElseIf front.UnitCountRatio < 1 Then
                    hexDiff = CInt(hexDiff / 1.5)
                End If

                If hexDiff < 0 Then
                    hexDiff = CInt(hexDiff / 2)
                End If

            End If

            finalHexes2 -= hexDiff

            If 0 > finalHexes2 Then
                finalHexes2 = 0
            End If

            If front.Stance = DC2Enumerations.FrontStance.Defensive And front.sandUsage = True Then
                finalHexes = CInt((startHexes * 8 + midHexes * 4 + initHexes2 * 2 + finalHexes + finalHexes2 * 10) / 25)
            Else
                finalHexes = CInt((startHexes * 8 + midHexes * 4 + initHexes2 * 2 + finalHexes + finalHexes2 * 5) / 20)
            End If

            finalHexesTot = CInt((midHexesTot * 4 + initHexesTot2 * 2 + finalHexesTot) / 7)
        Else
            ' Without the expansive check, finalHexes blends the stages with weights 8, 4, 2 and
            ' 1: 40, 38, 36 and 30 give 574 / 15, which rounds to 38.
            finalHexes = CInt((startHexes * 8 + midHexes * 4 + initHexes2 * 2 + finalHexes) / 15)

            finalHexesTot = CInt((midHexesTot * 4 + initHexesTot2 * 2 + finalHexesTot) / 7)
        End If

        'Schwerpunkt
        For i = 0 To front.units.counter

            ' Schwerpunkt pass. For moved TopUnit units, or any moved unit on a strong offensive
            ' front, SchwerPuntAttUnits sums schwerpunktMatrix at the origin and
            ' SchwerPuntDefUnits at the destination. The destination counts only when supplied or
            ' when retreatDoOwnCheck is set, and both sides are limited to the front area when
            ' objectives exist.
            temp2 = front.units.AIid(i)
            temp = ai.game.HandyFunctionsObj.GetUnitByAIid(temp2)

            unitX = ai.game.Data.UnitObj(temp).X - Left
            unitY = ai.game.Data.UnitObj(temp).Y - Top

            'DEFAULT TO CURRENT LOCATION
            realX2 = unitX
            realY2 = unitY

            tempX2 = unitX
            tempY2 = unitY

            For j = 0 To MoveList.Counter
                With MoveList.Move(j)
                    If .UnitAIid = temp2 Then
                        If .finalTo.onmap = True Then
                            realX2 = .finalTo.x - Left
                            realY2 = .finalTo.y - Top
                        ElseIf .MoveTo.onmap = True Then
                            realX2 = .MoveTo.x - Left
                            realY2 = .MoveTo.y - Top
                        ElseIf .AttackOn.onmap = True Then
                            tempX2 = .AttackOn.x - Left
                            tempY2 = .AttackOn.y - Top
                        End If
                    End If
                End With
            Next

            If doDefaultScore = False Or enemyDistance.Value(unitX, unitY) >= 3 Then
                If Not (unitX = realX2 And unitY = realY2) Then
                    If ai.game.Data.UnitObj(temp).TempTopUnit = True Or (front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4) Then

                        If front.objectiveCounter < 0 Or FrontArea.Value(unitX, unitY) = front.FrontID Then
                            SchwerPuntAttUnits += Math.Max(0, schwerpunktMatrix.Value(unitX, unitY))
                        End If

                        If (tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or retreatDoOwnCheck) AndAlso (front.objectiveCounter < 0 Or FrontArea.Value(realX2, realY2) = front.FrontID) Then
                            SchwerPuntDefUnits += Math.Max(0, schwerpunktMatrix.Value(realX2, realY2))
                        End If
                    End If
                End If
            ElseIf Not (unitX = tempX2 And unitY = tempY2) AndAlso (ai.game.Data.UnitObj(temp).TempTopUnit = True Or (front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4)) Then

                If front.objectiveCounter < 0 Or FrontArea.Value(unitX, unitY) = front.FrontID Then
                    SchwerPuntAttUnits += Math.Max(0, schwerpunktMatrix.Value(unitX, unitY))
                End If

                If (tempMatrix2.Value(tempX2, tempY2) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or retreatDoOwnCheck) AndAlso (front.objectiveCounter < 0 Or FrontArea.Value(tempX2, tempY2) = front.FrontID) Then
                    SchwerPuntDefUnits += Math.Max(0, schwerpunktMatrix.Value(tempX2, tempY2))
                End If
            End If

        Next i

        ' val2 and val3 are the change in own out-of-supply ratios (initial minus final), so a
        ' rise in unsupplied troops gives a negative term. The weights fall as the check flags
        ' make the front bolder; non-offensive fronts always use 3 and 9. Example: 0.1 rising to
        ' 0.3 on a defensive front gives val2 = -0.6.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            If retreatDoOwnCheck = True Then
                val2 = (initEncRatio1 - finalEncRatio1) * 0.2F 'value smaller if attack is used!
                val3 = (initEncRatio2 - finalEncRatio2) * 0.2F
            ElseIf doubleCheck = True Then
                val2 = (initEncRatio1 - finalEncRatio1) * 0.5F
                val3 = (initEncRatio2 - finalEncRatio2) * 0.5F
            ElseIf front.UnitCountRatio > 1 Then
                val2 = (initEncRatio1 - finalEncRatio1) * 1
                val3 = (initEncRatio2 - finalEncRatio2) * (3 / front.UnitCountRatio)
            Else
                val2 = (initEncRatio1 - finalEncRatio1) * 2
                val3 = (initEncRatio2 - finalEncRatio2) * 6 'Very important for bailing out during retreat to get the most unsupplied hexes of path to adjacent hex.
            End If
        Else
            val2 = (initEncRatio1 - finalEncRatio1) * 3 'Very important for bailing out during retreat to get the most unsupplied hexes of path to adjacent hex.
            val3 = (initEncRatio2 - finalEncRatio2) * 9
        End If

        ' val4 and val5 compare the baseline with the state right after the plan, before any enemy
        ' reply.
        val4 = initEncRatio5 - finalEncRatio5
        val5 = initEncRatio6 - finalEncRatio6

        val8 = 0
        ' These clamps write the shared InitHexes and initHexesTot fields, so a zero count stays
        ' at 1 for later calls. val8 is the relative change in front-area hexes, compressed above
        ' 3: a ratio of 7 gives 6, which becomes 2 + Sqrt(4) = 4.
        If InitHexes < 1 Then InitHexes = 1
        If initHexesTot < 1 Then initHexesTot = 1

        val8 += CSng(finalHexes / InitHexes) - 1
        If val8 > 3 Then
            val8 = 2 + CSng(Math.Sqrt(val8 - 2))
        End If

        'Add score for expansion of force!
        temp = Math.Min(initHexesTot, finalHexesTot) - 100
        If temp < 0 Then temp = 0 'This variable is to make sure that water, void, ... hexes which are not worth + or - score are not taken into account.
        ' Removing 95% of the smaller total minus 100 from both totals magnifies small changes.
        ' Example: 500 and 480 give temp 361, so the ratio becomes 119 / 139 and val9 = 5 * (0.856
        ' - 1) = -0.72, where the raw ratio would give -0.2.
        temp = CInt(temp * 0.95)

        hexBase = initHexesTot - temp
        finalHexesTot -= temp
        val9 = 5 * (CSng(finalHexesTot / hexBase) - 1)
        If val9 > 3 Then
            val9 = 2 + CSng(Math.Sqrt(val9 - 2))
        End If

        ' The strength modifier is applied twice, so its effect is squared: a modifier of 50
        ' multiplies val8 and val9 by 4 and val2 to val5 by 0.25. A modifier of exactly 100, or of
        ' 0 or less, leaves the terms unchanged.
        If doDefaultScore = True Then
            val8 = val8 * 1
            val9 = val9 * 0.25
            val2 = val2 * 3
            val3 = val3 * 3
            val4 = val4 * 2
            val5 = val5 * 2
        ElseIf front.strengthModifier < 100 And front.strengthModifier > 0 Then
            val8 = val8 * 100 / front.strengthModifier
            val9 = val9 * 100 / front.strengthModifier
            val8 = val8 * 100 / front.strengthModifier
            val9 = val9 * 100 / front.strengthModifier
            val2 = val2 * front.strengthModifier / 100
            val3 = val3 * front.strengthModifier / 100
            val4 = val4 * front.strengthModifier / 100
            val5 = val5 * front.strengthModifier / 100
            val2 = val2 * front.strengthModifier / 100
            val3 = val3 * front.strengthModifier / 100
            val4 = val4 * front.strengthModifier / 100
            val5 = val5 * front.strengthModifier / 100
        ElseIf front.strengthModifier > 100 Then
            val8 = val8 * 100 / front.strengthModifier
            val9 = val9 * 100 / front.strengthModifier
            val8 = val8 * 100 / front.strengthModifier
            val9 = val9 * 100 / front.strengthModifier
            val2 = val2 * front.strengthModifier / 100
            val3 = val3 * front.strengthModifier / 100
            val4 = val4 * front.strengthModifier / 100
            val5 = val5 * front.strengthModifier / 100
            val2 = val2 * front.strengthModifier / 100
            val3 = val3 * front.strengthModifier / 100
            val4 = val4 * front.strengthModifier / 100
            val5 = val5 * front.strengthModifier / 100
        End If

        ' On offensive fronts a positive hex gain counts double, or triple when retreatDoOwnCheck
        ' is set.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            If retreatDoOwnCheck And val8 > 0 Then
                val8 *= 3
            ElseIf doubleCheck And val8 > 0 Then
                val8 *= 2
            ElseIf val8 > 0 Then
                val8 *= 2
            End If
        End If

        'DIFF COLUMN
        val9 *= 0.25F

        ' A negative val2 shrinks val9 twice by (1 - min(0.9, |val2|)), so -0.5 leaves a quarter.
        ' A negative val3 shrinks val8 twice and then caps it at 0, so any loss of front-area
        ' supply cancels a positive hex gain.
        If val2 < 0 Then
            val9 = val9 * (1 - Math.Min(0.9, Math.Abs(val2)))
            val9 = val9 * (1 - Math.Min(0.9, Math.Abs(val2)))
        End If

        If val3 < 0 Then
            val8 = val8 * (1 - Math.Min(0.9, Math.Abs(val3 / 4)))
            val8 = val8 * (1 - Math.Min(0.9, Math.Abs(val3 / 4)))
            If val8 > 0 Then
                val8 = 0
            End If
        End If

        ' Stance weights: offensive fronts quadruple both hex terms; defensive fronts double val4,
        ' val5 and val9, and quadruple val8 while rounding it to a whole number through CInt.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            val4 *= 1
            val5 *= 1
            val8 *= 4
            val9 *= 4
        ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then
            val4 *= 2
            val5 *= 2
            val8 = CInt(val8 * 4)
            val9 *= 2
        End If

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            val2 *= 3
            val3 *= 3
        Else
            val2 *= 2
            val3 *= 2
        End If

        ' Enemy supply terms count unless this is an attack on a hex beyond the enemy's maximum
        ' supply range. A rise in the enemy's unsupplied share gives a positive val1: 0.1 to 0.4
        ' with doubleCheck gives -6 * -0.3 = 1.8, which an offensive front doubles to 3.6.
        validFlag = 1
        If IsAttack = True Then
            If enemySupply.Value(AttackX, AttackY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                validFlag = 0
            End If
        End If

        If validFlag = 1 Then
            If retreatDoOwnCheck = True Then
                val1 -= 12 * (initEncRatio3 - finalEncRatio3)
                val1b -= 12 * (initEncRatio4 - finalEncRatio4)
            ElseIf doubleCheck = True Then
                val1 -= 6 * (initEncRatio3 - finalEncRatio3)
                val1b -= 6 * (initEncRatio4 - finalEncRatio4)
            Else
                val1 -= 3 * (initEncRatio3 - finalEncRatio3)
                val1b -= 3 * (initEncRatio4 - finalEncRatio4)
            End If
        End If

        If front.Stance = DC2Enumerations.FrontStance.Offensive And val1 > 0 Then
            val1 *= 2
        End If

        If front.Stance = DC2Enumerations.FrontStance.Offensive And val9 > 0 Then
            val9 *= 2
        End If

        ' These log fragments are only kept when debugging is on; otherwise retParameter is
        ' replaced by "x" before it is returned.
        retParameter = retParameter & "BefMoveOwnAllOut: " & val4.ToString & ", BefMoveOwnFrTrOut: " & val5.ToString

        retParameter = retParameter & "AftMoveOwnAllOut: " & val2.ToString & ", AftMoveOwnFrTrOut: " & val3.ToString

        retParameter = retParameter & ", EnmAllOut: " & val1.ToString & ", EnmFrOut: " & val1b.ToString

        retParameter = retParameter & ", HexTot: " & val9.ToString & ", HexFr: " & val8.ToString & ". "

        ' All ratio terms are summed into val2; every later adjustment to val2 applies to this
        ' combined value.
        val2 += val3
        val2 += val8
        val2 += val9
        val2 += val1
        val2 += val1b
        val2 += val4
        val2 += val5

        'enemy priority before/after-move friendly kill rate!
        retParameter = retParameter & "*" & initOrigEnemyUnits.ToString & "/" & finalOrigEnemyUnits.ToString
        ' Fewer enemy units in the area multiply the magnitude of val2. scoreMod is Sqrt(initial /
        ' final), squared once for an offensive front and once for each check flag, and capped at
        ' 3, so the added amount is never negative. Example: 4 to 1 on an offensive front hits the
        ' cap, and val2 of -2 gains 3 * (6 - 2) = 12. If no enemy unit is left the factor is 3,
        ' with weight 1.
        If initOrigEnemyUnits > finalOrigEnemyUnits And doDefaultScore = False Then
            If finalOrigEnemyUnits >= 1 Then
                scoreMod = Math.Sqrt(initOrigEnemyUnits / finalOrigEnemyUnits)
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then scoreMod *= scoreMod
                If doubleCheck = True Then scoreMod *= scoreMod
                If retreatDoOwnCheck = True Then scoreMod *= scoreMod

                retParameter = retParameter & " * EnmUnitHexTaken: *" & scoreMod.ToString

                If scoreMod > 3 Then scoreMod = 3
                val2 += 3 * (Math.Abs(val2 * scoreMod) - Math.Abs(val2))
            Else
                scoreMod = 3 * CSng(Math.Sqrt(1 + initOrigEnemyUnits))
                If scoreMod > 3 Then scoreMod = 3
                retParameter = retParameter & " * EnmUnitHexTaken: *" & scoreMod.ToString

                val2 += 1 * (Math.Abs(val2 * scoreMod) - Math.Abs(val2))
            End If
        End If

        ' Non-offensive fronts lose 7.5% of the fraction of own area weight that was lost.
        ' Example: 1000 falling to 600 gives 0.4 * 0.075 = 0.03, so val2 of 10 becomes 9.7;
        ' positive val8 and val9 are charged again at twice that fraction.
        If front.Stance <> DC2Enumerations.FrontStance.Offensive Then

            sumTroopsAfter = 0
            For realX = 0 To Width
                For realY = 0 To Height
                    If FrontArea.Value(realX, realY) = front.FrontID And tempMatrix.Value(realX, realY) = 1 Then
                        sumTroopsAfter += weight2a.Value(realX, realY)
                    End If
                Next
            Next

            'subtract unit health of own
            If sumFriendlyStrength > sumTroopsAfter And sumFriendlyStrength > 0 Then
                scoreMod = 1 - CSng(sumTroopsAfter / sumFriendlyStrength)
                retParameter = retParameter & " * FriendlyUnitsLost: *" & scoreMod.ToString
                scoreMod *= 0.75
                scoreMod *= 0.1

                val2 -= Math.Abs(val2 * scoreMod)

                If val8 > 0 Then val2 -= Math.Abs(val8 * 2 * scoreMod)
                If val9 > 0 Then val2 -= Math.Abs(val9 * 2 * scoreMod)
            End If
        End If

        'Creating binding robustness for enemies in front area
        If front.DefensiveZone > 0 Then

            ' Defensive zone: defZoneExtra starts at 6 times the share of front units whose
            ' destination (MoveTo, or the current hex) lies in the zone; 3 of 4 give 4.5.
            ' VAR_MATRIX_ZONES is read in map coordinates, and the zone value plus 1000000 matches
            ' FrontID.
            poolList = New SimpleList
            defZoneExtra = 0
            tempCounter = 0
            tempCounter2 = 0

            For j = 0 To front.units.counter
                unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(j))
                If unitNr > -1 Then

                    realX2 = ai.game.Data.UnitObj(unitNr).X
                    realY2 = ai.game.Data.UnitObj(unitNr).Y

                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(j) AndAlso MoveList.Move(i).MoveTo.onmap = True Then
                            realX2 = MoveList.Move(i).MoveTo.x
                            realY2 = MoveList.Move(i).MoveTo.y
                        End If
                    Next

                    If ai.VAR_MATRIX_ZONES.Value(realX2, realY2) + 1000000 = front.FrontID Then
                        tempCounter += 1

                        'POOLUNITS = UNITS AVAILABLE TO ENCIRCLE ENEMY AND PRESENT IN FRONTAREA.
                        If poolList.FindNr(realX2, realY2, -1, -1, -1, -1) > -1 Then
                            ' poolList keys hexes by x in Id and y in Data1; Weight counts how
                            ' many front units end on that hex.
                            poolList.Weight(poolList.FindNr(realX2, realY2, -1, -1, -1, -1)) += 1
                        Else
                            poolList.Add(realX2, 1, realY2, 0, 0, 0, 0, False, False)
                        End If
                    Else
                        tempCounter2 += 1
                    End If
                End If
            Next

            If tempCounter + tempCounter2 > 0 Then
                defZoneExtra = 6 * (tempCounter / (tempCounter + tempCounter2))
            End If

            ' Every zone hex in the theater is classed as occupied or empty, and WeightDenominator
            ' counts hexes by their unit count below 20. After the scan slotWeight holds the value
            ' of the last zone hex visited, and the adjustment below uses only that value.
            If poolList.Counter > -1 Then

                slotWeight = 9999
                bestWeight = 0
                ReDim WeightDenominator(21)
                tempCounter = 0
                tempCounter2 = 0

                For realX = 0 To Width
                    For realY = 0 To Height

                        If ai.VAR_MATRIX_ZONES.Value(GetRealX(realX), realY + Top) + 1000000 = front.FrontID Then

                            bestWeight = 0
                            For j = 0 To poolList.Counter
                                realX2 = poolList.Id(j)
                                realY2 = poolList.Data1(j)

                                If realX2 = realX + Left And realY2 = realY + Top Then
                                    slotWeight = poolList.Weight(j)
                                    bestWeight += poolList.Weight(j)
                                End If
                            Next

                            If bestWeight = 0 Then
                                slotWeight = 0
                                tempCounter2 += 1
                            Else
                                tempCounter += 1
                            End If

                            If slotWeight < 20 Then
                                WeightDenominator(slotWeight) += 1
                            End If

                        End If
                    Next
                Next

                ' Half of defZoneExtra is scaled by the occupied share: 4.5 with 2 of 5 hexes
                ' occupied gives 3.15. Then, once per hex with the same count, it is multiplied by
                ' 0.8 + 0.2 * slotWeight, so a count of 1 leaves it as it is, 2 raises it by 20%
                ' each time, and 0 cuts it by 20%.
                If slotWeight < 20 Then
                    defZoneExtra = CSng(defZoneExtra * 0.5 + defZoneExtra * 0.5 * (tempCounter / (tempCounter + tempCounter2)))

                    For j = 1 To WeightDenominator(slotWeight)
                        defZoneExtra = CSng(defZoneExtra * 0.8 + defZoneExtra * 0.2 * slotWeight)
                    Next
                End If
            End If

            retParameter = retParameter & " ,DefZ-Extra:+" & defZoneExtra.ToString
            val2 += defZoneExtra
        End If

        ' Scaling by 300 brings the summed ratios to the size of the flat bonuses and penalties of
        ' tens to hundreds that follow.
        val2 = val2 * 300

        'Extra function for minimizing enemy-player distance
        If tempscoreFriendlyBeforeMove <> tempOwnScoreCorrected Then
            ' Both sums are floored at 1, so a plan in which no unit moved, or no unit was
            ' supplied, still divides safely; this block runs only when the sums differ.
            If tempOwnScoreCorrected < 1 Then tempOwnScoreCorrected = 1
            If tempscoreFriendlyBeforeMove < 1 Then tempscoreFriendlyBeforeMove = 1

            ' Example: 1600 before and 800 after gives 1. A maxAdvance of 5 adds (5-1)/4 =
            ' 1, making 2. Stance 3 triples this to 6, and the compression gives 1 + sqrt(5) =
            ' 3.24. With both check flags set, 24 would compress to 5.8.
            distMod = tempscoreFriendlyBeforeMove / tempOwnScoreCorrected - 1

            If maxAdvance >= 2 Then
                distMod += CSng((maxAdvance - 1) / 4)
            End If

            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                distMod *= 3
            Else
                distMod *= 2
            End If

            If retreatDoOwnCheck = True Then
                distMod *= 2
            End If
            If doubleCheck = True Or retreatDoOwnCheck = True Then
                distMod *= 2
            End If

            ' The compression is symmetric: beyond 2 either way only the square root of the excess
            ' counts, so 10 becomes 1 + 3 = 4 and -10 becomes -4.
            If distMod > 2 Then
                distMod = 1 + CSng(Math.Sqrt(distMod - 1))
            End If
            If distMod < -2 Then
                distMod = -1 - CSng(Math.Sqrt(Math.Abs(distMod) - 1))
            End If

            If doDefaultScore = True Then
                distMod = distMod / 8
            End If

            val2BeforeDist = val2
            ' Offensive fronts add 250 * distMod plus 35% of |val2| per unit of distMod: distMod 1
            ' with val2 1000 adds 600.
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                val2 += 250 * distMod + distMod * Math.Abs(val2) * 0.35F
                retParameter = retParameter & " ,enmDistMod: +" & (val2 - val2BeforeDist).ToString

            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then
                ' Larger single-unit gains (maxAdvance, at most 15 after the clamp) unlock
                ' larger multipliers for stance 2.
                If maxAdvance >= 4 Then
                    val2 += 250 * distMod + distMod * Math.Abs(val2) * 0.25F
                ElseIf maxAdvance >= 3 Then
                    val2 += 170 * distMod + distMod * Math.Abs(val2) * 0.15F
                ElseIf maxAdvance >= 2 Then
                    val2 += 100 * distMod + distMod * Math.Abs(val2) * 0.07F
                Else
                    val2 += 60 * distMod + distMod * Math.Abs(val2) * 0.03F
                End If
                retParameter = retParameter & " ,enmDistMod: +" & (val2 - val2BeforeDist).ToString
            End If

        End If

        'Making troops attack when moving into attack is taking place
        If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso ai.VAR_DC4_ATTACKUNIT_IS_IMPORTANT = True Then
            ' Only the first non-artillery attack in the list earns this bonus (Exit For). The
            ' target's power, capped at front.enemyPower and tripled when the target is out of
            ' enemy supply, picks the divisor. Example: 600 of 1200 is 50%, giving divisor 12 and
            ' temp4 = CInt(41.5) = 42; with val2 1200 and Score 500 the bonus is (100 + 500) * 42
            ' / 50 = 504.
            attackMod = 1

            For i = 0 To MoveList.Counter
                If MoveList.Move(i).AttackOn.onmap = True And MoveList.Move(i).IsArt = False Then
                    temp = MoveList.Move(i).UnitAIid
                    divisor = 15

                    temp3 = origAllTroops.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top)
                    If temp3 > front.enemyPower Then temp3 = front.enemyPower
                    If enemySupply.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top) >= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        temp3 *= 3
                    End If

                    temp4 = CInt(100 * temp3 / front.enemyPower)

                    If temp4 < 33 Then
                        divisor = 15
                    ElseIf temp4 < 66 Then
                        divisor = 12
                    ElseIf temp4 < 95 Then
                        divisor = 9
                    ElseIf temp4 < 130 Then
                        divisor = 6
                    Else
                        divisor = 4
                    End If

                    temp4 = CInt((33 + temp4) / 2)

                    tempValue = Math.Max(50.0F, Math.Abs(val2 / divisor))
                    tempValue += Math.Abs(Score)
                    tempValue = tempValue * temp4 / 50

                    ' In zone type 1 the bonus also scales with own units per enemy unit in the
                    ' area, compressed above 3: 8 against 2 gives 2 + Sqrt(2) = 3.41. A weak
                    ' strengthModifier and high average strength raise it further.
                    If front.Stance = DC2Enumerations.FrontStance.Offensive And ai.VAR_ZONES_TYPE = 1 Then
                        If enemyUnitsInFrontArea > 0 Then
                            attackMod = CSng((front.units.counter + 1) / enemyUnitsInFrontArea)
                            If attackMod > 3 Then attackMod = 2 + CSng(Math.Sqrt(attackMod - 2))
                        Else
                            attackMod = 3
                        End If

                        If front.strengthModifier < 100 Then
                            attackMod = attackMod * 100 / front.strengthModifier
                        End If

                        tempValue *= attackMod

                        If front.AverageStrength >= 4.66 Then
                            tempValue *= 3
                        ElseIf front.AverageStrength >= 4.3 Then
                            tempValue *= 2
                        ElseIf front.AverageStrength >= 4.1 Then
                            tempValue *= 1.5F
                        End If

                    End If

                    retParameter = retParameter & " ,AttackTakingPlaceBonus: +" & tempValue.ToString
                    val2 += tempValue
                    Exit For
                End If
            Next

            'Giving bonus to art
            For i = 0 To MoveList.Counter
                If MoveList.Move(i).AttackOn.onmap = True Then
                    temp = MoveList.Move(i).UnitAIid
                    If front.artUnits.FindAiIDSlot(temp) > -1 Then
                        temp4 = 25

                        artValue = Math.Max(50.0F, Math.Abs(val2 / 20))

                        artValue = artValue * temp4 / 100

                        retParameter = retParameter & " ,ArtilleryAttackTakingPlaceBonus: +" & artValue.ToString
                        val2 += artValue
                        Exit For
                    End If
                End If
            Next

        End If

        ' For each front unit whose destination has a retreat value of 0 or of 100 or more, the
        ' gap between enemy distance and RetreatToEnmDist sets the share of |100 + val2|: an exact
        ' match 2, one hex further 0.5, two or more 0.2, one short 0.15. Two, three and four or
        ' more short subtract 0.05, 0.15 and 0.25.
        If RetreatToEnmDist > -1 Then
            For j = 0 To front.units.counter

                unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(j))

                If unitNr > -1 Then
                    realX2 = ai.game.Data.UnitObj(unitNr).X
                    realY2 = ai.game.Data.UnitObj(unitNr).Y

                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(j) AndAlso MoveList.Move(i).MoveTo.onmap = True Then
                            realX2 = MoveList.Move(i).MoveTo.x
                            realY2 = MoveList.Move(i).MoveTo.y
                        End If
                    Next

                    If ai.VAR_MATRIX_RETREAT.Value(realX2, realY2) = 0 Or ai.VAR_MATRIX_RETREAT.Value(realX2, realY2) >= 100 Then
                        temp = enemyDistance.Value(realX2 - Left, realY2 - Top) - RetreatToEnmDist

                        If temp = 0 Then
                            ' Each unit's term is computed from val2 as already changed by
                            ' earlier units, so the terms compound in list order. The divisor
                            ' is the fourth root of the last index, taken as at least 1.
                            ' Example: counter 8 and val2 400 give 1000 / 1.68 = 595 for an
                            ' exact match.
                            val2 += CInt(Math.Abs((100 + val2) * 2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp = 1 Then
                            val2 += CInt(Math.Abs((100 + val2) * 0.5) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp = -1 Then
                            val2 += CInt(Math.Abs((100 + val2) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp >= 2 Then
                            val2 += CInt(Math.Abs((100 + val2) * 0.2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp = -2 Then
                            val2 -= CInt(Math.Abs((100 + val2) * 0.05) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp = -3 Then
                            val2 -= CInt(Math.Abs((100 + val2) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If temp <= -4 Then
                            val2 -= CInt(Math.Abs((100 + val2) * 0.25) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If

                        retParameter = retParameter & " ,DeltaRetreatHex: +" & temp.ToString
                    End If
                End If
            Next
        End If

        'Making sure the AI is not making up attacks using hexes that are needed for the better core defense
        If ai.game.Data.RuleVar(428) > 0 Then
            ' Intercept checking is skipped for strong offensive fronts. Zone type 1 exempts those
            ' with strengthModifier below 100 or average strength of 4.1 or more; zone types of 2
            ' and up require below 80 or 4.35.
            checkIntercept = False
            If ai.VAR_ZONES_TYPE = 1 And Not (front.Stance = DC2Enumerations.FrontStance.Offensive And (front.strengthModifier < 100 Or front.AverageStrength >= 4.1)) Then
                checkIntercept = True
            End If
            If ai.VAR_ZONES_TYPE >= 2 And Not (front.Stance = DC2Enumerations.FrontStance.Offensive And (front.strengthModifier < 80 Or front.AverageStrength >= 4.35)) Then
                checkIntercept = True
            End If

            If checkIntercept = True Then

                interceptHigh = 0
                interceptMid = 0
                interceptLow = 0
                interceptSum = 0
                interceptCount = 0

                For i = 0 To MoveList.Counter
                    If MoveList.Move(i).MoveTo.onmap = True Then

                        unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)

                        unitX = MoveList.Move(i).MoveTo.x
                        unitY = MoveList.Move(i).MoveTo.y

                        ' tempBool1 exempts a destination that is FuzzyOwnerAssured terrain, has a
                        ' bridge or three or more roads, belongs to a unit in a defensive line
                        ' mode, or, on defensive fronts, touches three or more hexes holding units
                        ' of other regimes. Off-map neighbours count 2 toward that total and set
                        ' temp5, so any map-edge hex is exempt.
                        tempBool1 = False
                        If unitX > -1 And unitY > -1 Then
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(unitX, unitY).LandscapeType).FuzzyOwnerAssured = True Then
                                tempBool1 = True
                            End If
                            If ai.game.HandyFunctionsObj.HasHexBridge(unitX, unitY, 0) = True Then
                                tempBool1 = True
                            End If
                            If ai.game.HandyFunctionsObj.HexRoadCount(unitX, unitY, 0) >= 3 Then
                                tempBool1 = True
                            End If
                        End If

                        If ai.game.Data.UnitObj(unitNr).defLineModeHisID <> -1 Then
                            tempBool1 = True
                        End If

                        If front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                            temp4 = 0
                            temp5 = 0
                            For udr = 1 To 6
                                loc = ai.game.HandyFunctionsObj.HexNeighbour(unitX, unitY, 0, udr)
                                If loc.onmap = True Then
                                    If ai.game.Data.MapObj(0).HexObj(loc.x, loc.y).Regime <> ai.game.Data.Turn Then
                                        If ai.game.Data.MapObj(0).HexObj(loc.x, loc.y).UnitCounter > -1 Then
                                            temp4 += 1
                                        End If
                                    End If
                                Else
                                    temp4 += 2
                                    temp5 += 1
                                End If
                            Next
                            If temp4 >= 3 Or temp5 > 0 Then tempBool1 = True
                        End If

                        If tempBool1 = False Then

                            ' temp4 is the enemy distance capped at 4, zeroed when the enemy
                            ' hardly reaches the unit's origin or reaches it at under a third of
                            ' the destination's level, then inverted to 5 - distance, so an
                            ' adjacent destination gives 4.
                            temp4 = Math.Min(4, enemyDistance.Value(GetMatrixX(unitX), unitY - Top))

                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(ai.game.Data.UnitObj(unitNr).X - Left, ai.game.Data.UnitObj(unitNr).Y - Top) < 2 Then
                                    temp4 = 0
                                ElseIf EnemyMoveLimit.Value(ai.game.Data.UnitObj(unitNr).X - Left, ai.game.Data.UnitObj(unitNr).Y - Top) < EnemyMoveLimit.Value(unitX - Left, unitY - Top) / 3 Then
                                    temp4 = 0
                                End If
                            End If

                            If temp4 > 0 And temp4 < 5 Then
                                temp4 = 5 - temp4

                                temp5 = GetAverageOffensiveMod2(unitNr)

                                ' It counts only if the origin was supplied initially and still is
                                ' after the enemy reply; a poor offensive modifier multiplies it
                                ' by up to 4, and an attack order halves it, rounding up. Example:
                                ' distance 2 gives 3, a modifier of -30 doubles it to 6, and an
                                ' attack leaves 3.
                                If tempMatrix2.Value(GetMatrixX(ai.game.Data.UnitObj(unitNr).X), ai.game.Data.UnitObj(unitNr).Y - Top) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    temp4 = 0
                                ElseIf initialSupply.Value(GetMatrixX(ai.game.Data.UnitObj(unitNr).X), ai.game.Data.UnitObj(unitNr).Y - Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    If temp5 < -50 Then
                                        temp4 *= 4
                                    ElseIf temp5 < -25 Then
                                        temp4 *= 2
                                    ElseIf temp5 < -5 Then
                                        temp4 = CInt(temp4 * 1.33)
                                    End If
                                Else
                                    temp4 = 0
                                End If

                                If MoveList.Move(i).AttackOn.onmap = True Then
                                    temp4 = CInt(Math.Ceiling(temp4 / 2))
                                End If

                                If temp4 > 0 Then
                                    interceptSum += temp4
                                    interceptCount += 1

                                    ' Remaining AP is GetLowestAp minus the move cost to the
                                    ' destination, taken from whichever of units or artUnits holds
                                    ' the unit. Enemy pressure then resets temp4: below 5 to 0,
                                    ' below 25 to 1, below 50 to half.
                                    temp = front.units.FindUnrSlot(unitNr)

                                    temp2 = ai.game.HandyFunctionsObj.GetLowestAp(unitNr, False)

                                    If temp > -1 Then
                                        temp3 = MoveCostMove(temp).Value(GetMatrixX(unitX), unitY - Top)
                                        temp2 -= temp3
                                    Else
                                        temp = front.artUnits.FindUnrSlot(unitNr)
                                        If temp > -1 Then
                                            temp3 = MoveCostArtMove(temp).Value(GetMatrixX(unitX), unitY - Top)
                                            temp2 -= temp3
                                        End If
                                    End If

                                    'Doesn't pass half range or 5 percent of ap
                                    If enemyPressureFull.Value(GetMatrixX(unitX), unitY - Top) < 5 Then
                                        temp4 = 0
                                    ElseIf enemyPressureFull.Value(GetMatrixX(unitX), unitY - Top) < 25 Then
                                        temp4 = 1
                                    ElseIf enemyPressureFull.Value(GetMatrixX(unitX), unitY - Top) < 50 Then
                                        temp4 = CInt(temp4 / 2)
                                    End If

                                    ' With RuleVar(428) of 2, the limits are 40 and 20 AP: 45 left
                                    ' is low risk, 30 medium and 10 high.
                                    If temp > -1 Then
                                        If temp2 >= ai.game.Data.RuleVar(428) * 20 Then
                                            interceptLow += temp4
                                        ElseIf temp2 >= ai.game.Data.RuleVar(428) * 10 Then
                                            interceptMid += temp4
                                        Else
                                            interceptHigh += temp4
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next

                ' The penalty is max(15, |val2| / 24) times the average intercept value, doubled
                ' on defensive fronts above 3. Only the most severe non-empty bucket is charged,
                ' divided by the sum of all three buckets: a base of 100 with high 3 and low 1
                ' gives 300 / 4 = 75.
                If interceptHigh > 0 Or interceptMid > 0 Or interceptLow > 0 Then
                    interceptSum = CInt(interceptSum / interceptCount)

                    reductor = Math.Max(15.0F, Math.Abs(val2 / 24))
                    ReducedByAttTaken = 0

                    reductor *= interceptSum

                    If front.Stance = DC2Enumerations.FrontStance.Defensive And interceptSum > 3 Then
                        reductor *= 2
                    End If

                    If interceptHigh > 0 Then
                        ReducedByAttTaken += reductor * interceptHigh
                    ElseIf interceptMid > 0 Then
                        ReducedByAttTaken += reductor * 0.5F * interceptMid
                    ElseIf interceptLow > 0 Then
                        ReducedByAttTaken += reductor * 0.2F * interceptLow
                    End If

                    ReducedByAttTaken /= (interceptHigh + interceptMid + interceptLow)

                    If doDefaultScore = True Then ReducedByAttTaken *= 2

                    retParameter = retParameter & " ,InterceptOplostPenalty: -" & ReducedByAttTaken.ToString

                    val2 -= ReducedByAttTaken
                End If
            End If
        End If

        'Making sure AI does not attack with OWN units in case of (partial) encirclement
        val2BeforeProtection = val2
        ' Two passes, artillery units first, then ordinary units. For each unit needing
        ' protection, temp sums the power of protectors moving onto its destination plus
        ' protectors already standing there that have no move order.
        unitListPass = 1
        'loop first art then normal units
        Do
            If unitListPass = 1 Then baUnitList = front.artUnits
            If unitListPass = 2 Then baUnitList = front.units

            For udr = 0 To baUnitList.counter
                unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(baUnitList.AIid(udr))
                If unitNr > -1 Then
                    unitX = ai.game.Data.UnitObj(unitNr).X
                    unitY = ai.game.Data.UnitObj(unitNr).Y

                    If isUnitThatNeedsProtection(unitNr) = True Then
                        temp = 0
                        temp4 = 0

                        For i = 0 To MoveList.Counter
                            If MoveList.Move(i).MoveTo.onmap = True AndAlso unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid) Then
                                unitX = MoveList.Move(i).MoveTo.x
                                unitY = MoveList.Move(i).MoveTo.y
                            End If
                        Next

                        For i = 0 To MoveList.Counter
                            temp5 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                            If isUnitThatProtects(unitNr, temp5) = True AndAlso MoveList.Move(i).MoveTo.onmap = True Then
                                temp2 = MoveList.Move(i).MoveTo.x
                                temp3 = MoveList.Move(i).MoveTo.y

                                If temp2 = unitX And temp3 = unitY Then
                                    temp += ai.game.Data.UnitObj(temp5).TempUnitPowerAbs
                                End If
                            End If
                        Next

                        For j = 0 To ai.game.Data.MapObj(0).HexObj(unitX, unitY).UnitCounter
                            temp5 = ai.game.Data.MapObj(0).HexObj(unitX, unitY).UnitList(j)
                            If isUnitThatProtects(unitNr, temp5) = True AndAlso (ai.game.Data.UnitObj(temp5).X = unitX And ai.game.Data.UnitObj(temp5).Y = unitY) Then
                                For i = 0 To MoveList.Counter
                                    If MoveList.Move(i).MoveTo.onmap = True AndAlso temp5 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid) Then
                                        temp5 = -1
                                        Exit For
                                    End If
                                Next
                                If temp5 > -1 Then
                                    temp += ai.game.Data.UnitObj(temp5).TempUnitPowerAbs
                                End If
                            End If
                        Next

                        'If this line is not met, it can be assumed that all units are full protected
                        needsProtectionScore = 0.33F

                        ' needsProtectionScore rises with enemy closeness and reach at the
                        ' destination: distance 2 with a reach above 25 gives 0.7. A destination
                        ' outside the matrix keeps 0.33.
                        If (GetMatrixX(unitX) <= Width And GetMatrixX(unitX) >= 0) AndAlso (unitY - Top <= Height And unitY - Top >= 0) Then
                            If EnemyUnitCounter > -1 And Not IsNothing(EnemyMoveLimit) Then
                                If enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 1 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 30 Then
                                    needsProtectionScore = 0.95F
                                ElseIf enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 2 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 25 Then
                                    needsProtectionScore = 0.7F
                                ElseIf enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 3 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 20 Then
                                    needsProtectionScore = 0.4F
                                ElseIf enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 4 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 15 Then
                                    needsProtectionScore = 0.2F
                                ElseIf enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 5 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 10 Then
                                    needsProtectionScore = 0.05F
                                ElseIf enemyDistance.Value(GetMatrixX(unitX), unitY - Top) <= 6 And EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) > 5 Then
                                    needsProtectionScore = 0.01F
                                Else
                                    needsProtectionScore = 0
                                End If
                            Else
                                needsProtectionScore = 0
                            End If
                        End If

                        ' Units that really need protection multiply the score by 8 and then
                        ' reduce it as enemy reach falls; other units take a quarter (offensive)
                        ' or a half of it, and lose it entirely where reach is 2 or less.
                        If isUnitThatReallyNeedsProtection(unitNr) = True And needsProtectionScore >= 0.05 Then

                            needsProtectionScore *= 8

                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 2 Then
                                    needsProtectionScore = CSng(needsProtectionScore * 0.33)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 10 Then
                                    needsProtectionScore = CSng(needsProtectionScore * 0.5)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 20 Then
                                    needsProtectionScore = CSng(needsProtectionScore * 0.66)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 30 Then
                                    needsProtectionScore = CSng(needsProtectionScore * 0.8)
                                End If
                            End If
                        Else
                            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                needsProtectionScore = CSng(needsProtectionScore * 0.25)
                            Else
                                needsProtectionScore = CSng(needsProtectionScore * 0.5)
                            End If
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 2 Then
                                    needsProtectionScore = 0
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 10 Then
                                    needsProtectionScore /= 8
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 20 Then
                                    needsProtectionScore /= 4
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(unitX), unitY - Top) <= 30 Then
                                    needsProtectionScore /= 2
                                End If
                            End If
                        End If

                        ' protectionBase keeps the full score while the power term uses half of
                        ' it. Unprotected units pay the most, cover up to a quarter or up to their
                        ' own power pays less, cover up to double pays little, and more than
                        ' double pays nothing. Example: power 400 with score 0.7 and no cover
                        ' costs 14 + 140 = 154.
                        protectionBase = needsProtectionScore

                        temp2 = ai.game.Data.UnitObj(unitNr).TempUnitPowerAbs

                        needsProtectionScore /= 2

                        If needsProtectionScore > 0 And temp2 > 0 Then
                            If temp > 0 Then
                                If temp <= temp2 * 2 Then
                                    If temp > temp2 * 1 Then
                                        val2 -= Math.Abs(CSng(0.1 * temp2 * (needsProtectionScore * 0.1)))
                                        val2 -= 10 * protectionBase
                                    ElseIf temp > temp2 * 0.25 Then
                                        val2 -= Math.Abs(CSng(0.1 * temp2 * (needsProtectionScore * 0.35)))
                                        val2 -= 50 * protectionBase
                                    Else
                                        val2 -= Math.Abs(CSng(0.1 * temp2 * (needsProtectionScore * 0.7)))
                                        val2 -= 100 * protectionBase
                                    End If
                                End If
                            Else
                                val2 -= Math.Abs(CSng(0.1 * temp2 * (needsProtectionScore * 1)))
                                val2 -= 200 * protectionBase
                            End If
                        End If
                    End If
                End If
            Next
            unitListPass += 1
        Loop Until unitListPass > 2

        If val2 <> val2BeforeProtection Then
            temp = CInt(val2 - val2BeforeProtection)
            retParameter = retParameter & " ,Art(+Pz)UnitsProtection: " & temp.ToString
        End If

        For i = 0 To MoveList.Counter

            ' Step 1 scores the MoveTo hex and step 2 the AttackOn hex. A unit that has a later
            ' plain move, or a later attack, in the list is skipped for that step, so only each
            ' unit's last order of each kind is scored.
            moveStep = 1
            Do
                unitNr = -1

                If moveStep = 1 And MoveList.Move(i).MoveTo.onmap = True Then
                    realX2 = GetMatrixX(MoveList.Move(i).MoveTo.x)
                    realY2 = MoveList.Move(i).MoveTo.y - Top
                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    For j = i + 1 To MoveList.Counter
                        If unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) AndAlso (MoveList.Move(j).MoveTo.onmap = True And MoveList.Move(j).AttackOn.onmap = False) Then
                            unitNr = -1
                        End If
                    Next
                End If
                If moveStep = 2 And MoveList.Move(i).AttackOn.onmap = True Then
                    realX2 = GetMatrixX(MoveList.Move(i).AttackOn.x)
                    realY2 = MoveList.Move(i).AttackOn.y - Top
                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)

                    For j = i + 1 To MoveList.Counter
                        If unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) AndAlso MoveList.Move(j).AttackOn.onmap = True Then
                            unitNr = -1
                        End If
                    Next
                End If

                If unitNr > -1 Then

                    'Check for Overstacking of hex if unit stays (penalty)
                    If unitNr > -1 And MoveList.Move(i).AttackOn.onmap = False Then

                        temp = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(realX2), realY2 + Top, 0) + ai.game.HandyFunctionsObj.GetUnitStackPts(unitNr)
                        If temp > ai.VAR_HEX_STACK_REGULAR Then
                            retParameter = retParameter & "*OverStack: -" & (25 + CInt(Math.Abs(val2 * (temp / ai.VAR_HEX_STACK_REGULAR - 1)) / Math.Sqrt(Math.Max(1, front.units.counter)))).ToString
                            val2 -= 25 + CInt(Math.Abs(val2 * (temp / ai.VAR_HEX_STACK_REGULAR - 1)) / Math.Sqrt(Math.Max(1, front.units.counter)))
                        End If
                    End If

                    ' A unit entering its front's defensive zone from outside gains 1000 + 0.3 *
                    ' |Score|. If it lands elsewhere, each hex it gets closer to the zone's
                    ' average coordinate is worth 400 + 0.2 * |Score|: two hexes with Score 500
                    ' give 1000. Leaving the zone costs 600 + 0.3 * |Score|.
                    If unitNr > -1 Then
                        If front.DefensiveZone > 0 And Not (ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y) + 1000000 = front.FrontID) Then
                            If ai.VAR_MATRIX_ZONES.Value(GetRealX(realX2), realY2 + Top) + 1000000 = front.FrontID Then
                                val2 += 1000 + CInt(Math.Abs(Score) * 0.3)
                            Else
                                tempCoord = front.GetAverageFrontCoordinate(front.FrontID - 1000000)
                                temp = ai.game.HandyFunctionsObj.Distance(realX2 + Left, realY2 + Top, 0, tempCoord.x, tempCoord.y, 0, 9999)
                                temp2 = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y, 0, tempCoord.x, tempCoord.y, 0, 9999)

                                val2 += (temp2 - temp) * (400 + CInt(Math.Abs(Score) * 0.2))
                            End If
                        End If

                        If front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y) + 1000000 = front.FrontID AndAlso ai.VAR_MATRIX_ZONES.Value(GetRealX(realX2), realY2 + Top) + 1000000 <> front.FrontID Then
                            val2 -= 600 + CInt(Math.Abs(Score) * 0.3)
                        End If
                    End If

                    If unitNr > -1 And realX2 <= Width And realY2 <= Height Then

                        origX = GetMatrixX(ai.game.Data.UnitObj(unitNr).X)
                        origY = ai.game.Data.UnitObj(unitNr).Y - Top

                        ' A retreatBackup value of 0 is read as 100. Only in-area moves on
                        ' defensive FrontType 1 fronts without sand usage are scored: going from
                        ' 50 or less to 200 or more is penalised heavily, a rise from 50 or less
                        ' mildly, and a lower destination value earns the difference plus a share.
                        temp = retreatBackup.Value(origX, origY)
                        If temp = 0 Then temp = 100

                        temp2 = retreatBackup.Value(realX2, realY2)
                        If temp2 = 0 Then temp2 = 100

                        'ONLY DEFENSIVE UNITS FLANKS DO GO OUT!
                        If front.sandUsage = False AndAlso (front.FrontType = 1 And front.Stance = DC2Enumerations.FrontStance.Defensive) AndAlso (FrontArea.Value(origX, origY) = front.FrontID And FrontArea.Value(realX2, realY2) = front.FrontID) Then
                            If temp <= 50 And temp2 >= 200 Then
                                retParameter = retParameter & "*MoveFromIdealHoldIntoBIGRetreatProne: -" & (225 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 -= 225 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            ElseIf temp <= 50 And temp2 > temp Then
                                retParameter = retParameter & "*MoveToMoreRetreatProne: -" & (25 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 -= 25 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            ElseIf temp > temp2 Then
                                retParameter = retParameter & "*MoveIntoLessRetreatProne: " & (temp - temp2 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 += temp - temp2 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            ElseIf temp = temp2 And temp = 25 And ai.game.Data.MapObj(0).HexObj(GetRealX(origX), origY + Top).UnitCounter > 0 And ai.game.Data.MapObj(0).HexObj(GetRealX(realX2), realY2 + Top).UnitCounter = -1 Then
                                retParameter = retParameter & "*MoveFrom25to25: " & (75 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 += 75 + CInt(Math.Abs(val2 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            End If
                        End If

                        ' Entering or attacking a FuzzyOwnerAssured hex of another regime is worth
                        ' AIVP + 9 + VP, divided by 7 when the hex is not own, or by 25 when it is
                        ' own and supplied, before the square root. Example: VP 5 on an attacked
                        ' enemy hex gives 14, then 2, then 1, worth 150 plus a share.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(realX2 + Left, realY2 + Top).LandscapeType).FuzzyOwnerAssured = True Then
                            If ai.game.Data.MapObj(0).HexObj(realX2 + Left, realY2 + Top).Regime <> ai.game.Data.Turn Then
                                'if you move into, menace or capture...
                                If (Owner.Value(realX2, realY2) = 1 Or moveStep = 2) AndAlso (tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Or moveStep = 2) Then
                                    temp3 = ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(realX2 + Left, realY2 + Top) + 9 + ai.game.Data.MapObj(0).HexObj(realX2 + Left, realY2 + Top).VP
                                    If Owner.Value(realX2, realY2) <> 1 Then
                                        temp3 = CInt(Math.Ceiling(temp3 / 7))
                                    ElseIf tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        temp3 = CInt(Math.Ceiling(temp3 / 25))
                                    End If

                                    If temp3 > 0 Then
                                        temp3 = CInt(Math.Sqrt(temp3))

                                        retParameter = retParameter & "*Menace/Capture NonFuzzyHex: +" & (temp3 * 150 + CInt(Math.Abs(val2 * (0.15 * temp3)) / (front.units.counter + 1))).ToString
                                        val2 += temp3 * 150 + CInt(Math.Abs(val2 * (0.15 * temp3)) / (front.units.counter + 1))
                                    End If
                                End If
                            End If
                        ElseIf (front.Stance = DC2Enumerations.FrontStance.Offensive And moveStep = 2) AndAlso ai.game.Data.MapObj(0).HexObj(realX2 + Left, realY2 + Top).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(realX2 + Left, realY2 + Top).UnitCounter > -1 Then
                            'How much can you gain?
                            temp3 = 1
                            If ai.game.HandyFunctionsObj.HasHexBridge(realX2 + Left, realY2 + Top, 0) = True Then
                                temp3 = 16
                            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(realX2 + Left, realY2 + Top, 0) = True Then
                                temp3 = 9
                            End If
                            If retreatDoOwnCheck = True Then
                                temp3 *= 10
                            End If
                            If doubleCheck = True Then
                                temp3 *= 3
                            End If

                            If front.UnitCountRatio > 1 Then
                                temp3 *= 3
                            End If

                            If front.UnitCountRatio > 0.75F Then
                                temp3 *= 2
                            End If

                            If Owner.Value(realX2, realY2) <> 1 Then
                                temp3 = CInt(Math.Ceiling(temp3 / 6))
                            ElseIf tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                temp3 = CInt(Math.Ceiling(temp3 / 25))
                            End If

                            temp3 = CInt(Math.Sqrt(temp3))
                            retParameter = retParameter & "*Defeat/Menace enemy troops: +" & (temp3 * 150 + CInt(Math.Abs(val2 * (0.25 * temp3)) / (front.units.counter + 1))).ToString
                            val2 += temp3 * 150 + CInt(Math.Abs(val2 * (0.15 * temp3)) / (front.units.counter + 1))
                        End If

                        ' A unit whose origin is out of supply both after the enemy reply and in
                        ' FriendlySupply, and which ends in supply, gains 150 plus half of |val2|
                        ' / (counter + 1).
                        If tempMatrix2.Value(origX, origY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(origX, origY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            If tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                retParameter = retParameter & "*MoveIntoSup: +" & (150 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))).ToString
                                val2 += 150 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))
                            End If
                        End If

                        ' Each supplied destination gains a bonus for every neighbouring hex of
                        ' another front whose FrontType is 11 or 12: 550 when that hex holds
                        ' units, otherwise 350. Several such neighbours add up.
                        If tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            For dirIndex = 0 To 5
                                loc = ai.TempHexNeighbour(realX2 + Left, realY2 + Top, dirIndex)
                                If loc.onmap = True AndAlso ai.frontMatrix.Value(loc.x, loc.y) <> front.FrontID Then
                                    front2 = frontList.FindFront(ai.frontMatrix.Value(loc.x, loc.y))
                                    If Not IsNothing(front2) AndAlso (front2.FrontType = 11 Or front2.FrontType = 12) Then
                                        If ai.game.Data.MapObj(0).HexObj(loc.x, loc.y).UnitCounter > -1 Then
                                            retParameter = retParameter & "*ContactWithEncircledUnit: +" & (550 + CInt(Math.Abs(val2 * 0.8) / (front.units.counter + 1))).ToString
                                            val2 += 550 + CInt(Math.Abs(val2 * 0.8) / (front.units.counter + 1))
                                        Else
                                            retParameter = retParameter & "*ContactWithEncircledHex: +" & (350 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))).ToString
                                            val2 += 350 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' A further 200 plus half of |val2| / (counter + 1) is added under the
                        ' same supply test as above.
                        If tempMatrix2.Value(origX, origY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(origX, origY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            If tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                retParameter = retParameter & "*MoveIntoSup: +" & (200 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))).ToString
                                val2 += 200 + CInt(Math.Abs(val2 * 0.5) / (front.units.counter + 1))
                            End If
                        End If

                        ' Defensive fronts with ProdBonus above 0 compare how exposed the origin
                        ' and destination are, counting neighbours held by other regimes' units,
                        ' with off-map neighbours counting 1. Leaving an origin exposed on 3, 4,
                        ' or 5 or more sides for a less exposed hex earns 20, 100 or 200 plus a
                        ' share.
                        If front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 And Not (origX = realX2 And origY = realY2) Then
                            temp4 = 0
                            temp5 = 0
                            For udr = 1 To 6
                                loc = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(origX), origY + Top, 0, udr)
                                loc2 = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(realX2), realY2 + Top, 0, udr)
                                If loc.onmap = True Then
                                    If ai.game.Data.MapObj(0).HexObj(loc.x, loc.y).Regime <> ai.game.Data.Turn Then
                                        If ai.game.Data.MapObj(0).HexObj(loc.x, loc.y).UnitCounter > -1 Then
                                            temp4 += 1
                                        End If
                                    End If
                                Else
                                    temp4 += 1
                                End If

                                If loc2.onmap = True Then
                                    If ai.game.Data.MapObj(0).HexObj(loc2.x, loc2.y).Regime <> ai.game.Data.Turn Then
                                        If ai.game.Data.MapObj(0).HexObj(loc2.x, loc2.y).UnitCounter > -1 Then
                                            temp5 += 1
                                        End If
                                    End If
                                Else
                                    temp5 += 1
                                End If
                            Next

                            If temp4 = 3 And temp4 > temp5 Then
                                retParameter = retParameter & "*Abandon exposed position3: +" & (20 + CInt(Math.Abs(val2 * 0.05) / (front.units.counter + 1))).ToString
                                val2 += 20 + CInt(Math.Abs(val2 * 0.05) / (front.units.counter + 1))
                            ElseIf temp4 = 4 And temp4 > temp5 Then
                                retParameter = retParameter & "*Abandon exposed position4: +" & (100 + CInt(Math.Abs(val2 * 0.2) / (front.units.counter + 1))).ToString
                                val2 += 100 + CInt(Math.Abs(val2 * 0.2) / (front.units.counter + 1))
                            ElseIf temp4 >= 5 And temp4 > temp5 Then
                                retParameter = retParameter & "*Abandon exposed position5: +" & (200 + CInt(Math.Abs(val2 * 0.35) / (front.units.counter + 1))).ToString
                                val2 += 200 + CInt(Math.Abs(val2 * 0.35) / (front.units.counter + 1))
                            End If
                        End If

                        ' Moving from a supplied origin to a hex that stays own but is out of
                        ' supply after the enemy reply costs 125 at ProdBonus 100 or more and 425
                        ' otherwise; in each case half of |val2| / (counter + 1)^(1/4) is added to
                        ' the charge.
                        If (tempMatrix2.Value(realX2, realY2) > ai.VAR_SUPPLY_MAXIMUM_RANGE And tempMatrix.Value(realX2, realY2) = 1) AndAlso tempMatrix2.Value(origX, origY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If Not (ai.GetRegime(ai.map.HexObj(GetRealX(realX2), realY2 + Top).Regime) = ai.GetGameDataTurn()) And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                    retParameter = retParameter & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    val2 -= 125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                Else
                                    retParameter = retParameter & "*MoveOutOfSup: -" & (425 + CInt(Math.Abs(val2 * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    val2 -= 425 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                End If
                            ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                    retParameter = retParameter & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    val2 -= 125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                Else
                                    retParameter = retParameter & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    val2 -= 125 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                End If
                            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                retParameter = retParameter & "*MoveOutOfSup: -" & (425 + CInt(Math.Abs(val2 * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 -= 425 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            Else
                                retParameter = retParameter & "*MoveOutOfSup: -" & (425 + CInt(Math.Abs(val2 * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                val2 -= 425 + CInt(Math.Abs(val2 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            End If
                        End If

                        ' A destination that is still own but lies at 999 or more in
                        ' friendlySupplyIdeal costs 50 plus the unit's whole share of |val2|.
                        If friendlySupplyIdeal.Value(realX2, realY2) >= 999 And tempMatrix.Value(realX2, realY2) = 1 Then
                            retParameter = retParameter & "*MoveOutOfIDEALSup: -" & (50 + CInt(Math.Abs(val2) / (front.units.counter + 1))).ToString
                            val2 -= 50 + CInt(Math.Abs(val2) / (front.units.counter + 1))
                        End If
                    End If
                End If
                moveStep += 1
            Loop Until moveStep > 2
        Next i

        ' val2 is capped only from above before it joins Score; very negative plans keep their
        ' full penalty.
        If val2 > 99000 Then val2 = 99000
        Score += CInt(val2)

        ' Flat penalties apply when the blended own out-of-supply ratio rose: a rise of 0.08 costs
        ' 1000, and more than 0.3 costs 6000.
        If initEncRatio1 - finalEncRatio1 < 0 Then
            If initEncRatio1 - finalEncRatio1 < -0.3 Then
                Score -= 6000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.2 Then
                Score -= 4000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.1 Then
                Score -= 2000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.05 Then
                Score -= 1000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.02 Then
                Score -= 500
            ElseIf initEncRatio1 - finalEncRatio1 < -0.01 Then
                Score -= 250
            Else
                Score -= 0
            End If
        End If

        ' tempWeight is |Score| / 10 but at least 400 (Score 9000 gives 900, Score 2000 gives
        ' 400); it scales the schwerpunkt and spread terms.
        tempWeight = Math.Abs(Math.Max(400, Math.Abs(CInt(Score / 10))))
        If tempWeight < 200 Then
            tempWeight = 200
        End If

        'Scoring for schwerpunkt attack!
        schwerpunktScore = 0
        ' Schwerpunkt scores only when the destination sum beats the origin sum: tempWeight * def
        ' / max(20, att). Example: 900 * 60 / 20 = 2700, which an offensive front of strength 4.3
        ' and ratio 1 raises by 1.5 to 4050.
        If SchwerPuntDefUnits > SchwerPuntAttUnits Then
            schwerpunktScore = CInt(tempWeight * (SchwerPuntDefUnits / Math.Max(20, SchwerPuntAttUnits)))
        End If

        If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso schwerpunktScore > 0 Then
            If front.AverageStrength >= 4.7 Or front.UnitCountRatio >= 1.5F Then
                schwerpunktScore = CInt(schwerpunktScore * 3.5)
            ElseIf front.AverageStrength >= 4.5 Or front.UnitCountRatio >= 1.5F Then
                schwerpunktScore = CInt(schwerpunktScore * 2.5)
            ElseIf front.AverageStrength >= 4.2 Or front.UnitCountRatio >= 1.2F Then
                schwerpunktScore = CInt(schwerpunktScore * 1.5)
            ElseIf front.AverageStrength >= 3.9 Or front.UnitCountRatio >= 1 Then
                schwerpunktScore = CInt(schwerpunktScore * 1.25)
            End If
        End If

        ' Sand usage compresses the score to the power 0.75. The logged value precedes the
        ' defensive third, the pocket-cleaning tripling and the zone-type-2 halving that follow.
        If schwerpunktScore > 0 And front.sandUsage = True Then
            schwerpunktScore = CInt(schwerpunktScore ^ 0.75)
        End If

        retParameter = retParameter & "*Schwerpunkt (" & (realX2 + Left).ToString & "," & (realY2 + Top).ToString & "): +" & schwerpunktScore.ToString
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            schwerpunktScore = CInt(schwerpunktScore / 3)
        End If

        If front.PocketCleaning = True And schwerpunktScore > 0 Then
            schwerpunktScore *= 3
        End If

        If ai.VAR_ZONES_TYPE = 2 Then
            schwerpunktScore = CInt(schwerpunktScore / 2)
        End If

        Score += schwerpunktScore

        ' Weak offensive fronts in zone type 1 add schwerpunktScore a second time, scaled by 100 /
        ' strengthModifier.
        If front.strengthModifier > 0 And front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
            Score += CInt(schwerpunktScore * 100 / front.strengthModifier)
        End If

        If front.sandUsage = True And (ScoreFriendlyAfterMove > 0 Or ScoreFriendlyOutOfArea > 0) Then

            ' sandWeight is at least 6400, or at most 800 with VAR_CONSISTENT_OPPORTUNITY. The
            ' out-of-area share costs five times this (stance values 2, 1 and 4) or three times
            ' it: a quarter out at 6400 costs 8000.
            sandWeight = Math.Abs(Math.Max(6400, Math.Abs(Score)))

            If ai.VAR_CONSISTENT_OPPORTUNITY = True Then
                sandWeight = Math.Abs(Math.Min(800, Math.Abs(Score)))
            End If

            sandRatio = CSng(ScoreFriendlyOutOfArea / (ScoreFriendlyAfterMove + ScoreFriendlyOutOfArea))

            'DefUnitsOutside take away
            If sandRatio > 0 Then
                If front.Stance = DC2Enumerations.FrontStance.Defensive Or front.Stance = 1 Or front.Stance = 4 Then
                    Score -= CInt(sandWeight * 5 * sandRatio)
                    retParameter = retParameter & "*SAND_OutOfArea: -" & CInt(sandWeight * sandRatio * 5).ToString
                Else
                    Score -= CInt(sandWeight * 3 * sandRatio)
                    retParameter = retParameter & "*SAND_OutOfArea: -" & CInt(sandWeight * sandRatio * 3).ToString
                End If
            End If

            'Find average size within defending units on the front
            temp2 = 0
            For i = 0 To front.units.counter
                temp3 = front.units.unr(i)
                temp2 += DrawMod.TGame.Data.UnitObj(temp3).TempUnitPowerAbs
            Next

            If temp2 > 0 Then
                temp2 = CInt(temp2 / (front.units.counter + 1))
            End If

            If front.Stance = DC2Enumerations.FrontStance.Defensive And Not IsNothing(objectiveHexes) And temp2 > 0 Then

                temp = 0
                sandScore = 0

                For i = 0 To objectiveHexes.counter
                    temp = 0
                    If objectiveHexes.coord(i).data1 > 0 Then

                        temp += CInt(CInt(sandWeight / (1.1 * (objectiveHexes.counter + 1))) * (Math.Min(Math.Max(1, objectiveHexes.coord(i).data1), temp2) / temp2))

                        If objectiveHexes.coord(i).data1 >= temp2 * 1.5 Then
                            temp += CInt(sandWeight / (objectiveHexes.counter + 1))
                        ElseIf objectiveHexes.coord(i).data1 >= temp2 Then
                            temp += CInt(sandWeight / (1.1 * (objectiveHexes.counter + 1)))
                        ElseIf objectiveHexes.coord(i).data1 >= temp2 / 2 Then
                            temp += CInt(sandWeight / (1.2 * (objectiveHexes.counter + 1)))
                        ElseIf objectiveHexes.coord(i).data1 >= temp2 / 4 Then
                            temp += CInt(sandWeight / (1.3 * (objectiveHexes.counter + 1)))
                        ElseIf objectiveHexes.coord(i).data1 >= temp2 / 6 Then
                            temp += CInt(sandWeight / (1.4 * (objectiveHexes.counter + 1)))
                        End If

                        ' A data2 of 1 divides the score accumulated so far by 10 before this
                        ' hex's amount is added, so objective order affects the total.
                        If objectiveHexes.coord(i).data2 = 1 Then
                            sandScore = CInt(sandScore / 10)
                        End If

                        sandScore += temp

                    End If

                Next
                retParameter = retParameter & "*SAND_DefUnitsOnObjectives: +" & sandScore.ToString
                Score += sandScore
            End If

        End If

        'Important for default moves that there isn't a local point that is dangerous and therefore chosen.
        If front.FrontType = 1 And front.AverageStrength < 4.5 Then
            ' After MakeSpreadMatrix, each supplied front-area hex compares
            ' Sqrt(spreadMatrixEnemy) with Sqrt(spreadMatrixEnemyFull), both times a weight of 20
            ' or VP + 20. Example: 100 and 25 with weight 20 give 200 and 100, adding half of
            ' tempWeight, or a quarter for the other owner.
            MakeSpreadMatrix()

            spreadFull = 0
            spreadLocal = 0
            spreadScore = 0

            For realX = 0 To Width
                For realY = 0 To Height
                    If FrontArea.Value(realX, realY) = front.FrontID AndAlso tempMatrix2.Value(realX, realY) < 999 Then

                        spreadValid = True
                        If doDefaultScore = True AndAlso (origEnemyDistance.Value(realX, realY) <= 2 And ai.game.Data.MapObj(0).HexObj(realX + Left, realY + Top).Location = -1) Then
                            spreadValid = False
                        End If

                        If tempMatrix2.Value(realX, realY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            spreadValid = False
                        End If

                        If spreadValid = True Then

                            If tempMatrix2.Value(realX, realY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                spreadWeight = 20
                            Else
                                spreadWeight = 10
                            End If

                            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                If tempMatrix.Value(realX, realY) = 2 Then
                                    spreadWeight = vpMatrix.Value(realX, realY) + 20
                                End If
                            ElseIf tempMatrix.Value(realX, realY) = 1 Then
                                spreadWeight = vpMatrix.Value(realX, realY) + 20
                            End If

                            spreadFull = CInt(Math.Sqrt(spreadMatrixEnemyFull.Value(realX, realY)) * spreadWeight)
                            spreadLocal = CInt(Math.Sqrt(spreadMatrixEnemy.Value(realX, realY)) * spreadWeight)

                            If spreadFull > 0 AndAlso spreadLocal < spreadFull Then
                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                    If tempMatrix.Value(realX, realY) = 2 Then
                                        spreadScore += CInt((spreadFull - spreadLocal) / spreadFull * tempWeight)
                                    Else
                                        spreadScore += CInt((spreadFull - spreadLocal) / spreadFull * tempWeight / 2)
                                    End If
                                ElseIf tempMatrix.Value(realX, realY) = 1 Then
                                    spreadScore += CInt((spreadFull - spreadLocal) / spreadFull * tempWeight)
                                Else
                                    spreadScore += CInt((spreadFull - spreadLocal) / spreadFull * tempWeight / 2)
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' The total is compressed by a power (0.4 or 0.6 offensive, 0.75 otherwise) and
            ' divided by Sqrt(move count), then pressed through tempWeight bands and capped at 5
            ' times. Example: 10000 defensive gives 1000; three moves give 577; tempWeight 400
            ' gives 400 + 142 = 542.
            If spreadScore > 0 Then

                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        spreadScore = CInt(spreadScore ^ 0.4)
                    Else
                        spreadScore = CInt(spreadScore ^ 0.6)
                    End If

                    If front.AverageStrength >= 4.3 Then
                        spreadScore = CInt(spreadScore / 4)
                    ElseIf front.AverageStrength >= 3.9 Then
                        spreadScore = CInt(spreadScore / 2)
                    ElseIf front.AverageStrength >= 3.65 Then
                        spreadScore = CInt(spreadScore / 1.5)
                    End If
                Else
                    spreadScore = CInt(spreadScore ^ 0.75)
                End If

                If MoveList.Counter > 0 Then
                    spreadScore = CInt(spreadScore / Math.Sqrt(MoveList.Counter + 1))
                End If

                If spreadScore > tempWeight Then
                    spreadScore = tempWeight + CInt((spreadScore - tempWeight) * 0.8)
                End If

                If spreadScore > CInt(tempWeight * 1.5) Then
                    spreadScore = CInt(tempWeight * 1.5) + CInt((spreadScore - tempWeight * 1.5) * 0.6)
                End If
                If spreadScore > tempWeight * 2 Then
                    spreadScore = tempWeight * 2 + CInt((spreadScore - tempWeight * 2) * 0.4)
                End If
                If spreadScore > CInt(tempWeight * 2.5) Then
                    spreadScore = CInt(tempWeight * 2.5) + CInt((spreadScore - tempWeight * 2.5) * 0.2)
                End If
                If spreadScore > tempWeight * 3 Then
                    spreadScore = tempWeight * 3 + CInt((spreadScore - tempWeight * 3) * 0.01)
                End If
                If spreadScore > tempWeight * 4 Then
                    spreadScore = tempWeight * 4 + CInt((spreadScore - tempWeight * 4) * 0.05)
                End If

                If spreadScore > tempWeight * 5 Then
                    spreadScore = tempWeight * 5
                End If

                retParameter = retParameter & "*SpreadScore +" & spreadScore.ToString
                Score += spreadScore
            End If
        End If

        'Worsen MOVE  CODE!
        If ai.game.Data.RuleVar(399) > 0 Then
            ' The vigor penalty base is |Score| ^ 0.75 but at least 500, with shares falling from
            ' all of it below vigor 33 to 1.5% below 87. RuleVar(470) multiplies it by 2 to 4
            ' after round 4, and offensive fronts multiply again. Example: Score 4000 gives 503;
            ' vigor 50 gives 191, doubled offensively to 382.
            For i = 0 To MoveList.Counter

                If MoveList.Move(i).MoveTo.onmap = True Or MoveList.Move(i).AttackOn.onmap = True Then
                    vigorBase = Math.Max(300, CInt(Math.Abs(Score) ^ 0.75))
                    If vigorBase < 500 Then
                        vigorBase = 500
                    End If

                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    vigor = ai.game.HandyFunctionsObj.GetAverageVigor(unitNr)

                    temp = 0

                    If vigor < 33 Then
                        temp = vigorBase * 1
                    ElseIf vigor < 48 Then
                        temp = CInt(vigorBase * 0.6)
                    ElseIf vigor < 55 Then
                        temp = CInt(vigorBase * 0.38)
                    ElseIf vigor < 62 Then
                        temp = CInt(vigorBase * 0.22)
                    ElseIf vigor < 67 Then
                        temp = CInt(vigorBase * 0.12)
                    ElseIf vigor < 72 Then
                        temp = CInt(vigorBase * 0.07)
                    ElseIf vigor < 82 Then
                        temp = CInt(vigorBase * 0.04)
                    ElseIf vigor < 87 Then
                        temp = CInt(vigorBase * 0.015)
                    End If

                    If ai.game.Data.RuleVar(470) > 0 AndAlso ai.game.Data.Round > 4 Then
                        If ai.game.Data.Round <= 8 Then
                            temp *= 2
                        ElseIf ai.game.Data.Round <= 12 Then
                            temp *= 3
                        Else
                            temp *= 4
                        End If
                    End If

                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        If vigor < 66 Then
                            temp *= 2
                        Else
                            temp = CInt(temp * 1.5)
                        End If
                    End If

                    If vigor < 90 And temp > 0 Then
                        retParameter = retParameter & " ,Worsen-Vigor penalty: -" & temp.ToString
                        Score -= temp
                    End If
                End If

                'Retreating units lose defense and attacking units lose entrenchment
                If MoveList.Move(i).MoveTo.onmap = True Or MoveList.Move(i).AttackOn.onmap = True Then

                    ' Entrenchment loss applies only to moves made from a hex that is supplied
                    ' after the enemy reply; the penalty base is |Score|, floored at 250 for
                    ' defensive fronts and 200 for others.
                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    realX2 = ai.game.Data.UnitObj(unitNr).X - Left
                    realY2 = ai.game.Data.UnitObj(unitNr).Y - Top

                    If tempMatrix2.Value(realX2, realY2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then

                        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                            If MoveList.Move(i).IsArt = False Or MoveList.Move(i).MoveTo.onmap = True Then

                                entrenchBase = Math.Abs(Score)
                                If entrenchBase < 250 Then
                                    entrenchBase = 250
                                End If

                                entrench = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(unitNr, -1)

                                'Avoid retreat to be the worst if not needed.
                                If doDefaultScore = True Then
                                    If ai.game.Data.Round <= 1 And front.sandUsage = False Then
                                        temp = CInt(entrenchBase * 1 * entrench / 100)
                                    ElseIf ai.game.Data.Round <= 3 And front.sandUsage = False Then
                                        temp = CInt(entrenchBase * 0.8 * entrench / 100)
                                    ElseIf front.sandUsage = True Then

                                        If enemyDistance.Value(realX2, realY2) <= 1 Then
                                            temp = CInt(entrenchBase * 0.55 * entrench / 100)
                                        ElseIf enemyDistance.Value(realX2, realY2) <= 2 Then
                                            temp = CInt(entrenchBase * 0.45 * entrench / 100)
                                        ElseIf enemyDistance.Value(realX2, realY2) <= 4 Then
                                            temp = CInt(entrenchBase * 0.35 * entrench / 100)
                                        Else
                                            temp = CInt(entrenchBase * 0.25 * entrench / 100)
                                        End If
                                    Else
                                        temp = CInt(entrenchBase * 0.55 * entrench / 100)
                                    End If
                                Else
                                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                        If enemyDistance.Value(realX2, realY2) <= 1 Then
                                            temp = CInt(entrenchBase * 0.3 * entrench / 100)
                                        Else
                                            temp = CInt(entrenchBase * 0.15 * entrench / 100)
                                        End If
                                    ElseIf enemyDistance.Value(realX2, realY2) <= 1 Then
                                        temp = CInt(entrenchBase * 0.15 * entrench / 100)
                                    Else
                                        temp = CInt(entrenchBase * 0.05 * entrench / 100)
                                    End If
                                    temp = CInt(entrenchBase * 0.4 * entrench / 100)
                                End If

                                If isUnitThatReallyNeedsProtection(unitNr) = True Then
                                    temp = CInt(entrenchBase * 0.5 * entrench / 100)
                                End If

                                ' When others share the unit's hex, any defensive line unit among
                                ' them cancels the penalty. Otherwise their average entrenchment,
                                ' scaled down when their power is below the unit's, divides it:
                                ' others at 60 against the unit's 80 exceed 66%, so the penalty is
                                ' divided by 7.
                                If DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y).UnitCounter > 0 Then

                                    stackEntrench = 0
                                    stackPower = 0
                                    defLineUnits = 0
                                    temp4 = 0
                                    For temp2 = 0 To DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y).UnitCounter
                                        temp3 = DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y).UnitList(temp2)
                                        If temp3 <> unitNr Then
                                            stackEntrench += ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(temp3, -1)
                                            stackPower += ai.game.Data.UnitObj(temp3).TempUnitPower
                                            temp4 += 1
                                            If ai.game.HandyFunctionsObj.IsDefensiveLineUnit(temp3) = True Then
                                                defLineUnits += 1
                                            End If
                                        End If
                                    Next

                                    If defLineUnits > 0 Then
                                        temp = 0
                                    End If

                                    If temp4 > 0 Then
                                        stackEntrench = CInt(stackEntrench / temp4)
                                        If stackPower < ai.game.Data.UnitObj(unitNr).TempUnitPower Then
                                            stackEntrench = CInt(stackEntrench * stackPower / ai.game.Data.UnitObj(unitNr).TempUnitPower)
                                        End If

                                        If stackEntrench > entrench * 0.9 Then
                                            temp = CInt(temp / 10)
                                        ElseIf stackEntrench > entrench * 0.66 Then
                                            temp = CInt(temp / 7)
                                        ElseIf stackEntrench > entrench * 0.5 Then
                                            temp = CInt(temp / 3)
                                        End If
                                    End If
                                End If

                                retParameter = retParameter & " ,Lose-Entr penalty: -" & temp.ToString
                                Score -= temp
                            End If
                        ElseIf (front.Stance = DC2Enumerations.FrontStance.Offensive Or front.Stance = 1 Or front.Stance = DC2Enumerations.FrontStance.Sandbag) AndAlso (MoveList.Move(i).IsArt = False Or MoveList.Move(i).MoveTo.onmap = True) Then

                            ' Offensive-type stances pay a share that falls as average strength
                            ' rises, from 30% down to 3%: Score 1000, entrenchment 50 and strength
                            ' 4.0 cost 65.
                            entrenchBaseAtt = Math.Abs(Score)
                            If entrenchBaseAtt < 200 Then
                                entrenchBaseAtt = 200
                            End If

                            entrenchAtt = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(unitNr, -1)

                            If front.AverageStrength > 4.6 Then
                                temp = CInt(entrenchBaseAtt * 0.03 * entrenchAtt / 100)
                            ElseIf front.AverageStrength > 4.2 Then
                                temp = CInt(entrenchBaseAtt * 0.08 * entrenchAtt / 100)
                            ElseIf front.AverageStrength > 3.9 Then
                                temp = CInt(entrenchBaseAtt * 0.13 * entrenchAtt / 100)
                            ElseIf front.AverageStrength > 3.7 Then
                                temp = CInt(entrenchBaseAtt * 0.17 * entrenchAtt / 100)
                            ElseIf front.AverageStrength > 3.4 Then
                                temp = CInt(entrenchBaseAtt * 0.25 * entrenchAtt / 100)
                            Else
                                temp = CInt(entrenchBaseAtt * 0.3 * entrenchAtt / 100)
                            End If

                            retParameter = retParameter & " ,Lose-Entr penalty: -" & temp.ToString
                            Score -= temp

                        End If
                    End If
                End If
            Next

        End If

        If ai.VAR_DEBUG_ON = False Then
            retParameter = "x"
        End If

        ' With debugging on, the names of units that have a MoveTo are appended; logString and the
        ' return value then carry the same text.
        If ai.VAR_DEBUG_ON = True And MoveList.Counter > -1 Then
            retParameter = retParameter & "..... UNITS: "
            For i = 0 To MoveList.Counter
                unitNr = -1
                If MoveList.Move(i).MoveTo.onmap = True Then
                    unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    retParameter = retParameter & ai.game.Data.UnitObj(unitNr).Name & ","
                End If
            Next
        End If

        logString = retParameter

        Return retParameter

    End Function
End Class
