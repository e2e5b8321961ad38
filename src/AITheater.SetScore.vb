' Scores one candidate set of orders for a single front: the result goes into the Score field, and
' the debug log is both returned and stored in logString. Optional what-if edits, such as a
' simulated defensive-line split, change Owner and allTroops first. Stacking and front-line shape
' are then rated on start and end positions. Clones of the owner and troop matrices then run
' through a schedule of averaging passes and GetEnemyMove simulations gated by
' stanceFacingEnemyModifier. Supply ratios and held hexes are snapshotted along the way and
' compared with init values held in fields, and per-move bonuses and penalties follow before all
' terms join Score.
Imports System.Math
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class AITheater

    ''' <summary>
    ''' Nothing is returned as a number: the score goes to Score and the return value is the log
    ''' text. AttackX = -2 lets an empty move list past the no-moves check and is then reset to -1.
    ''' dlmSplitUnitNr &gt; -1 simulates splitting that unit into neighbouring hexes.
    ''' dlmDirectionType 0 tries all six directions, while 1, 2 and 3 allow only directions 1/4, 2/5
    ''' and 3/6. slowEnemyAction skips two GetEnemyMove calls, adds one averaging pass and
    ''' temporarily raises the simulation gate.
    ''' </summary>
    Public Function SetScore(doLog As Boolean, Optional IsAttack As Boolean = False, Optional AttackX As Integer = -1, Optional AttackY As Integer = -1, Optional RetreatToEnmDist As Integer = -1, Optional dlmSplitUnitNr As Integer = -1, Optional slowEnemyAction As Boolean = False, Optional dlmDirectionType As Integer = 0) As String

        ' Log collects labelled score components for debugging; when debug is off it is replaced
        ' by "x" just before returning.
        Dim Log As String
        Dim strctCoord As Coordinate
        Dim tempCoord As Coordinate
        Dim nb As Coordinate
        Dim tCoord1, tCoord2, frontCenter As Coordinate
        Dim i, j, k, X, Y As Integer
        Dim tempInt, tempInt2, tempInt3, tempInt4, tempInt5 As Integer
        Dim posX, posY, tX, tY, tX2, tY2, fromX, fromY As Integer
        Dim nTWidth, tWidth As Integer
        Dim enmAllOut, enmFrontOut As Single
        Dim enmDistMod As Single
        Dim unitList As AIUnitList
        ' maxDistGain is the largest single padded distance reduction of any moved unit; it is
        ' added into distRatio and picks the defensive distance coefficients.
        Dim maxDistGain As Integer
        Dim tMoveLimit2, tMoveLimit3 As Boolean
        Dim initialPower, initialPower2, initialPower3, initialPower4 As Single
        Dim finalPower1, finalPower3 As Single
        Dim considerDLMunstacking As Boolean
        Dim splitTargets As CoordList
        Dim tempMovCost As AIMatrix
        Dim tempvolume As Boolean
        Dim totWeight2 As Single
        Dim counterJ As Integer
        Dim tHexes, tHexesEnemy As Integer
        Dim totWeight1 As Integer
        ' schwerpunktPowerAfter and belowSchwerpunktPowerWithoutMod hold schwerpunktMatrix sums at
        ' destinations and at starts. belowSchwerpunktTotPower and totWeight2 hold the padded
        ' enemy-distance sums before and after the moves.
        Dim schwerpunktPowerAfter As Integer
        Dim tempOwner2 As AIMatrix
        Dim tempSupply As AIMatrix
        Dim listPass As Integer
        Dim counterE, counterF As Integer
        Dim belowSchwerpunktTotPower As Single
        Dim belowSchwerpunktPowerWithoutMod As Integer
        Dim tempbArt As Boolean
        Dim frontX, frontY As Integer
        Dim considerStackChanges As Boolean
        Dim defLineStackChangeWeight As Double
        Dim counterUnits As Integer
        Dim scoreStackChangeBonus As Integer
        Dim frontCenterOfMass As CoordList
        Dim doTheEnemyMove As Integer
        Dim manChangeComponentsAbs, manChangeContactAbs, manChangeImmHexesAbs, manChangeManHexesAbs As Integer
        Dim originalDimensionArea As Double
        Dim lineDataValid As Boolean
        Dim stanceFacingEnemyModifier As Integer
        Dim enemyUnitHexTaken As Single
        Dim pointScoreBonus As Integer
        Dim ftempInt As Single
        Dim initHexesTot2 As Integer
        ' Keeps own supply on the post-move owner before any enemy simulation; the intercept test
        ' compares units against it.
        Dim supplyBeforeEnemyMove As AIMatrix
        Dim tempUnr As Integer
        Dim maxScore3 As Integer
        Dim splitPower, currentUnrPos, candidateCount As Integer
        Dim scoreList As SimpleList
        Dim splitAvailable, splitCount, weightSegment, splitAmount As Integer
        Dim foundArtMove, foundNonArtMove As Boolean
        Dim move As AIMove
        Dim moveObj As AIMove
        Dim moveList1 As AIMoveList
        Dim unr, nx, ny, nx2, ny2 As Integer
        Dim stackChange, pairWeight, unstackChange, unstackC, unstackBonus As Integer
        Dim areaWeight As Double
        Dim startEnd() As Integer
        Dim components(), lineHexes(), largestComponent(), mannedHexes() As Integer
        Dim dimensionArea() As Double
        Dim frontShapeChange, contactCount, pass, plainSize As Integer
        Dim mannedBool(,) As Boolean
        Dim visited(,) As Boolean
        Dim toTransformMatrix As AIMatrix
        Dim queue As Queue(Of Integer)
        Dim gx, gy, contactNeighbours, dirctn, componentSize, coord, cx2, cy2 As Integer
        Dim tInt, tInt2 As Integer
        Dim manStackScore As Integer
        Dim areaRatio As Single
        Dim postComponents, postLargest, postLost, postManned, postShapeScore, postLineHexes As Integer
        Dim postDimensionArea As Double
        Dim distWeight As Integer
        Dim tmatrixTo2, befMatrix As AIMatrix
        Dim maxEnemyBonus, hexDifference As Integer
        Dim singleList1 As SimpleList
        Dim inZone, outZone, point1, hexWeight As Integer
        Dim defZoneBonus As Single
        Dim zoneHistogram() As Integer
        Dim factorX As Integer
        Dim distRatio, unitRatioFactor As Single
        Dim attackDivisor As Integer
        Dim scoreAtackBonus, artAttackBonus, scoreRetreatHexBonus As Single
        Dim behindDLMsplit, behindDLM2 As Boolean
        Dim penaltyNear, penaltyMid, penaltyFar, interceptCount, interceptSum As Integer
        Dim interceptBase, pointScoreBonus2 As Single
        Dim protWeight, protWeightFull, stackFactor As Single
        Dim scorePass As Integer
        Dim baseIsOutstacked As Boolean
        ' Makes each unit's stack points count only once in the overstack sum, even when it has
        ' several moves.
        Dim countedUnitIds As HashSet(Of Integer)
        Dim x3, y3, stackPts, tempUnr2, overStackPenalty As Integer
        Dim neighbourFront As AIFront
        Dim outsideShare As Single
        Dim sandBase, sandBonus As Integer
        Dim spreadFull, pointWeight, spreadPart, specSpreadValue As Integer
        Dim considerHex As Boolean
        Dim vigor, vigorBase, entrench, entrBase, defLineCount, entrSum, powerSum As Integer

        Dim transformedSupply As AIMatrix
        Dim transformedSupplyEnm As AIMatrix
        Dim ownerInitialBeforeAlgo As AIMatrix
        Dim trInitialBeforeAlgo As AIMatrix
        ' Snapshot naming: the a values are taken mid-simulation, the b values later, and the
        ' unsuffixed fields at the end. All three are blended into the final ratios.
        Dim finalEncRatio1a, finalEncRatio2a, finalEncRatio3a, finalEncRatio4a As Single
        Dim finalEncRatio1b, finalEncRatio2b As Single
        Dim tHexes2, tHexes2Tot, tHexes3, tHexes3Tot As Integer

        ' expandedTroops starts as a clone of allTroops processed by
        ' ExpandAndAddValueForSameOwner2 against Owner. It is read and rewritten only in the
        ' breakthrough step near the end of the simulation.
        Dim expandedTroops As AIMatrix = allTroops.Clone
        expandedTroops.ExpandAndAddValueForSameOwner2(999999, Owner, 1)

        ' tookNonFriendlyHex is only switched on here, never off. That happens for a regime with
        ' ProdBonus 250 or more, or 100 or more on a map under 10000 hexes (90 by 100 = 9000
        ' qualifies). When set, it lets the later ResetOwner calls run on the simulated matrices.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 Then
            tookNonFriendlyHex = True
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso Map.MapWidth * Map.MapHeight < 10000 Then
            tookNonFriendlyHex = True
        End If

        ' splitTargets stays empty unless a split is simulated; each entry is later marked as
        ' occupied in the post-move stack state.
        splitTargets = New CoordList

        ' Simulated split of a defensive-line unit: part of its power is moved out of its hex into
        ' the best neighbouring hexes. This changes allTroops and Owner for the rest of the
        ' scoring.
        If dlmSplitUnitNr > -1 Then
            splitPower = 0

            ' The power available for splitting is the raw power raised by the average defensive
            ' modifier; 90% of that is scaled by SupplyConsume percent and a fixed 10% is added.
            ' Example: 100 power with +20% defence gives 120; SupplyConsume 50 gives
            ' CInt(120*0.9*0.5) = 54 plus CInt(12) = 12, so 66.
            splitPower = DrawMod.TGame.Data.UnitObj(dlmSplitUnitNr).TempUnitPowerWithoutMatrixAbs
            splitPower += CInt(splitPower * (DrawMod.TGame.HandyFunctionsObj.GetAverageDefensiveMod(dlmSplitUnitNr) / 100))
            splitPower = CInt(splitPower * 0.9 * (DrawMod.TGame.Data.UnitObj(dlmSplitUnitNr).SupplyConsume / 100)) + CInt(splitPower * 0.1)

            currentUnrPos = front.units.FindUnrSlot(dlmSplitUnitNr)

            ' Matrix coordinates of the splitting unit; X and Y stay the source hex for the power
            ' transfer below.
            X = ai.game.Data.UnitObj(dlmSplitUnitNr).X - Left
            Y = ai.game.Data.UnitObj(dlmSplitUnitNr).Y - Top

            ' candidateCount starts at 1, so a value above 1 means at least one neighbour
            ' qualified.
            candidateCount = 1
            scoreList = New SimpleList

            For i = 1 To 6
                ' Type 0 accepts every direction; types 1, 2 and 3 each accept just one pair of
                ' directions.
                If dlmDirectionType = 0 Or (dlmDirectionType = 1 And (i = 1 Or i = 4)) Or (dlmDirectionType = 2 And (i = 2 Or i = 5)) Or (dlmDirectionType = 3 And (i = 3 Or i = 6)) Then

                    strctCoord = ai.game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
                    If strctCoord.onmap AndAlso (strctCoord.x <= Width And strctCoord.y <= Height) Then
                        ' A neighbour normally has to lie in this front's area. When a direction
                        ' type is forced, any on-matrix neighbour may take part.
                        If FrontArea.Value(strctCoord.x, strctCoord.y) = front.FrontID Or dlmDirectionType > 0 Then
                            nTWidth = 1
                            ' On a defensive front, a neighbour that itself touches a hex with
                            ' FrontArea value 0 gets nTWidth 10. Its weight is then multiplied by
                            ' 11 instead of 2.
                            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                For j = 1 To 6
                                    tempCoord = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(strctCoord.x, strctCoord.y, 0, j)
                                    If (tempCoord.onmap And tempCoord.x <= Width And tempCoord.y <= Height) AndAlso FrontArea.Value(tempCoord.x, tempCoord.y) = 0 Then
                                        nTWidth = 10
                                    End If
                                Next
                            End If

                            ' Own hexes qualify only if their current troops are below a third of
                            ' splitPower. Their weight is enemyPressureFull times
                            ' FriendlyBottleneck times (nTWidth+1), and the key x*1000+y
                            ' identifies the hex.
                            If Owner.Value(strctCoord.x, strctCoord.y) = 1 And allTroops.Value(strctCoord.x, strctCoord.y) < splitPower / 3 Then
                                candidateCount += 1
                                tWidth = enemyPressureFull.Value(strctCoord.x, strctCoord.y) * FriendlyBottleneck.Value(strctCoord.x, strctCoord.y)
                                scoreList.Add(strctCoord.x * 1000 + strctCoord.y, tWidth * (nTWidth + 1), strctCoord.x, strctCoord.y, i, 0, 0, True, False)
                            ElseIf Owner.Value(strctCoord.x, strctCoord.y) = 2 And allTroops.Value(strctCoord.x, strctCoord.y) < splitPower / 9 Then
                                candidateCount += 1
                                scoreList.Add(strctCoord.x * 1000 + strctCoord.y, 999999 + (nTWidth * 1000), strctCoord.x, strctCoord.y, i, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next i

            If candidateCount > 1 Then

                If scoreList.Counter < 0 Then
                    Score = -9999999
                    logString = "DLM split: no eligible neighbouring hex."
                    Return logString
                End If

                ' Sorted highest weight first, so Data1/Data2 at index 0 give the best target hex.
                scoreList.ReverseSortHighSpeed(False)

                ' weightSegment is the number of equal shares the power is cut into: 2 normally, 3
                ' when DefensiveLineCanSplit allows it. One share stays in the source hex, so at
                ' most weightSegment-1 targets are used, and never more than the candidates
                ' listed.
                weightSegment = 2
                If ai.game.HandyFunctionsObj.DefensiveLineCanSplit(dlmSplitUnitNr, 2) Then weightSegment = 3
                splitCount = System.Math.Min(weightSegment - 1, scoreList.Counter + 1)

                ' The moved amount cannot exceed what allTroops holds at the source. Example:
                ' splitPower 90, 120 troops at the source and weightSegment 3 give splitAmount 30.
                ' Two targets each gain 30 and the source keeps 60.
                splitAvailable = System.Math.Min(System.Math.Max(0, splitPower), System.Math.Max(0, allTroops.Value(X, Y)))
                splitAmount = CInt(Math.Floor(splitAvailable / weightSegment))

                ' A zero share, such as splitAvailable 2 cut into three, leaves nothing to move,
                ' so the candidate is rejected with the sentinel score.
                If splitAmount <= 0 Then
                    Score = -9999999
                    logString = "DLM split: insufficient simulated power."
                    Return logString
                End If

                For j = 0 To splitCount - 1
                    strctCoord.x = scoreList.Data1(j)
                    strctCoord.y = scoreList.Data2(j)
                    splitTargets.AddCoord(strctCoord.x, strctCoord.y, 0)

                    ' Moving the share and marking the target as own means every later matrix
                    ' reading, including supply and the enemy simulation, sees the split.
                    allTroops.Value(X, Y) = allTroops.Value(X, Y) - splitAmount
                    allTroops.Value(strctCoord.x, strctCoord.y) = allTroops.Value(strctCoord.x, strctCoord.y) + splitAmount
                    Owner.Value(strctCoord.x, strctCoord.y) = 1
                Next

            End If
        End If

        ' When Data.Product is 6, Score is reset to a base band before everything else is added. A
        ' non-artillery attack lifts it above 500 using a compressed copy of the incoming Score;
        ' otherwise it is a flat 500. Example with Score 999: offensive with VAR_ZONES_TYPE 1
        ' gives 600 + CInt(1000^0.66) = 695, and other offensive fronts give 550 + 32 = 582.
        If DrawMod.TGame.Data.Product = 6 Then
            foundNonArtMove = False
            foundArtMove = False
            For i = MoveList.Counter To 0 Step -1
                move = MoveList.Move(i)
                If move.AttackOn.onmap Then
                    If move.IsArt Then
                        foundArtMove = True
                    Else
                        foundNonArtMove = True
                    End If
                End If
            Next

            If foundNonArtMove Then
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        Score = 600 + CInt((System.Math.Max(1, Score) + 1) ^ 0.66)
                    Else
                        Score = 550 + CInt(System.Math.Sqrt(System.Math.Max(1, Score) + 1))
                    End If
                Else
                    Score = 500 + CInt(System.Math.Sqrt(System.Math.Max(1, Score) + 1))
                End If

            ElseIf foundArtMove Then
                Score = 500
            ElseIf MoveList.Counter > -1 Then
                Score = 500
            Else
                Score = 500
            End If
        End If

        ' An empty move list has nothing to score and is rejected. The exceptions are a caller
        ' passing AttackX -2 and a simulated split, since the split alone changes the position.
        If MoveList.Counter = -1 And AttackX <> -2 And dlmSplitUnitNr <= -1 Then
            Score = -9999999
            logString = "NO MOVES = NO SCORE"
            Return "NO MOVES = NO SCORE"
        End If

        scoreStackChangeBonus = 0

        ' Stack and front-shape terms apply only to FrontType 1 fronts that are Defensive or
        ' Offensive and not in RealRetreat. AndAlso binds tighter than OrElse, so the two stance
        ' tests form one clause.
        considerStackChanges = CBool(If(front.FrontType <> 1 OrElse front.Stance <> DC2Enumerations.FrontStance.Defensive AndAlso front.Stance <> DC2Enumerations.FrontStance.Offensive OrElse front.RealRetreat, False, True))

        defLineStackChangeWeight = 1.0
        ' Offensive fronts count stacking and shape changes at half weight.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then defLineStackChangeWeight = 0.5

        ' These arrays are indexed like front.units, and Max(0, …) keeps one slot when the list is
        ' empty. In fUnrPosX/Y, index 0 holds the start hex and index 1 the hex after the move.
        counterUnits = System.Math.Max(0, front.units.counter)
        Dim fUnrChangeStackFlag(counterUnits) As Boolean
        Dim fUnrChangeStackLeadFlag(counterUnits) As Boolean
        Dim fUnrHistorical(counterUnits) As Integer
        Dim fUnrPosX(1, counterUnits) As Integer
        Dim fUnrPosY(1, counterUnits) As Integer

        ' slotFinalOccupied(0, …) marks hexes held before the moves and (1, …) after them.
        ' lineHexAfterMove records the post-move line hexes so the post-enemy pass can re-test
        ' exactly those.
        Dim slotFinalOccupied(1, Width, Height) As Boolean
        Dim lineHexAfterMove(Width, Height) As Boolean
        originalDimensionArea = 0
        manChangeImmHexesAbs = 0
        manChangeManHexesAbs = 0
        manChangeComponentsAbs = 0
        manChangeContactAbs = 0
        lineDataValid = False

        ' Fills start and end positions for each tracked unit. HQs, units with TempCategory 4 and
        ' units that really need protection are left out and never count as manning a hex.
        If considerStackChanges AndAlso front.units.counter >= 0 Then

            For i = 0 To front.units.counter

                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
                If unr >= 0 Then
                    If ai.game.Data.UnitObj(unr).IsHQ Then Continue For
                    If ai.game.Data.UnitObj(unr).TempCategory <> 4 Then
                        If isUnitThatReallyNeedsProtection(unr) Then Continue For

                        If ai.game.Data.UnitObj(unr).TempUnitPowerWithoutMatrixAbs > 0 AndAlso ai.game.Data.UnitObj(unr).X >= 0 AndAlso ai.game.Data.UnitObj(unr).Y >= 0 Then
                            nx = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                            ny = ai.game.Data.UnitObj(unr).Y - Top

                            ' Both positions start at the current hex, so a unit without a
                            ' qualifying move counts as staying put.
                            If nx >= 0 AndAlso nx <= Width AndAlso ny >= 0 AndAlso ny <= Height Then

                                fUnrChangeStackFlag(i) = True
                                fUnrChangeStackLeadFlag(i) = ai.game.Data.UnitObj(unr).defLineModeHisID > -1
                                fUnrHistorical(i) = ai.game.Data.UnitObj(unr).Historical
                                fUnrPosX(0, i) = nx
                                fUnrPosY(0, i) = ny
                                fUnrPosX(1, i) = nx
                                fUnrPosY(1, i) = ny

                                ' Only the last non-air move of the unit in MoveList is
                                ' considered. It moves the end position only if the unit's lowest
                                ' action points cover MoveCostMove to that hex. A target outside
                                ' the matrix ends the search with the unit treated as staying.
                                For j = MoveList.Counter To 0 Step -1
                                    move = MoveList.Move(j)
                                    If move.UnitAIid = front.units.AIid(i) AndAlso Not move.IsAir Then
                                        If Not move.MoveTo.onmap Then Continue For
                                        nx2 = GetMatrixX(move.MoveTo.x)
                                        ny2 = move.MoveTo.y - Top
                                        If nx2 < 0 OrElse nx2 > Width OrElse ny2 < 0 OrElse ny2 > Height Then Exit For
                                        If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) >= MoveCostMove(i).Value(nx2, ny2) Then
                                            fUnrPosX(1, i) = nx2
                                            fUnrPosY(1, i) = ny2
                                        End If
                                        Exit For
                                    End If
                                Next

                                ' Marks both the start hex and the end hex for the two shape
                                ' passes.
                                For k = 0 To 1
                                    slotFinalOccupied(k, fUnrPosX(k, i), fUnrPosY(k, i)) = True
                                Next

                            End If
                        End If
                    End If
                End If

            Next

            ' Split targets count as occupied only in the post-move state, where the split power
            ' now sits.
            For k = 0 To splitTargets.counter
                slotFinalOccupied(1, splitTargets.coord(k).x, splitTargets.coord(k).y) = True
            Next

        End If

        considerDLMunstacking = False

        ' Stack cost: every pair of units that both carry a defensive-line history id adds 140 for
        ' each state in which they share a hex. The amount is 440 when they share a non-negative
        ' Historical value. This is skipped during a split simulation.
        If considerStackChanges And dlmSplitUnitNr < 0 AndAlso front.units.counter >= 0 Then
            startEnd = New Integer(1) {}

            For i = 0 To front.units.counter - 1
                If fUnrChangeStackFlag(i) Then
                    If Not fUnrChangeStackLeadFlag(i) Then Continue For
                    For j = i + 1 To front.units.counter

                        If fUnrChangeStackFlag(j) Then
                            If Not fUnrChangeStackLeadFlag(j) Then Continue For

                            pairWeight = 140
                            If fUnrHistorical(i) >= 0 AndAlso fUnrHistorical(i) = fUnrHistorical(j) Then
                                pairWeight += 300
                            End If

                            For k = 0 To 1
                                If fUnrPosX(k, i) = fUnrPosX(k, j) AndAlso fUnrPosY(k, i) = fUnrPosY(k, j) Then
                                    startEnd(k) += pairWeight
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' Positive when stacking goes down. Example: two lead units with the same Historical,
            ' stacked before and apart after, give 440 - 0, scored +440 on defence and +220 on
            ' offence.
            stackChange = CInt(defLineStackChangeWeight * (startEnd(0) - startEnd(1)))
            scoreStackChangeBonus += stackChange
            Log = Log & " ,DLMStackChange:" & stackChange.ToString & " [cost " & startEnd(0).ToString & "->" & startEnd(1).ToString & "]"

            ' Only when the total stack cost fell does the separate unstack bonus below run.
            considerDLMunstacking = startEnd(1) < startEnd(0)
        End If

        ' Unstack bonus: pairs that started in the same hex and end in different hexes earn 150,
        ' or 450 with a shared Historical. unstackC counts them for the log.
        If considerStackChanges And considerDLMunstacking And dlmSplitUnitNr < 0 AndAlso front.units.counter >= 0 Then
            unstackBonus = 0
            unstackC = 0

            For i = 0 To front.units.counter - 1
                If fUnrChangeStackFlag(i) Then
                    If Not fUnrChangeStackLeadFlag(i) Then Continue For

                    For j = i + 1 To front.units.counter
                        If fUnrChangeStackFlag(j) Then
                            If Not fUnrChangeStackLeadFlag(j) Then Continue For

                            If fUnrPosX(0, i) = fUnrPosX(0, j) AndAlso fUnrPosY(0, i) = fUnrPosY(0, j) Then

                                If fUnrPosX(1, i) <> fUnrPosX(1, j) OrElse fUnrPosY(1, i) <> fUnrPosY(1, j) Then
                                    pairWeight = 150
                                    If fUnrHistorical(i) >= 0 AndAlso fUnrHistorical(i) = fUnrHistorical(j) Then
                                        pairWeight += 300
                                    End If
                                    unstackBonus += pairWeight
                                    unstackC += 1
                                End If
                            End If
                        End If

                    Next
                End If
            Next

            unstackChange = CInt(defLineStackChangeWeight * unstackBonus)
            scoreStackChangeBonus += unstackChange
            Log = Log & " ,DLMUnstackBonus:" & unstackChange.ToString & " [separated pairs " & unstackC.ToString & "]"
        End If

        ' Front-shape comparison. Pass 0 reads origOwner with start positions and pass 1 reads
        ' Owner with end positions, so the same line measure is taken on both states.
        If considerStackChanges And front.units.counter >= 0 Then

            areaWeight = 150

            dimensionArea = New Double(1) {}
            lineHexes = New Integer(1) {}
            mannedHexes = New Integer(1) {}
            largestComponent = New Integer(1) {}
            components = New Integer(1) {}

            For pass = 0 To 1
                '1 = post movement, 0 = initial

                toTransformMatrix = origOwner
                If pass = 1 Then toTransformMatrix = Owner
                mannedBool = New Boolean(Width, Height) {}
                visited = New Boolean(Width, Height) {}
                contactCount = 0
                queue = New Queue(Of Integer)
                ' plainSize packs a cell into one integer as gx*plainSize+gy; integer division and
                ' Mod recover gx and gy in the flood fill.
                plainSize = Height + 1

                For gx = 0 To Width
                    For gy = 0 To Height
                        ' A line hex is an own, non-sea hex of this front or its extra-defend area
                        ' with at least one in-matrix, non-sea neighbour that qualifies. A
                        ' neighbour qualifies if it is enemy-owned, has FrontArea 0, or is
                        ' enemy-owned in Owner within origEnemyDistance 3. contactCount sums those
                        ' neighbours over all line hexes.
                        If FrontArea.Value(gx, gy) = front.FrontID OrElse frontAreaForExtraDefend.Value(gx, gy) = front.FrontID Then
                            If toTransformMatrix.Value(gx, gy) = 1 Then
                                If ai.game.Data.LandscapeTypeObj(Map.HexObj(GetRealX(gx), gy + Top).LandscapeType).IsSea Then Continue For

                                contactNeighbours = 0
                                For dirctn = 1 To 6
                                    nb = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(gx), gy + Top, 0, dirctn)
                                    If nb.onmap Then
                                        nx2 = GetMatrixX(nb.x)
                                        ny2 = nb.y - Top
                                        If nx2 >= 0 AndAlso nx2 <= Width AndAlso ny2 >= 0 AndAlso ny2 <= Height Then
                                            If ai.game.Data.LandscapeTypeObj(Map.HexObj(nb.x, nb.y).LandscapeType).IsSea Then Continue For
                                            If toTransformMatrix.Value(nx2, ny2) = 2 OrElse FrontArea.Value(nx2, ny2) = 0 OrElse (Owner.Value(nx2, ny2) = 2 And origEnemyDistance.Value(nx2, ny2) < 4) Then
                                                contactNeighbours += 1
                                            End If
                                        End If
                                    End If
                                Next
                                If contactNeighbours <> 0 Then
                                    lineHexes(pass) += 1
                                    contactCount += contactNeighbours
                                    If pass = 1 Then lineHexAfterMove(gx, gy) = True

                                    ' A line hex is manned when a tracked unit sits there in this
                                    ' pass's state.
                                    If slotFinalOccupied(pass, gx, gy) Then
                                        mannedBool(gx, gy) = True
                                        mannedHexes(pass) += 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                ' Breadth-first flood fill over manned line hexes using hex neighbours. Each
                ' unvisited start cell opens a new component, and visited stops a cell being
                ' counted twice. largestComponent keeps the biggest size.
                For gx = 0 To Width
                    For gy = 0 To Height
                        If mannedBool(gx, gy) Then
                            If visited(gx, gy) Then Continue For
                            components(pass) += 1
                            componentSize = 0
                            visited(gx, gy) = True
                            queue.Enqueue(gx * plainSize + gy)

                            Do While queue.Count > 0
                                coord = queue.Dequeue
                                cx2 = coord \ plainSize
                                cy2 = coord Mod plainSize
                                componentSize += 1

                                For dirctn = 1 To 6
                                    nb = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(cx2), cy2 + Top, 0, dirctn)
                                    If nb.onmap Then
                                        nx2 = GetMatrixX(nb.x)
                                        ny2 = nb.y - Top
                                        If nx2 >= 0 AndAlso nx2 <= Width AndAlso ny2 >= 0 AndAlso ny2 <= Height AndAlso mannedBool(nx2, ny2) Then
                                            If visited(nx2, ny2) Then Continue For
                                            visited(nx2, ny2) = True
                                            queue.Enqueue(nx2 * plainSize + ny2)
                                        End If
                                    End If
                                Next
                            Loop

                            largestComponent(pass) = System.Math.Max(largestComponent(pass), componentSize)
                        End If
                    Next
                Next

                ' Shape score: 1200 times the manned share of line hexes, plus areaWeight for each
                ' manned hex beyond the first of its component, minus 15 per line hex and 4 per
                ' contact. Example: 10 line hexes with 6 manned in 2 components and 14 contacts
                ' give 720 + 600 - 150 - 56 = 1114.
                If lineHexes(pass) > 0 Then
                    dimensionArea(pass) = 1200.0 * mannedHexes(pass) / lineHexes(pass) + areaWeight * System.Math.Max(0, mannedHexes(pass) - components(pass)) - 15.0 * lineHexes(pass) - 4.0 * contactCount
                End If

                ' The post-move contact count is kept for the post-enemy shape score further down.
                If pass = 1 Then manChangeContactAbs = contactCount
            Next

            ' Post-move figures are stored for the later post-enemy comparison; without a line
            ' after the move, that comparison is skipped.
            If lineHexes(1) > 0 Then
                originalDimensionArea = dimensionArea(1)
                manChangeImmHexesAbs = lineHexes(1)
                manChangeManHexesAbs = mannedHexes(1)
                manChangeComponentsAbs = components(1)
                lineDataValid = True
            End If

            frontShapeChange = 0
            ' The change in shape score between the two states is computed only when both have a
            ' line. It is then tripled for defensive fronts and raised by half for offensive ones.
            If lineHexes(0) > 0 AndAlso lineHexes(1) > 0 Then frontShapeChange = CInt(defLineStackChangeWeight * (dimensionArea(1) - dimensionArea(0)))

            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                frontShapeChange *= 3
            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                frontShapeChange = CInt(frontShapeChange * 1.5)
            End If

            scoreStackChangeBonus += frontShapeChange
            Log = Log & " ,FrontShapeChange:" & frontShapeChange.ToString & " [hexes " & lineHexes(0).ToString & "->" & lineHexes(1).ToString & "; manned " & mannedHexes(0).ToString & "->" & mannedHexes(1).ToString & "; largest " & largestComponent(0).ToString & "->" & largestComponent(1).ToString & "; components " & components(0).ToString & "->" & components(1).ToString & "]"

        End If

        ' stanceFacingEnemyModifier gates the enemy simulation: each later block runs only while
        ' the modifier is below its threshold. A higher value therefore means fewer averaging
        ' passes and fewer GetEnemyMove rounds. Non-offensive fronts start at 0.
        stanceFacingEnemyModifier = 0
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            ' On VAR_ZONES_TYPE 1, offensive fronts get a tier from average strength, unit-count
            ' ratio and out-of-supply percentage. After the minus 1 and plus 1 below, an offensive
            ' front ends between 1 and 3: tier 3 stays 3, and no tier gives 1.
            If ai.VAR_ZONES_TYPE = 1 Then
                If front.AverageStrength >= 5 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 15 Then
                    stanceFacingEnemyModifier = 3
                ElseIf front.AverageStrength >= 4.66 And front.UnitCountRatio > 0.75 And front.StatAvgPercentageOutOfSupply < 20 Then
                    stanceFacingEnemyModifier = 2
                ElseIf front.AverageStrength >= 4.33 And front.UnitCountRatio > 0.66 And front.StatAvgPercentageOutOfSupply < 25 Then
                    stanceFacingEnemyModifier = 1
                ElseIf front.AverageStrength >= 4 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 30 Then
                    stanceFacingEnemyModifier = 1
                End If
            End If

            stanceFacingEnemyModifier = System.Math.Max(stanceFacingEnemyModifier - 1, 0)
        End If
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then stanceFacingEnemyModifier += 1

        stanceFacingEnemyModifier = System.Math.Min(stanceFacingEnemyModifier, 3)

        ' EnemyMoveLimit covers every enemy unit not already attacked by a non-artillery move in
        ' this list. Each hex it can reach (cost below 999) gets the unit's power times (100 -
        ' cost) percent, floored at 10 percent. Example: power 200 adds 140 at cost 30 and 20 at
        ' cost 95. The sum then goes through Percentify, and later code compares it with
        ' thresholds such as 2, 10 and 30.
        If EnemyUnitCounter > -1 Then

            EnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)

            For i = 0 To EnemyUnitCounter
                tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(i))
                fromX = ai.game.Data.UnitObj(tempUnr).X
                fromY = ai.game.Data.UnitObj(tempUnr).Y

                doTheEnemyMove = 1
                For j = 0 To MoveList.Counter
                    move = MoveList.Move(j)
                    If Not IsNothing(move.AttackOn) AndAlso move.AttackOn.onmap AndAlso Not move.IsArt AndAlso (move.AttackOn.x = fromX And move.AttackOn.y = fromY) Then
                        doTheEnemyMove = 0
                    End If
                Next

                If doTheEnemyMove = 1 Then

                    For X = 0 To Width
                        For Y = 0 To Height
                            If EnemyMoveCost(i).Value(X, Y) < 999 Then
                                tempInt = 100 - EnemyMoveCost(i).Value(X, Y)
                                If 10 > tempInt Then tempInt = 10
                                EnemyMoveLimit.Value(X, Y) = EnemyMoveLimit.Value(X, Y) + CInt(ai.game.Data.UnitObj(tempUnr).TempUnitPower * tempInt / 100)
                            End If
                        Next
                    Next

                End If
            Next

            EnemyMoveLimit.Percentify()
        End If

        ' The -2 sentinel has served its purpose at the no-moves check and is treated as -1 from
        ' here on.
        If AttackX = -2 Then AttackX = -1

        ' enemyDistance is refreshed from enemyUnitDistance on every call and is read in matrix
        ' coordinates.
        enemyDistance = enemyUnitDistance.Clone

        ' tempOwner2 is derived from Owner through three matrix helpers. It is read only at the
        ' artillery target hex, both as a threshold (<= 1) and as a divisor.
        tempOwner2 = Owner.Clone

        tempOwner2.RemoveValuesByMask(Owner, 2, -1)
        tempOwner2.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        tempOwner2.SetAllValuesSubtractWith(1)

        transformedSupply = New AIMatrix(ai, Width, Height, Top, Left)
        transformedSupplyEnm = New AIMatrix(ai, Width, Height, Top, Left)
        tempSupply = Nothing
        tempMovCost = Nothing
        maxDistGain = 0
        schwerpunktPowerAfter = 0
        belowSchwerpunktPowerWithoutMod = 0
        counterE = 0
        counterF = 0
        frontCenterOfMass = New CoordList
        belowSchwerpunktTotPower = 0
        totWeight2 = 0
        tempvolume = False

        ' tempvolume flags a weak defensive front under VAR_ZONES_TYPE 2; the strength limit falls
        ' as rounds pass, and 1.9 applies at any round. Example: strength 2.05 at round 3 fails
        ' the first two tests and matches the 2.1 / round 4 branch. The flag later damps distance
        ' and hex terms and boosts out-of-supply terms.
        If ai.VAR_ZONES_TYPE = 2 Then
            If front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.3 And ai.game.Data.Round <= 1 Then
                tempvolume = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.2 And ai.game.Data.Round <= 2 Then
                tempvolume = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2.1 And ai.game.Data.Round <= 4 Then
                tempvolume = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 2 And ai.game.Data.Round <= 8 Then
                tempvolume = True
            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength <= 1.9 Then
                tempvolume = True
            End If
        End If

        ' Own supply on the post-move Owner. A copy is kept because transformedSupply is
        ' recomputed on the simulated owners later.
        EnsureSupplyMatrixFast(transformedSupply, Owner, 1, tempSupply)

        supplyBeforeEnemyMove = transformedSupply.Clone

        ' Drops moves whose MoveTo lies beyond the matrix's right or bottom edge or has negative
        ' map coordinates. Walking backwards keeps the remaining indices valid after MoveList is
        ' replaced by a rebuilt list without entry i.
        For i = MoveList.Counter To 0 Step -1
            move = MoveList.Move(i)

            If move.MoveTo.onmap Then
                posX = move.MoveTo.x
                posY = move.MoveTo.y

                If GetMatrixX(posX) <= Width And posY - Top <= Height And posX >= 0 And posY >= 0 Then
                    Continue For
                End If

                moveList1 = New AIMoveList
                For j = 0 To MoveList.Counter
                    If j <> i Then moveList1.AddMove(MoveList.Move(j))
                Next
                MoveList = moveList1
            End If
        Next

        ' tempbArt stays True only if every move examined is artillery. frontX/frontY take the
        ' matrix position of the last artillery attack target with x above 0 and drive the
        ' artillery stack bonus.
        tempbArt = True
        frontX = -1
        frontY = -1
        If MoveList.Counter = -1 Then tempbArt = False

        For i = 0 To front.units.counter
            tempInt2 = front.units.AIid(i)
            tempInt = ai.game.HandyFunctionsObj.GetUnitByAIid(tempInt2)

            posX = ai.game.Data.UnitObj(tempInt).X - Left
            posY = ai.game.Data.UnitObj(tempInt).Y - Top
            tX = posX
            tY = posY
            tX2 = posX
            tY2 = posY

            For j = 0 To MoveList.Counter
                move = MoveList.Move(j)

                If Not move.IsArt Then tempbArt = False
                If move.IsArt And move.AttackOn.x > 0 Then
                    frontX = move.AttackOn.x - Left
                    frontY = move.AttackOn.y - Top
                End If
                ' The destination is finalTo if set, otherwise MoveTo. An attack-only move leaves
                ' tX,tY at the start hex and records its target in tX2,tY2.
                If move.UnitAIid = tempInt2 Then
                    If move.finalTo.onmap Then
                        tX = move.finalTo.x - Left
                        tY = move.finalTo.y - Top
                    ElseIf move.MoveTo.onmap Then
                        tX = move.MoveTo.x - Left
                        tY = move.MoveTo.y - Top
                    ElseIf move.AttackOn.onmap Then
                        tX2 = move.AttackOn.x - Left
                        tY2 = move.AttackOn.y - Top
                    End If
                End If
            Next

            If tX = -1 Then
                tX = posX
                tY = posY
            End If

            If tX <= -1 Then
                tX = posX
                tY = posY
            End If

            If tY <= -1 Then
                tX = posX
                tY = posY
            End If

            ' Only certain units contribute to the distance sums: those in supply at their start,
            ' moving to a hex of this front's attack area that is in the front area or has
            ' FrontArea 0, and not needing heavy protection.
            If transformedSupply.Value(posX, posY) < ai.VAR_SUPPLY_25PERCENT_RANGE And FrontAreaForAttack.Value(tX, tY) = front.FrontID And Not isUnitThatReallyNeedsProtection(tempInt) And (FrontArea.Value(tX, tY) = front.FrontID Or FrontArea.Value(tX, tY) = 0) Then

                ' Distances are padded where Advance is low or the hex lies outside the attack
                ' area, with larger pads at the destination; each side is then clamped to at most
                ' 15 above the other. Example: start distance 3 with Advance 0 gives 33, and
                ' destination distance 1 with Advance 2 gives 21, a gain of 12.
                tInt = enemyDistance.Value(posX, posY)
                tInt2 = enemyDistance.Value(tX, tY)

                If Advance.Value(posX, posY) < 1 Then tInt += 20
                If Advance.Value(tX, tY) < 1 Then tInt2 += 30

                If Advance.Value(posX, posY) < 3 Then tInt += 10
                If Advance.Value(tX, tY) < 3 Then tInt2 += 20

                If FrontAreaForAttack.Value(posX, posY) <> front.FrontID Then tInt += 15
                If FrontAreaForAttack.Value(tX, tY) <> front.FrontID Then tInt2 += 25

                If tInt > tInt2 + 15 Then
                    tInt = tInt2 + 15
                End If
                If tInt2 > tInt + 15 Then
                    tInt2 = tInt + 15
                End If

                ' Moved units add (1+distance)*100 before and after the move, and the ratio of the
                ' two sums later rewards closing on the enemy. FrontType 3 fronts scale each term
                ' by (100 - Advance) percent. The example above adds 3400 before and 2200 after.
                If Not tempvolume Or enemyDistance.Value(posX, posY) >= 3 Or front.Stance = DC2Enumerations.FrontStance.Offensive Then

                    If Not (posX = tX And posY = tY) Then
                        tempInt3 = tInt - tInt2
                        If tempInt3 > maxDistGain Then
                            maxDistGain = tempInt3
                        End If

                        If front.FrontType = 3 Then
                            belowSchwerpunktTotPower += CInt((1 + tInt) * 100 * Max(0, 100 - Advance.Value(posX, posY)) / 100)
                            totWeight2 += CInt((1 + tInt2) * 100 * Max(0, 100 - Advance.Value(tX, tY)) / 100)
                        Else
                            belowSchwerpunktTotPower += ((1 + tInt) * 100)
                            totWeight2 += ((1 + tInt2) * 100)
                        End If
                    End If
                End If

                ' Defensive fronts of average strength 2.75 or more also add the padded distances
                ' of every qualifying unit, whether it moved or not.
                If front.Stance = DC2Enumerations.FrontStance.Defensive And front.AverageStrength >= 2.75 Then
                    belowSchwerpunktTotPower += tInt * 100
                    totWeight2 += tInt2 * 100
                End If
            End If
        Next

        ' finalOrigEnemyUnits counts enemy units in enemy hexes of this front after the moves,
        ' adding unit counter + 1 per hex. totWeight1 sums own troops in the front area before any
        ' simulated enemy response.
        finalOrigEnemyUnits = 0
        totWeight1 = 0
        For X = 0 To Width
            For Y = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(X), Top + Y).UnitCounter > -1 AndAlso (FrontArea.Value(X, Y) = front.FrontID And Owner.Value(X, Y) = 2) Then
                    finalOrigEnemyUnits = finalOrigEnemyUnits + ai.game.Data.MapObj(0).HexObj(GetRealX(X), Top + Y).UnitCounter + 1
                End If

                If FrontArea.Value(X, Y) = front.FrontID And Owner.Value(X, Y) = 1 Then
                    totWeight1 += allTroops.Value(X, Y)
                End If
            Next
        Next

        ' Out-of-supply ratios on the post-move Owner before the enemy simulation; they are
        ' compared later with initEncRatio5 and initEncRatio6.
        finalEncRatio5 = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, Owner, 1)
        finalEncRatio6 = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, Owner, 1)

        ' From here the simulation works on ownerInitialBeforeAlgo and trInitialBeforeAlgo. Owner
        ' and allTroops keep the post-move state for comparisons.
        ownerInitialBeforeAlgo = Owner.Clone
        trInitialBeforeAlgo = allTroops.Clone

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso ai.game.Data.RuleVar(455) > 0 AndAlso tookNonFriendlyHex Then
            ResetOwner(ownerInitialBeforeAlgo, trInitialBeforeAlgo, False)
        End If

        ' An artillery-only plan with a target gets an extra score from the target hex. Lower
        ' power-weighted entrenchment scores more, HQs multiply the score, and large stacks
        ' multiply it up to 270 times above 400 stacking points; each move's artillery percent
        ' then scales it down. Example: entrenchment 30 gives 75, one HQ makes 225, 150 stack
        ' points make 338, and an 80% artillery unit leaves 270.
        If tempbArt And frontX > 0 And frontY > 0 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, True, 1, 3, -1, -1, False, frontX, frontY, False)

            tempInt = DrawMod.TGame.HandyFunctionsObj.GetHexStackPts(frontX + Left, frontY + Top, 0)
            tempInt2 = 0
            tempInt3 = 0
            tempInt4 = 0
            manStackScore = 0
            For i = 0 To DrawMod.TGame.Data.MapObj(0).HexObj(frontX + Left, frontY + Top).UnitCounter
                j = DrawMod.TGame.Data.MapObj(0).HexObj(frontX + Left, frontY + Top).UnitList(i)
                If DrawMod.TGame.Data.UnitObj(j).IsHQ Then tempInt2 += 1
                tempInt3 += DrawMod.TGame.HandyFunctionsObj.GetAverageEntrench(j) * DrawMod.TGame.Data.UnitObj(j).TempUnitPowerAbs
                tempInt4 += DrawMod.TGame.Data.UnitObj(j).TempUnitPowerAbs
            Next
            tempInt5 = tempOwner2.Value(frontX, frontY)
            tempInt3 = CInt(tempInt3 / tempInt4)

            If tempInt3 < 25 Then
                manStackScore = 150
            ElseIf tempInt3 < 50 Then
                manStackScore = 75
            ElseIf tempInt3 < 100 Then
                manStackScore = 50
            ElseIf tempInt3 < 150 And tempInt5 <= 1 Then
                manStackScore = 75
            ElseIf tempInt3 < 200 And tempInt5 <= 1 Then
                manStackScore = 100
            ElseIf tempInt5 <= 1 Then
                manStackScore = 125
            Else
                manStackScore = 25
            End If
            ' A tempOwner2 value above 1 divides the base score; values below 1 are treated as 1.
            manStackScore = CInt(manStackScore / Max(1, tempInt5))

            If tempInt2 > 0 Then manStackScore = manStackScore * 3
            If tempInt2 > 1 Then manStackScore = manStackScore * 2

            If tempInt > 100 Then manStackScore = CInt(manStackScore * 1.5)
            If tempInt > 200 Then manStackScore = CInt(manStackScore * 3.0)
            If tempInt > 300 Then manStackScore = manStackScore * 6
            If tempInt > 400 Then manStackScore = manStackScore * 10

            ' Every move multiplies by its unit's artillery percent, so several moves compound the
            ' reduction.
            For i = 0 To MoveList.Counter
                j = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)

                tempInt5 = DrawMod.TGame.HandyFunctionsObj.GetArtPercent(j, False)
                manStackScore = CInt(manStackScore * tempInt5 / 100)
            Next
            Score += manStackScore
        End If

        ' First averaging passes on the simulated troops; lower modifiers run more of them.
        If stanceFacingEnemyModifier < 3 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 3, True, -1, -1, True)
        End If
        If stanceFacingEnemyModifier < 2 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 2, True, -1, -1, True)
        End If

        ' tHexes is the first of several held-hex counts blended into finalHexes; it reflects only
        ' these early averaging passes.
        tHexes = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
        ' tMoveLimit2 and tMoveLimit3 mark strong fronts: they skip some enemy simulation rounds
        ' and multiply several offensive terms. A supply source, a VP share of 66 or more, or a
        ' unit-count ratio above 1.66 clears both flags. A VP share of 50 or more clears only
        ' tMoveLimit3.
        tMoveLimit2 = False
        tMoveLimit3 = False
        If front.Strength >= 3.9 Then tMoveLimit2 = True
        If front.AverageStrength >= 4.55 Then tMoveLimit3 = True
        If front.hasSupplySource Or front.vpScoreAveragePercent >= 66 Then
            tMoveLimit2 = False
            tMoveLimit3 = False
        ElseIf front.vpScoreAveragePercent >= 50 Then
            tMoveLimit3 = False
        End If
        If front.UnitCountRatio > 1.66 Then
            tMoveLimit2 = False
            tMoveLimit3 = False
        ElseIf front.UnitCountRatio > 2.5 Then
            tMoveLimit3 = False
        End If

        ' The enemy prognosis mode shifts the gate. Positive modes raise the modifier, to at most
        ' 4 through these two steps, while negative modes lower it and clear a move-limit flag.
        ' slowEnemyAction adds one until the matching decrement further down.
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 And stanceFacingEnemyModifier < 4 Then stanceFacingEnemyModifier += 1
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 2 And stanceFacingEnemyModifier < 4 Then stanceFacingEnemyModifier += 1
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= -1 And stanceFacingEnemyModifier > 0 Then
            stanceFacingEnemyModifier -= 1
            tMoveLimit3 = False
        End If

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = -2 And stanceFacingEnemyModifier > 0 Then
            stanceFacingEnemyModifier -= 1
            tMoveLimit2 = False
        End If

        If slowEnemyAction Then stanceFacingEnemyModifier += 1

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 Or ai.game.Data.RuleVar(711) <= 1 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 60, -1, -1, True, -1, -1, False)
        End If

        If Not slowEnemyAction Then
            GetEnemyMove(7, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 1.0!)
        End If

        If stanceFacingEnemyModifier < 3 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 3, True, -1, -1, False)
        End If
        If Not slowEnemyAction And stanceFacingEnemyModifier < 1 Then
            GetEnemyMove(40, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, True, False, False, 1.0!)
        End If

        ' Post-enemy shape: re-tests the post-move line hexes against the simulated owner, so
        ' hexes the enemy simulation took away count as lost.
        If considerStackChanges Then

            If lineDataValid Then

                mannedBool = New Boolean(Width, Height) {}
                visited = New Boolean(Width, Height) {}
                postLineHexes = 0
                postManned = 0
                postComponents = 0
                postLargest = 0
                queue = New Queue(Of Integer)
                plainSize = Height + 1

                For gx = 0 To Width
                    For gy = 0 To Height
                        ' Only hexes that were line hexes after the move are examined again. A hex
                        ' that is still own-owned keeps its line status without re-checking
                        ' contacts.
                        If Not lineHexAfterMove(gx, gy) Then Continue For

                        If ownerInitialBeforeAlgo.Value(gx, gy) = 1 Then
                            postLineHexes += 1

                            If slotFinalOccupied(1, gx, gy) Then
                                mannedBool(gx, gy) = True
                                postManned += 1
                            End If
                        End If
                    Next
                Next

                For gx = 0 To Width
                    For gy = 0 To Height
                        If mannedBool(gx, gy) Then
                            If visited(gx, gy) Then Continue For

                            postComponents += 1
                            componentSize = 0
                            visited(gx, gy) = True
                            queue.Enqueue(gx * plainSize + gy)

                            Do While queue.Count > 0
                                coord = queue.Dequeue
                                cx2 = coord \ plainSize
                                cy2 = coord Mod plainSize
                                componentSize += 1

                                For dirctn = 1 To 6
                                    nb = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(cx2), cy2 + Top, 0, dirctn)
                                    If nb.onmap Then
                                        nx2 = GetMatrixX(nb.x)
                                        ny2 = nb.y - Top
                                        If nx2 >= 0 AndAlso nx2 <= Width AndAlso ny2 >= 0 AndAlso ny2 <= Height AndAlso mannedBool(nx2, ny2) Then
                                            If visited(nx2, ny2) Then Continue For
                                            visited(nx2, ny2) = True
                                            queue.Enqueue(nx2 * plainSize + ny2)
                                        End If
                                    End If
                                Next
                            Loop

                            postLargest = System.Math.Max(postLargest, componentSize)
                        End If
                    Next
                Next

                ' postLost is how many post-move line hexes the simulation flipped away.
                postLost = System.Math.Max(0, manChangeImmHexesAbs - postLineHexes)

                ' Uses the same shape formula on the original line count, with 5 per contact and
                ' 30 per lost hex. Example: 10 line hexes and 14 contacts before, with 8 surviving
                ' and 5 manned in 2 components, give 600 + 450 - 150 - 70 - 60 = 770. Against 1114
                ' that is -344.
                postDimensionArea = 1200.0 * postManned / System.Math.Max(1, manChangeImmHexesAbs) + 150.0 * System.Math.Max(0, postManned - postComponents) - 15.0 * manChangeImmHexesAbs - 5.0 * manChangeContactAbs - 30.0 * postLost

                postShapeScore = CInt(defLineStackChangeWeight * (postDimensionArea - originalDimensionArea))
                ' Only losses are scored; an improvement is clamped to 0.
                If postShapeScore > 0 Then postShapeScore = 0

                ' areaRatio is units per front hex, capped at 1, so thinly held fronts feel less
                ' of this penalty. Example: 20 units on 40 hexes give 0.5, so -344 stays -344 on
                ' defence (2 × 0.5) and becomes -172 on offence.
                areaRatio = 1.0!
                If front.FrontHexes > 0 And front.units.counter > -1 Then
                    areaRatio = CSng((front.units.counter + 1) / front.FrontHexes)
                End If
                If areaRatio > 1 Then areaRatio = 1.0!
                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                    postShapeScore = CInt(CSng(postShapeScore * (2.0! * areaRatio)))
                ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    postShapeScore = CInt(CSng(postShapeScore * (1.0! * areaRatio)))
                End If
                Score += postShapeScore

                Log = Log & " ,PostEnemyFrontShape:" & postShapeScore.ToString & " [line survived " & postLineHexes.ToString & "/" & manChangeImmHexesAbs.ToString & "; manned " & manChangeManHexesAbs.ToString & "->" & postManned.ToString & "; components " & manChangeComponentsAbs.ToString & "->" & postComponents.ToString & "; lost " & postLost.ToString & "]"

            End If

        End If

        ' The mid-simulation snapshot is taken only when ProdBonus is 100 or more. It covers
        ' supply for both sides on the simulated owner, own and enemy out-of-supply ratios, and
        ' held-hex counts. The sequential and parallel versions compute the same six values.
        If ai.VAR_DC5_ALGO_ALLOWED < 1 Then
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso tookNonFriendlyHex Then
                    ResetOwner(ownerInitialBeforeAlgo, trInitialBeforeAlgo, False)
                End If

                EnsureSupplyMatrixFast(transformedSupply, ownerInitialBeforeAlgo, 1, tempSupply)
                EnsureSupplyMatrixFast(transformedSupplyEnm, ownerInitialBeforeAlgo, 2, tempMovCost)

                finalEncRatio1a = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
                finalEncRatio2a = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)

                tHexes2 = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
                tHexes2Tot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
                finalEncRatio3a = GetTroopsRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
                finalEncRatio4a = GetTroopsFrontRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            End If
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            If ai.game.Data.RuleVar(455) > 0 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 AndAlso tookNonFriendlyHex Then
                ResetOwner(ownerInitialBeforeAlgo, trInitialBeforeAlgo, False)
            End If
            EnsureSupplyMatrixFast(transformedSupply, ownerInitialBeforeAlgo, 1, tempSupply)
            EnsureSupplyMatrixFast(transformedSupplyEnm, ownerInitialBeforeAlgo, 2, tempMovCost)
            ' Each lambda writes a different local and only reads the shared matrices;
            ' Parallel.Invoke returns after all six have finished.
            Dim tsksa As System.Action() = New System.Action(5) {}
            tsksa(0) = Sub() finalEncRatio1a = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsksa(1) = Sub() finalEncRatio2a = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsksa(2) = Sub() tHexes2 = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            tsksa(3) = Sub() tHexes2Tot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            tsksa(4) = Sub() finalEncRatio3a = GetTroopsRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            tsksa(5) = Sub() finalEncRatio4a = GetTroopsFrontRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            Parallel.Invoke(tsksa)
        End If

        ' A second artillery-target averaging pass, run with a different count argument than the
        ' first.
        If tempbArt And frontX > 0 And frontY > 0 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, True, 1, 1, -1, -1, False, frontX, frontY, False)
        End If

        ' Further averaging of the simulated troops, with argument 40 on defensive fronts and 10
        ' otherwise. The RuleVar(711) branches below pick between two parameter sets for the same
        ' gated passes.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 40, -1, -1, True, -1, -1, False)
        Else
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 10, -1, -1, True, -1, -1, False)
        End If
        If ai.game.Data.RuleVar(711) < 1 Then
            If stanceFacingEnemyModifier < 2 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 10, -1, 2, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 1 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 12, -1, 1, True, -1, -1, False)
            End If
        Else
            If stanceFacingEnemyModifier < 2 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 2, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 1 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 1, True, -1, -1, False)
            End If
        End If

        If ai.game.Data.RuleVar(711) < 1 Then
            If front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4.2 And ai.VAR_ZONES_TYPE = 1 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 90, Max(3, ai.VAR_GARRISON_RULE1_MIN_VP), -1, False, -1, -1, False)
            Else
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 90, 1, -1, False, -1, -1, False)
            End If
        End If

        ' Second round of simulated enemy moves; the second call is skipped on tMoveLimit2 fronts.
        If stanceFacingEnemyModifier < 3 Then
            GetEnemyMove(10, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, True, False, False, 1.0!)
            If Not tMoveLimit2 Then
                GetEnemyMove(4, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, True, True, 1.0!)
            End If
        End If
        trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 20, -1, -1, True, -1, -1, False)

        If slowEnemyAction Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 6, -1, -1, True, -1, -1, False)
        End If

        If ai.game.Data.RuleVar(711) < 1 Then
            If stanceFacingEnemyModifier < 3 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 8, -1, 4, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 2 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 10, -1, 3, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 1 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 12, -1, 2, True, -1, -1, False)
            End If
        Else
            If stanceFacingEnemyModifier < 3 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 4, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 2 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 3, True, -1, -1, False)
            End If
            If stanceFacingEnemyModifier < 1 Then
                trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 2, True, -1, -1, False)
            End If
        End If

        ' Only at ProdBonus 250 and above is ResetOwner applied at this stage.
        If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 AndAlso tookNonFriendlyHex Then
            ResetOwner(ownerInitialBeforeAlgo, trInitialBeforeAlgo, False)
        End If

        ' Second pass over the front's units. It sums power by where each unit ends, with counterE
        ' inside and counterF outside, for the sand term. It also builds frontCenterOfMass from
        ' objectives near each destination.
        For i = 0 To front.units.counter
            tempInt2 = front.units.AIid(i)
            tempInt = ai.game.HandyFunctionsObj.GetUnitByAIid(tempInt2)

            posX = ai.game.Data.UnitObj(tempInt).X - Left
            posY = ai.game.Data.UnitObj(tempInt).Y - Top
            tX = posX
            tY = posY
            tX2 = posX
            tY2 = posY

            For j = 0 To MoveList.Counter
                move = MoveList.Move(j)

                If move.UnitAIid = tempInt2 Then
                    If move.finalTo.onmap Then
                        tX = move.finalTo.x - Left
                        tY = move.finalTo.y - Top
                    ElseIf move.MoveTo.onmap Then
                        tX = move.MoveTo.x - Left
                        tY = move.MoveTo.y - Top
                    ElseIf move.AttackOn.onmap Then
                        tX2 = move.AttackOn.x - Left
                        tY2 = move.AttackOn.y - Top
                    End If
                End If
            Next

            If tX = -1 Then
                tX = posX
                tY = posY
            End If

            If FrontAreaForAttack.Value(tX, tY) = front.FrontID Or FrontAreaForAttack.Value(tX, tY) = front.FrontID Or FrontArea.Value(tX, tY) = front.FrontID Then
                counterE += DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs
            ElseIf FrontAreaForAttack.Value(tX, tY) = front.FrontID And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                counterF += CInt(DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs / 10)
            ElseIf FrontAreaForAttack.Value(tX, tY) = front.FrontID Then
                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                    counterF += CInt(DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs * 0.66)
                Else
                    counterF += CInt(DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs / 2)
                End If
            Else
                counterF += DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs
            End If

            tX2 = tX
            tY2 = tY

            ' For units that are not TempTopUnit, qualifying objectives within two columns and
            ' rows of the destination add the unit's power divided by (distance+1)^4. A qualifying
            ' objective lies in this front, in supply and in an own-owned hex. Objectives with
            ' data1 0 count only at the destination itself. Example: power 300 adds 300 at
            ' distance 0, 19 at distance 1 and 4 at distance 2.
            If Not DrawMod.TGame.Data.UnitObj(tempInt).TempTopUnit Then

                For tX = tX2 - 2 To tX2 + 2
                    For tY = tY2 - 2 To tY2 + 2
                        If (tX >= 0 And tY >= 0 And tX <= Width And tY <= Height) AndAlso (ai.frontMatrix.Value(tX + Left, tY + Top) = front.FrontID And transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE And Owner.Value(tX, tY) = 1) Then
                            For j = 0 To front.objectiveCounter
                                If ((front.objective(j).data1 = 0 And tX = tX2 And tY = tY2) Or front.objective(j).data1 = 1) AndAlso front.objective(j).x = tX + Left AndAlso front.objective(j).y = tY + Top Then
                                    distWeight = DrawMod.TGame.HandyFunctionsObj.Distance(tX, tY, 0, tX2, tY2, 0, 9999) + 1
                                    distWeight = distWeight * distWeight * distWeight * distWeight
                                    If distWeight < 1 Then distWeight = 1
                                    tempInt3 = frontCenterOfMass.FindSlot(tX + Left, tY + Top, 0)
                                    If tempInt3 = -1 Then
                                        frontCenterOfMass.AddCoord(tX + Left, tY + Top, 0, CInt(DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs / distWeight), front.objective(j).data1)
                                    Else
                                        frontCenterOfMass.coord(tempInt3).data1 = frontCenterOfMass.coord(tempInt3).data1 + CInt(DrawMod.TGame.Data.UnitObj(tempInt).TempUnitPowerAbs / distWeight)
                                        ' data2 keeps the highest objective data1 seen for that
                                        ' hex.
                                        frontCenterOfMass.coord(tempInt3).data2 = Max(frontCenterOfMass.coord(tempInt3).data2, front.objective(j).data1)
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

            End If

        Next

        ' Objectives with data1 below 1 are always listed, with zero weight if no unit reached
        ' them.
        For j = 0 To front.objectiveCounter
            If front.objective(j).data1 < 1 Then
                tempInt3 = frontCenterOfMass.FindSlot(front.objective(j).x, front.objective(j).y, 0)

                If tempInt3 = -1 Then
                    frontCenterOfMass.AddCoord(front.objective(j).x, front.objective(j).y, 0, 0, front.objective(j).data1)
                End If
            End If
        Next

        ' On defence, objectives the enemy barely reaches (BaseEnemyMoveLimit below 2) are
        ' dropped. The loop runs backwards because RemoveCoord shifts later entries.
        If front.Stance = DC2Enumerations.FrontStance.Defensive And EnemyUnitCounter > -1 Then
            For j = frontCenterOfMass.counter To 0 Step -1
                tempInt = frontCenterOfMass.coord(j).x - Left
                tempInt2 = frontCenterOfMass.coord(j).y - Top
                If (tempInt >= 0 And tempInt2 >= 0 And tempInt <= Width And tempInt2 <= Height) AndAlso BaseEnemyMoveLimit.Value(tempInt, tempInt2) < 2 Then
                    frontCenterOfMass.RemoveCoord(j)
                End If
            Next
        End If

        ' Supply is recomputed on the simulated owner for the second snapshot (1b, 2b, tHexes3).
        EnsureSupplyMatrixFast(transformedSupply, ownerInitialBeforeAlgo, 1, tempSupply)

        If ai.VAR_DC5_ALGO_ALLOWED < 1 Then
            finalEncRatio1b = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            finalEncRatio2b = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tHexes3 = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            tHexes3Tot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
        Else
            Dim tsks As System.Action() = New System.Action(3) {}
            tsks(0) = Sub() finalEncRatio1b = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsks(1) = Sub() finalEncRatio2b = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsks(2) = Sub() tHexes3 = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            tsks(3) = Sub() tHexes3Tot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            Parallel.Invoke(tsks)
        End If
        ' Without a first snapshot (ProdBonus below 100), the second snapshot stands in for it so
        ' the later blends have values.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            finalEncRatio1a = finalEncRatio1b
            finalEncRatio2a = finalEncRatio2b
            tHexes2 = tHexes3
            tHexes2Tot = tHexes3Tot
        End If

        ' The supply after this stage is kept in FriendlySupplyAfterEnemyMove when front.Stance
        ' equals 1.
        If front.Stance = 1 Then
            FriendlySupplyAfterEnemyMove = transformedSupply.Clone
        End If

        ' Undoes the slowEnemyAction increment, so the final passes use the unslowed gate.
        If slowEnemyAction Then stanceFacingEnemyModifier -= 1

        ' Final enemy rounds: lower modifiers run more GetEnemyMove calls at reduced weights of
        ' 0.66 and then 0.5. The later calls also require a positive ProdBonus.
        If stanceFacingEnemyModifier < 2 Then
            If Not tMoveLimit2 Then
                GetEnemyMove(3, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 0.66!)
            End If
            GetEnemyMove(4, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, True, False, False, 0.66!)
        End If
        trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 1, 5, -1, -1, True, -1, -1, False)

        If stanceFacingEnemyModifier < 2 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 12, -1, 3, True, -1, -1, False)
        End If
        If stanceFacingEnemyModifier < 1 Then
            trInitialBeforeAlgo = trInitialBeforeAlgo.AverageAndDivideValuesForSameRegime(1, ownerInitialBeforeAlgo, False, 2, 6, -1, 2, True, -1, -1, False)
        End If

        If stanceFacingEnemyModifier < 1 Then
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                GetEnemyMove(25, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 0.5!)
                If Not tMoveLimit2 Then
                    GetEnemyMove(30, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, True, False, False, 0.5!)
                End If
                If Not tMoveLimit2 Then
                    GetEnemyMove(35, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 0.5!)
                End If
                If Not tMoveLimit3 Then
                    GetEnemyMove(40, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, True, False, False, 0.5!)
                End If
            End If
        ElseIf stanceFacingEnemyModifier < 2 Then
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                GetEnemyMove(25, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 1.0!)

                If Not tMoveLimit2 Then
                    GetEnemyMove(35, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 0.5!)
                End If
            End If
        ElseIf stanceFacingEnemyModifier < 3 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
            GetEnemyMove(25, True, ownerInitialBeforeAlgo, trInitialBeforeAlgo, 1, False, False, False, 0.5!)
        End If

        ' Breakthrough step: an enemy hex in both Owner and the simulation flips an own
        ' neighbouring hex when its expandedTroops outnumber the neighbour's by 4, 8 or 12 times.
        ' The factor depends on FriendlyBottleneckIdealOwnFrontOnly at the neighbour: above 75,
        ' above 32, or lower. Half of the enemy's simulated troops go into the flipped hex.
        ' Example: enemy 900 against 200 with bottleneck 80 flips it (900 > 800). Both hexes then
        ' hold 450, and the weakened source meets later neighbours at that value.
        For X = 0 To Width
            For Y = 0 To Height
                If Owner.Value(X, Y) = 2 And expandedTroops.Value(X, Y) > 0 And ownerInitialBeforeAlgo.Value(X, Y) = 2 Then
                    For k = 0 To 5
                        nb = ai.TempHexNeighbour(X, Y, k)
                        If nb.onmap AndAlso (nb.x >= 0 And nb.y >= 0 And nb.x <= Width And nb.y <= Height) Then
                            If FriendlyBottleneckIdealOwnFrontOnly.Value(nb.x, nb.y) > 75 Then
                                If Owner.Value(nb.x, nb.y) = 1 And ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 1 Then
                                    If expandedTroops.Value(X, Y) > expandedTroops.Value(nb.x, nb.y) * 4 Then
                                        ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 2
                                        trInitialBeforeAlgo.Value(nb.x, nb.y) = trInitialBeforeAlgo.Value(nb.x, nb.y) + CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                        trInitialBeforeAlgo.Value(X, Y) = CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                        expandedTroops.Value(nb.x, nb.y) = CInt(expandedTroops.Value(X, Y) / 2)
                                        expandedTroops.Value(X, Y) = CInt(expandedTroops.Value(X, Y) / 2)
                                    End If
                                End If
                            ElseIf FriendlyBottleneckIdealOwnFrontOnly.Value(nb.x, nb.y) > 32 Then
                                If Owner.Value(nb.x, nb.y) = 1 And ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 1 Then
                                    If expandedTroops.Value(X, Y) > expandedTroops.Value(nb.x, nb.y) * 8 Then
                                        ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 2
                                        trInitialBeforeAlgo.Value(nb.x, nb.y) = trInitialBeforeAlgo.Value(nb.x, nb.y) + CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                        trInitialBeforeAlgo.Value(X, Y) = CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                        expandedTroops.Value(nb.x, nb.y) = CInt(expandedTroops.Value(X, Y) / 2)
                                        expandedTroops.Value(X, Y) = CInt(expandedTroops.Value(X, Y) / 2)
                                    End If
                                End If
                            ElseIf (Owner.Value(nb.x, nb.y) = 1 And ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 1) AndAlso expandedTroops.Value(X, Y) > expandedTroops.Value(nb.x, nb.y) * 12 Then
                                ownerInitialBeforeAlgo.Value(nb.x, nb.y) = 2
                                trInitialBeforeAlgo.Value(nb.x, nb.y) = trInitialBeforeAlgo.Value(nb.x, nb.y) + CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                trInitialBeforeAlgo.Value(X, Y) = CInt(trInitialBeforeAlgo.Value(X, Y) / 2)
                                expandedTroops.Value(nb.x, nb.y) = CInt(expandedTroops.Value(X, Y) / 2)
                                expandedTroops.Value(X, Y) = CInt(expandedTroops.Value(X, Y) / 2)
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' tookNonFriendlyHex allows one more ResetOwner on the final simulated state.
        If tookNonFriendlyHex Then
            ResetOwner(ownerInitialBeforeAlgo, trInitialBeforeAlgo, False)
        End If

        ' Final supply for both sides on the simulated owner.
        EnsureSupplyMatrixFast(transformedSupply, ownerInitialBeforeAlgo, 1, tempSupply)
        EnsureSupplyMatrixFast(transformedSupplyEnm, ownerInitialBeforeAlgo, 2, tempMovCost)

        ' Final own ratios are blends: (3a + 2b + final)/6 when ProdBonus is 100 or more, and
        ' equal thirds otherwise. Example: a 0.2, b 0.3 and final 0.4 give 0.267. In the second
        ' branch a already equals b, so b 0.3 and final 0.4 give 0.333.
        If DrawMod.TGame.Data.Product < 1 Then
            finalEncRatio1 = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            finalEncRatio2 = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                finalEncRatio1 = ((finalEncRatio1a * 3) + (finalEncRatio1b * 2) + finalEncRatio1) / 6
                finalEncRatio2 = ((finalEncRatio2a * 3) + (finalEncRatio2b * 2) + finalEncRatio2) / 6
            Else
                finalEncRatio1 = ((finalEncRatio1a * 2) + (finalEncRatio1b * 2) + finalEncRatio1 * 2) / 6
                finalEncRatio2 = ((finalEncRatio2a * 2) + (finalEncRatio2b * 2) + finalEncRatio2 * 2) / 6
            End If

            finalEncRatio3 = GetTroopsRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            finalEncRatio4 = GetTroopsFrontRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)

            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
                finalEncRatio3a = finalEncRatio3
                finalEncRatio4a = finalEncRatio4
            End If

            ' Enemy ratios take Max(a, (3a + final)/5), which exceeds a only when the final value
            ' is more than twice a. Example: a 0.5 with final 0.8 gives 0.5, and with final 1.2
            ' gives 0.54. Below ProdBonus 100, a was just set to the final value, so the result is
            ' the final ratio.
            finalEncRatio3 = Max(finalEncRatio3a, ((finalEncRatio3a * 3) + finalEncRatio3) / 5)
            finalEncRatio4 = Max(finalEncRatio4a, ((finalEncRatio4a * 3) + finalEncRatio4) / 5)

            finalHexes = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            finalHexesTot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
        Else
            Dim tsksb As System.Action() = New System.Action(5) {}
            tsksb(0) = Sub() finalEncRatio1 = GetTroopsRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsksb(1) = Sub() finalEncRatio2 = GetTroopsFrontRatioOutOfSupply(transformedSupply, allTroops, ownerInitialBeforeAlgo, 1)
            tsksb(2) = Sub() finalEncRatio3 = GetTroopsRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            tsksb(3) = Sub() finalEncRatio4 = GetTroopsFrontRatioOutOfSupply(transformedSupplyEnm, troopsstrength, ownerInitialBeforeAlgo, 2)
            tsksb(4) = Sub() finalHexes = GetInitialFrontAreaHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            tsksb(5) = Sub() finalHexesTot = GetInitialHexes(trInitialBeforeAlgo, ownerInitialBeforeAlgo, 1, transformedSupply)
            Parallel.Invoke(tsksb)

            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                finalEncRatio1 = ((finalEncRatio1a * 3) + (finalEncRatio1b * 2) + finalEncRatio1) / 6
                finalEncRatio2 = ((finalEncRatio2a * 3) + (finalEncRatio2b * 2) + finalEncRatio2) / 6
            Else
                finalEncRatio1 = ((finalEncRatio1a * 2) + (finalEncRatio1b * 2) + finalEncRatio1 * 2) / 6
                finalEncRatio2 = ((finalEncRatio2a * 2) + (finalEncRatio2b * 2) + finalEncRatio2 * 2) / 6
            End If

            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
                finalEncRatio3a = finalEncRatio3
                finalEncRatio4a = finalEncRatio4
            End If

            finalEncRatio3 = Max(finalEncRatio3a, ((finalEncRatio3a * 3) + finalEncRatio3) / 5)
            finalEncRatio4 = Max(finalEncRatio4a, ((finalEncRatio4a * 3) + finalEncRatio4) / 5)
        End If

        ' tHexesEnemy defaults to finalHexes and is replaced only by the stress test below.
        tHexesEnemy = finalHexes

        ' Extra stress test for FrontType 1 with ProdBonus 100 or more. Clones of the final
        ' simulated state run through more enemy moves, optionally with fictive enemy power added
        ' to enemy hexes of the front. The hexes still held afterwards become tHexesEnemy.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 And front.FrontType = 1 Then

            befMatrix = trInitialBeforeAlgo.Clone
            tmatrixTo2 = ownerInitialBeforeAlgo.Clone

            If 1 And front.addedFictivePower > 0 Then
                ' Three rounds of adding bonus and then simulating. Non-defensive fronts add
                ' addedFictivePower/FrontHexes/5 per round, and defensive fronts five times that.
                ' Each enemy hex in the front's extended, extra-defend or attack area gets half
                ' the bonus plus the bonus times its EnemyMoveLimit percent. Example: 1000 fictive
                ' power over 20 hexes on offence gives 10, so a hex with EnemyMoveLimit 60 gains 6
                ' + 5 = 11.
                For j = 1 To 3

                    maxEnemyBonus = CInt(front.addedFictivePower / front.FrontHexes / 5)
                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then maxEnemyBonus = CInt(front.addedFictivePower / front.FrontHexes)
                    For X = 0 To Width
                        For Y = 0 To Height
                            If (ai.extendedMatrix.Value(X + Left, Y + Top) = front.FrontID Or frontAreaForExtraDefend.Value(X, Y) = front.FrontID Or FrontAreaForAttack.Value(X, Y) = front.FrontID) AndAlso tmatrixTo2.Value(X, Y) = 2 Then
                                If Not IsNothing(EnemyMoveLimit) AndAlso EnemyMoveLimit.Value(X, Y) > 0 Then
                                    befMatrix.Value(X, Y) += CInt(maxEnemyBonus * EnemyMoveLimit.Value(X, Y) / 100)
                                End If
                                befMatrix.Value(X, Y) += CInt(maxEnemyBonus * 0.5)
                            End If
                        Next
                    Next

                    GetEnemyMove(3, False, tmatrixTo2, befMatrix, 1, False, True, True, 0.25!)
                Next

            Else

                ' Without that path, the state is smoothed with
                ' AverageValuesForAnyRegimeWithSpecificMask between enemy-move rounds. Any fictive
                ' power is added in the middle of this schedule.
                befMatrix = befMatrix.AverageValuesForAnyRegimeWithSpecificMask(3, tmatrixTo2, 2, False, False)
                befMatrix = befMatrix.AverageValuesForAnyRegimeWithSpecificMask(1, tmatrixTo2, 1, False, False)
                GetEnemyMove(3, True, tmatrixTo2, befMatrix, 1, False, True, False, 0.25!)

                befMatrix = befMatrix.AverageValuesForAnyRegimeWithSpecificMask(1, tmatrixTo2, 1, False, False)
                GetEnemyMove(7, True, tmatrixTo2, befMatrix, 1, False, True, False, 0.25!)
                If front.addedFictivePower > 0 Then
                    maxEnemyBonus = CInt(front.addedFictivePower / front.FrontHexes / 5)
                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then maxEnemyBonus = CInt(front.addedFictivePower / front.FrontHexes)
                    For X = 0 To Width
                        For Y = 0 To Height
                            If (ai.extendedMatrix.Value(X + Left, Y + Top) = front.FrontID Or frontAreaForExtraDefend.Value(X, Y) = front.FrontID Or FrontAreaForAttack.Value(X, Y) = front.FrontID) AndAlso tmatrixTo2.Value(X, Y) = 2 Then
                                If Not IsNothing(EnemyMoveLimit) AndAlso EnemyMoveLimit.Value(X, Y) > 0 Then
                                    befMatrix.Value(X, Y) += CInt(maxEnemyBonus * EnemyMoveLimit.Value(X, Y) / 100)
                                End If
                                befMatrix.Value(X, Y) += CInt(maxEnemyBonus * 0.5)
                            End If
                        Next
                    Next
                End If
                GetEnemyMove(2, False, tmatrixTo2, befMatrix, 1, False, True, False, 0.25!)
                befMatrix = befMatrix.AverageValuesForAnyRegimeWithSpecificMask(4, tmatrixTo2, 2, False, False)
                GetEnemyMove(3, False, tmatrixTo2, befMatrix, 1, False, True, False, 0.25!)

                befMatrix = befMatrix.AverageValuesForAnyRegimeWithSpecificMask(5, tmatrixTo2, 2, False, False)
                GetEnemyMove(8, False, tmatrixTo2, befMatrix, 1, False, True, False, 0.25!)
            End If

            ResetOwner(tmatrixTo2, befMatrix, False)
            tHexesEnemy = GetInitialFrontAreaHexes(befMatrix, tmatrixTo2, 1, Nothing)

        End If

        ' When the stress test changed the count, the gap is scaled by stance and UnitCountRatio
        ' and subtracted again, which widens the difference on defence and shrinks it on offence
        ' or sandbag. A negative gap, where the stress test held more, is divided by 6 or 2.
        ' Example: finalHexes 34 and tHexesEnemy 30 on defence with ratio 0.8 give a gap of 8 and
        ' tHexesEnemy 22.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 And tHexesEnemy <> finalHexes And finalHexes > 0 Then

            hexDifference = finalHexes - tHexesEnemy

            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                If front.UnitCountRatio < 0.43 Then
                    hexDifference = hexDifference
                ElseIf front.UnitCountRatio < 0.7 Then
                    hexDifference = CInt(hexDifference * 1.5)
                ElseIf front.UnitCountRatio < 1 Then
                    hexDifference *= 2
                Else
                    hexDifference *= 3
                End If
                If hexDifference < 0 Then hexDifference = CInt(hexDifference / 6)
            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Or front.Stance = DC2Enumerations.FrontStance.Sandbag Then
                If front.UnitCountRatio < 0.43 Then
                    hexDifference = CInt(hexDifference / 3)
                ElseIf front.UnitCountRatio < 0.7 Then
                    hexDifference = CInt(hexDifference / 2)
                ElseIf front.UnitCountRatio < 1 Then
                    hexDifference = CInt(hexDifference / 1.5)
                Else
                    hexDifference = hexDifference
                End If
                If hexDifference < 0 Then hexDifference = CInt(hexDifference / 2)
            End If

            tHexesEnemy -= hexDifference
            If 0 > tHexesEnemy Then tHexesEnemy = 0

            ' finalHexes becomes a weighted average of all held-hex snapshots: 8 parts tHexes, 4
            ' tHexes2, 2 tHexes3, 1 final and 5 stress test (10 when defending with sand usage).
            ' Example: 40, 38, 36, 34 and 22 give 688/20 = 34.
            If front.Stance = DC2Enumerations.FrontStance.Defensive And front.sandUsage Then
                finalHexes = CInt((tHexes * 8 + tHexes2 * 4 + tHexes3 * 2 + finalHexes + (tHexesEnemy * 10)) / 25)
            Else
                finalHexes = CInt((tHexes * 8 + tHexes2 * 4 + tHexes3 * 2 + finalHexes + (tHexesEnemy * 5)) / 20)
            End If

            finalHexesTot = CInt((tHexes2Tot * 4 + tHexes3Tot * 2 + finalHexesTot) / 7)

        Else
            ' Without a stress-test difference, the same weights are used without that term, over
            ' 15.
            finalHexes = CInt((tHexes * 8 + tHexes2 * 4 + tHexes3 * 2 + finalHexes) / 15)
            finalHexesTot = CInt((tHexes2Tot * 4 + tHexes3Tot * 2 + finalHexesTot) / 7)
        End If

        ' Schwerpunkt sums count moved units that are TempTopUnit, or any unit on an offensive
        ' front of strength 4 or more. They take schwerpunktMatrix at the start and at the
        ' destination. The destination counts only if it is supplied (or tMoveLimit3) and, when
        ' the front has objectives, inside the front area. Under tempvolume near the enemy, attack
        ' targets replace move destinations.
        For i = 0 To front.units.counter
            tempInt2 = front.units.AIid(i)
            tempInt = ai.game.HandyFunctionsObj.GetUnitByAIid(tempInt2)

            posX = ai.game.Data.UnitObj(tempInt).X - Left
            posY = ai.game.Data.UnitObj(tempInt).Y - Top
            tX = posX
            tY = posY
            tX2 = posX
            tY2 = posY

            For j = 0 To MoveList.Counter
                move = MoveList.Move(j)

                If move.UnitAIid = tempInt2 Then
                    If move.finalTo.onmap Then
                        tX = move.finalTo.x - Left
                        tY = move.finalTo.y - Top
                    ElseIf move.MoveTo.onmap Then
                        tX = move.MoveTo.x - Left
                        tY = move.MoveTo.y - Top
                    ElseIf move.AttackOn.onmap Then
                        tX2 = move.AttackOn.x - Left
                        tY2 = move.AttackOn.y - Top
                    End If
                End If
            Next

            If Not tempvolume Or enemyDistance.Value(posX, posY) >= 3 Then

                If Not (posX = tX And posY = tY) Then
                    If ai.game.Data.UnitObj(tempInt).TempTopUnit Or (front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4) Then

                        If front.objectiveCounter < 0 Or FrontArea.Value(posX, posY) = front.FrontID Then
                            belowSchwerpunktPowerWithoutMod += Max(0, schwerpunktMatrix.Value(posX, posY))
                        End If
                        If (transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or tMoveLimit3) AndAlso (front.objectiveCounter < 0 Or FrontArea.Value(tX, tY) = front.FrontID) Then
                            schwerpunktPowerAfter += Max(0, schwerpunktMatrix.Value(tX, tY))
                        End If
                    End If
                End If
            ElseIf Not (posX = tX2 And posY = tY2) AndAlso (ai.game.Data.UnitObj(tempInt).TempTopUnit Or (front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4)) Then
                If front.objectiveCounter < 0 Or FrontArea.Value(posX, posY) = front.FrontID Then
                    belowSchwerpunktPowerWithoutMod += Max(0, schwerpunktMatrix.Value(posX, posY))
                End If
                If (transformedSupply.Value(tX2, tY2) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or tMoveLimit3) AndAlso (front.objectiveCounter < 0 Or FrontArea.Value(tX2, tY2) = front.FrontID) Then
                    schwerpunktPowerAfter += Max(0, schwerpunktMatrix.Value(tX2, tY2))
                End If
            End If

        Next

        ' The own out-of-supply change is init minus final ratio, so a negative value means worse,
        ' and it is weighted by stance. Strong offensive fronts weigh it least (0.2 or 0.5) and
        ' weaker ones more. Non-offensive fronts weigh the front ratio three times the overall
        ' one. Example: init 0.1 and final 0.25 give -0.15, times 3 = -0.45.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then

            'zones stance3
            If tMoveLimit3 Then
                initialPower = (initEncRatio1 - finalEncRatio1) * 0.2!
                initialPower2 = (initEncRatio2 - finalEncRatio2) * 0.2!
            ElseIf tMoveLimit2 Then
                initialPower = (initEncRatio1 - finalEncRatio1) * 0.5!
                initialPower2 = (initEncRatio2 - finalEncRatio2) * 0.5!
            ElseIf front.UnitCountRatio > 1 Then
                initialPower = (initEncRatio1 - finalEncRatio1) * 1
                initialPower2 = (initEncRatio2 - finalEncRatio2) * (3 / front.UnitCountRatio)
            Else
                initialPower = (initEncRatio1 - finalEncRatio1) * 2
                initialPower2 = (initEncRatio2 - finalEncRatio2) * 6
            End If
        Else

            'zones stance2
            initialPower = (initEncRatio1 - finalEncRatio1) * 3
            initialPower2 = (initEncRatio2 - finalEncRatio2) * 9
        End If
        ' The same comparison for the ratios taken before the simulation.
        initialPower3 = initEncRatio5 - finalEncRatio5
        initialPower4 = initEncRatio6 - finalEncRatio6

        finalPower1 = 0

        ' InitHexes and initHexesTot are raised to 1 here when lower, guarding the divisions
        ' below.
        If InitHexes < 1 Then InitHexes = 1
        If initHexesTot < 1 Then initHexesTot = 1
        ' Relative change in held front hexes; above 3 it is compressed to 2 + sqrt(x - 2), so 5
        ' becomes about 3.73.
        finalPower1 += CSng(finalHexes / InitHexes) - 1

        If finalPower1 > 3 Then finalPower1 = 2 + CSng(Math.Sqrt(finalPower1 - 2))

        ' Both totals are lowered by 95% of (smaller total - 100), so the same hex loss weighs
        ' more on a large territory. Example: 500 before and 480 after remove 361, giving
        ' 5*(119/139 - 1) = -0.72 instead of -0.2 without the rebase.
        tempInt = Min(initHexesTot, finalHexesTot) - 100
        If tempInt < 0 Then tempInt = 0
        tempInt = CInt(tempInt * 0.95)

        initHexesTot2 = initHexesTot - tempInt
        finalHexesTot -= tempInt

        finalPower3 = 5 * (CSng(finalHexesTot / initHexesTot2) - 1)

        If finalPower3 > 3 Then finalPower3 = 2 + CSng(Math.Sqrt(finalPower3 - 2))

        ' tempvolume fronts weigh total held hexes less and supply terms more.
        If tempvolume Then

            finalPower1 = finalPower1 * 1
            finalPower3 = finalPower3 * 0.25

            initialPower = initialPower * 3
            initialPower2 = initialPower2 * 3

            initialPower3 = initialPower3 * 2
            initialPower4 = initialPower4 * 2

        ElseIf front.strengthModifier < 100 And front.strengthModifier > 0 Then

            finalPower1 = finalPower1 * 100 / front.strengthModifier
            finalPower3 = finalPower3 * 100 / front.strengthModifier
            finalPower1 = finalPower1 * 100 / front.strengthModifier
            finalPower3 = finalPower3 * 100 / front.strengthModifier

            initialPower = initialPower * front.strengthModifier / 100
            initialPower2 = initialPower2 * front.strengthModifier / 100

            initialPower3 = initialPower3 * front.strengthModifier / 100
            initialPower4 = initialPower4 * front.strengthModifier / 100

        ElseIf front.strengthModifier > 100 Then

            finalPower1 = finalPower1 * 100 / front.strengthModifier
            finalPower3 = finalPower3 * 100 / front.strengthModifier
            finalPower1 = finalPower1 * 100 / front.strengthModifier
            finalPower3 = finalPower3 * 100 / front.strengthModifier

            initialPower = initialPower * front.strengthModifier / 100
            initialPower2 = initialPower2 * front.strengthModifier / 100

            initialPower3 = initialPower3 * front.strengthModifier / 100
            initialPower4 = initialPower4 * front.strengthModifier / 100
        End If

        ' On offensive fronts, positive held-hex gains count double, or triple with tMoveLimit3.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            If tMoveLimit3 And finalPower1 > 0 Then
                finalPower1 = finalPower1 * 3
            ElseIf tMoveLimit2 And finalPower1 > 0 Then
                finalPower1 = finalPower1 * 2
            ElseIf finalPower1 > 0 Then
                finalPower1 = finalPower1 * 2
            End If
        End If

        finalPower3 = finalPower3 * 0.25!
        If initialPower < 0 Then
            finalPower3 = finalPower3 * (1 - Min(0.9, Abs(initialPower)))
            finalPower3 = finalPower3 * (1 - Min(0.9, Abs(initialPower)))
        End If

        If initialPower2 < 0 Then
            finalPower1 = finalPower1 * (1 - Min(0.9, Abs(initialPower2 / 4)))
            finalPower1 = finalPower1 * (1 - Min(0.9, Abs(initialPower2 / 4)))
            If finalPower1 > 0 Then
                finalPower1 = 0
            End If
        End If

        ' Stance weights: both stances quadruple the hex terms, and defensive fronts also double
        ' the pre-simulation supply terms.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            initialPower3 = initialPower3 * 1
            initialPower4 = initialPower4 * 1

            finalPower1 = finalPower1 * 4
            finalPower3 = finalPower3 * 4
        ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then
            initialPower3 = initialPower3 * 2
            initialPower4 = initialPower4 * 2

            finalPower1 = finalPower1 * 4
            finalPower3 = finalPower3 * 4
        End If

        ' Post-simulation own supply terms are multiplied by 4, or by 3 when ProdBonus is 100 or
        ' more and RuleVar(711) is 1 or more.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            initialPower *= 4
            initialPower2 *= 4
        ElseIf ai.game.Data.RuleVar(711) < 1 Then
            initialPower *= 4
            initialPower2 *= 4
        Else
            initialPower *= 3
            initialPower2 *= 3
        End If

        ' enmAllOut and enmFrontOut start at 0 and become positive when the simulated enemy ends
        ' more out of supply than at the start. This is skipped for an attack whose target lies
        ' beyond the enemy's maximum supply range. Example: 0.1 rising to 0.3 with factor 3 adds
        ' 0.6.
        doTheEnemyMove = 1
        If IsAttack AndAlso enemySupply.Value(AttackX, AttackY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
            doTheEnemyMove = 0
        End If
        If doTheEnemyMove = 1 Then
            If tMoveLimit3 Then
                enmAllOut -= 12 * (initEncRatio3 - finalEncRatio3)
                enmFrontOut -= 12 * (initEncRatio4 - finalEncRatio4)
            ElseIf tMoveLimit2 Then
                enmAllOut -= 6 * (initEncRatio3 - finalEncRatio3)
                enmFrontOut -= 6 * (initEncRatio4 - finalEncRatio4)
            Else
                enmAllOut -= 3 * (initEncRatio3 - finalEncRatio3)
                enmFrontOut -= 3 * (initEncRatio4 - finalEncRatio4)
            End If
        End If

        ' Offensive fronts double positive enemy-supply and total-hex gains.
        If front.Stance = DC2Enumerations.FrontStance.Offensive And enmAllOut > 0 Then
            enmAllOut *= 2
        End If
        If front.Stance = DC2Enumerations.FrontStance.Offensive And finalPower3 > 0 Then
            finalPower3 *= 2
        End If

        Log = Log & "BefMoveOwnAllOut: " & initialPower3.ToString & ", BefMoveOwnFrTrOut: " & initialPower4.ToString
        Log = Log & "AftMoveOwnAllOut: " & initialPower.ToString & ", AftMoveOwnFrTrOut: " & initialPower2.ToString
        Log = Log & ", EnmAllOut: " & enmAllOut.ToString & ", EnmFrOut: " & enmFrontOut.ToString
        Log = Log & ", HexTot: " & finalPower3.ToString & ", HexFr: " & finalPower1.ToString & ". "

        ' All terms are summed into initialPower, still on a small scale; it is multiplied by 1000
        ' further down.
        initialPower += initialPower2
        initialPower += finalPower1
        initialPower += finalPower3
        initialPower += enmAllOut
        initialPower += enmFrontOut

        Log = Log & "*" & initOrigEnemyUnits.ToString & "/" & finalOrigEnemyUnits.ToString

        ' Fewer enemy units left in enemy hexes of the front raise initialPower. The ratio
        ' sqrt(before/after) is squared on offence and again per move-limit flag, capped at 3, and
        ' the gain is 3*(|p*r| - |p|). Example: 6 units falling to 3 give sqrt 2, squared to 2 on
        ' offence; with p = 2 the gain is 6. With no units left, r is 3*sqrt(1+before), capped at
        ' 3, and the factor is 1.
        If initOrigEnemyUnits > finalOrigEnemyUnits And Not tempvolume Then
            If finalOrigEnemyUnits >= 1 Then
                enemyUnitHexTaken = CSng(Math.Sqrt(initOrigEnemyUnits / finalOrigEnemyUnits))
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then enemyUnitHexTaken = enemyUnitHexTaken * enemyUnitHexTaken
                If tMoveLimit2 Then enemyUnitHexTaken = enemyUnitHexTaken * enemyUnitHexTaken
                If tMoveLimit3 Then enemyUnitHexTaken = enemyUnitHexTaken * enemyUnitHexTaken
                Log = Log & " * EnmUnitHexTaken: *" & enemyUnitHexTaken.ToString
                If enemyUnitHexTaken > 3 Then enemyUnitHexTaken = 3
                initialPower += Math.Max(0.0!, Math.Min(1500.0!, 3.0! * (Abs(initialPower * enemyUnitHexTaken) - Abs(initialPower))))
            Else
                enemyUnitHexTaken = 3 * CSng(Sqrt(1 + initOrigEnemyUnits))
                If enemyUnitHexTaken > 3 Then enemyUnitHexTaken = 3
                Log = Log & " * EnmUnitHexTaken: *" & enemyUnitHexTaken.ToString
                initialPower += Math.Max(0.0!, Math.Min(1500.0!, 1.0! * (Abs(initialPower * enemyUnitHexTaken) - Abs(initialPower))))
            End If
        End If

        ' Non-offensive fronts lose part of initialPower for own troops lost in the simulation.
        ' The lost fraction times 0.5625 scales both |initialPower| and any positive hex terms.
        ' Example: 1000 before and 800 after give 0.2, which becomes 0.1125.
        If front.Stance <> DC2Enumerations.FrontStance.Offensive Then

            counterJ = 0
            For X = 0 To Width
                For Y = 0 To Height
                    If FrontArea.Value(X, Y) = front.FrontID And ownerInitialBeforeAlgo.Value(X, Y) = 1 Then
                        counterJ += trInitialBeforeAlgo.Value(X, Y)
                    End If
                Next
            Next

            If totWeight1 > counterJ And totWeight1 > 0 Then
                enemyUnitHexTaken = 1.0! - CSng(counterJ / totWeight1)
                Log = Log & " * FriendlyUnitsLost: *" & enemyUnitHexTaken.ToString

                enemyUnitHexTaken = enemyUnitHexTaken * 0.75
                enemyUnitHexTaken = enemyUnitHexTaken * 0.75

                initialPower -= System.Math.Abs(initialPower * enemyUnitHexTaken)

                If finalPower1 > 0 Then
                    initialPower -= System.Math.Abs(finalPower1 * 2 * enemyUnitHexTaken)
                End If
                If finalPower3 > 0 Then
                    initialPower -= System.Math.Abs(finalPower3 * 2 * enemyUnitHexTaken)
                End If
            End If
        End If

        ' Defensive zone bonus: a hex belongs to this front's zone when VAR_MATRIX_ZONES + 1000000
        ' equals FrontID. The base bonus is 6 times the share of units ending in the zone.
        ' singleList1 counts units per zone hex, keyed by map x with y in Data1.
        If front.DefensiveZone > 0 Then
            singleList1 = New SimpleList
            defZoneBonus = 0
            inZone = 0
            outZone = 0

            For j = 0 To front.units.counter
                tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(j))
                If tempUnr > -1 Then
                    tX = ai.game.Data.UnitObj(tempUnr).X
                    tY = ai.game.Data.UnitObj(tempUnr).Y
                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(j) AndAlso MoveList.Move(i).MoveTo.onmap Then
                            tX = MoveList.Move(i).MoveTo.x
                            tY = MoveList.Move(i).MoveTo.y
                        End If
                    Next
                    If ai.VAR_MATRIX_ZONES.Value(tX, tY) + 1000000 = front.FrontID Then
                        inZone += 1
                        If singleList1.FindNr(tX, tY, -1, -1, -1, -1) > -1 Then
                            singleList1.Weight(singleList1.FindNr(tX, tY, -1, -1, -1, -1)) = singleList1.Weight(singleList1.FindNr(tX, tY, -1, -1, -1, -1)) + 1
                        Else
                            singleList1.Add(tX, 1, tY, 0, 0, 0, 0, False, False)
                        End If
                    Else
                        outZone += 1
                    End If
                End If
            Next

            If inZone + outZone > 0 Then
                defZoneBonus = CSng(6 * (inZone / (inZone + outZone)))
            End If

            ' When some unit ended in the zone, the zone's hexes are scanned; inZone and outZone
            ' are reused here to count hexes with and without units.
            If singleList1.Counter > -1 Then
                point1 = 9999
                hexWeight = 0
                ReDim zoneHistogram(21)
                inZone = 0
                outZone = 0
                For X = 0 To Width
                    For Y = 0 To Height

                        If ai.VAR_MATRIX_ZONES.Value(GetRealX(X), Y + Top) + 1000000 = front.FrontID Then
                            hexWeight = 0

                            For j = 0 To singleList1.Counter
                                tX = singleList1.Id(j)
                                tY = singleList1.Data1(j)

                                If tX = X + Left And tY = Y + Top Then
                                    point1 = singleList1.Weight(j)
                                    hexWeight = hexWeight + singleList1.Weight(j)
                                End If
                            Next

                            If hexWeight = 0 Then
                                point1 = 0
                                outZone += 1
                            Else
                                inZone += 1
                            End If
                            If point1 < 20 Then
                                zoneHistogram(point1) = zoneHistogram(point1) + 1
                            End If

                        End If
                    Next
                Next

                If point1 < 20 Then
                    defZoneBonus = CSng((defZoneBonus * 0.5) + ((defZoneBonus * 0.5) * (inZone / (inZone + outZone))))
                    For j = 1 To zoneHistogram(point1)
                        defZoneBonus = CSng(defZoneBonus * 0.8 + defZoneBonus * 0.2 * point1)
                    Next
                End If
            End If

            Log = Log & " ,DefZ-Extra:+" & defZoneBonus.ToString
            initialPower += defZoneBonus
        End If

        ' Scales the accumulated ratios into score units; everything added to initialPower from
        ' here on is already on that scale.
        initialPower *= 1000

        ' The distance term starts from the ratio of the padded before/after sums and adds a
        ' quarter per hex of the largest single gain beyond 1. It is then multiplied by stance and
        ' move-limit factors and compressed beyond ±2. Example: 3400/2200 - 1 = 0.545, gain 12
        ' adds 2.75, and offence times 3 gives 9.89, compressed to 3.98.
        If belowSchwerpunktTotPower <> totWeight2 Then

            If totWeight2 < 1 Then totWeight2 = 1
            If belowSchwerpunktTotPower < 1 Then belowSchwerpunktTotPower = 1
            distRatio = belowSchwerpunktTotPower / totWeight2 - 1

            If maxDistGain >= 2 Then
                distRatio += CSng((maxDistGain - 1) / 4)
            End If

            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                distRatio *= 3
            Else
                distRatio *= 2
            End If
            If tMoveLimit3 Then distRatio *= 2
            If tMoveLimit2 Or tMoveLimit3 Then distRatio *= 2

            If distRatio > 2 Then distRatio = 1 + CSng(Math.Sqrt(distRatio - 1))
            If distRatio < -2 Then distRatio = -1 - CSng(Math.Sqrt(Math.Abs(distRatio) - 1))
            If tempvolume Then distRatio = CSng(distRatio / 8)

            ' On offence the term is 250*r + 350*r, which is 2388 for r 3.98. It is then divided
            ' for low UnitCountRatio (/4 at 0.9 gives 597) and, with VAR_DC5_ALGO_ALLOWED, capped
            ' at 750 + x^0.8.
            factorX = 1000
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                enmDistMod += 250 * distRatio + distRatio * Math.Abs(factorX) * 0.35!

                If front.UnitCountRatio < 0.4 Then
                    enmDistMod = CInt(enmDistMod / 20.0!)
                ElseIf front.UnitCountRatio < 0.65 Then
                    enmDistMod = CInt(enmDistMod / 14.0!)
                ElseIf front.UnitCountRatio < 0.8 Then
                    enmDistMod = CInt(enmDistMod / 8.0!)
                ElseIf front.UnitCountRatio < 1 Then
                    enmDistMod = CInt(enmDistMod / 4.0!)
                ElseIf front.UnitCountRatio < 1.33 Then
                    enmDistMod = CInt(enmDistMod / 2.0!)
                End If

                If ai.VAR_DC5_ALGO_ALLOWED >= 1 And enmDistMod > 0 Then
                    enmDistMod = Math.Min(enmDistMod, CSng(750 + CInt(enmDistMod ^ 0.8)))
                End If
                Log = Log & " ,enmDistMod: +" & enmDistMod.ToString

                initialPower += enmDistMod

            ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then

                ' On defence the coefficients grow with the largest single distance gain, and the
                ' divisor grows as UnitCountRatio falls, up to /20 below 0.5.
                If maxDistGain >= 4 Then
                    enmDistMod += 250 * distRatio + distRatio * Math.Abs(factorX) * 0.25!
                ElseIf maxDistGain >= 3 Then
                    enmDistMod += 170 * distRatio + distRatio * Math.Abs(factorX) * 0.15!
                ElseIf maxDistGain >= 2 Then
                    enmDistMod += 100 * distRatio + distRatio * Math.Abs(factorX) * 0.07!
                Else
                    enmDistMod += 60 * distRatio + distRatio * Math.Abs(factorX) * 0.03!
                End If

                If front.UnitCountRatio < 0.5 Then
                    enmDistMod = CInt(enmDistMod / 20.0!)
                ElseIf front.UnitCountRatio < 0.75 Then
                    enmDistMod = CInt(enmDistMod / 14.0!)
                ElseIf front.UnitCountRatio < 1 Then
                    enmDistMod = CInt(enmDistMod / 8.0!)
                ElseIf front.UnitCountRatio < 1.5 Then
                    enmDistMod = CInt(enmDistMod / 4.0!)
                ElseIf front.UnitCountRatio < 2 Then
                    enmDistMod = CInt(enmDistMod / 2.0!)
                End If

                If ai.VAR_DC5_ALGO_ALLOWED >= 1 And enmDistMod > 0 Then
                    enmDistMod = Math.Min(enmDistMod, CSng(400 + CInt(enmDistMod ^ 0.7)))
                End If
                Log = Log & " ,enmDistMod: +" & enmDistMod.ToString

                initialPower += enmDistMod
            End If
        End If

        ' Attack bonus for the first non-artillery attack: the target's troop share of
        ' front.enemyPower picks a divisor. The troops are capped at the full power and then
        ' tripled if the target lies beyond enemy supply range. The bonus is (Max(50, |p|/divisor)
        ' + |Score|) times (33 + share)/2 / 50. Example: share 50, p 6000 and Score 500 give
        ' divisor 12, factor 42 and a bonus of 840.
        If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso ai.VAR_DC4_ATTACKUNIT_IS_IMPORTANT Then

            unitRatioFactor = 1.0!

            For i = 0 To MoveList.Counter
                If MoveList.Move(i).AttackOn.onmap And Not MoveList.Move(i).IsArt Then

                    tempInt = MoveList.Move(i).UnitAIid
                    tempUnr = front.units.FindAiIDSlot(tempInt)

                    attackDivisor = 15
                    tempInt3 = origAllTroops.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top)
                    If tempInt3 > front.enemyPower Then
                        tempInt3 = front.enemyPower
                    End If
                    If enemySupply.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top) >= ai.VAR_SUPPLY_MAXIMUM_RANGE Then tempInt3 = tempInt3 * 3

                    tempInt4 = CInt(100 * tempInt3 / front.enemyPower)

                    If tempInt4 < 33 Then
                        attackDivisor = 15
                    ElseIf tempInt4 < 66 Then
                        attackDivisor = 12
                    ElseIf tempInt4 < 95 Then
                        attackDivisor = 9
                    ElseIf tempInt4 < 130 Then
                        attackDivisor = 6
                    Else
                        attackDivisor = 4
                    End If

                    tempInt4 = CInt((33 + tempInt4) / 2)

                    scoreAtackBonus = Math.Max(50.0!, Math.Abs(initialPower / attackDivisor))
                    scoreAtackBonus += Abs(Score)
                    scoreAtackBonus = scoreAtackBonus * tempInt4 / 50.0!

                    ' On VAR_ZONES_TYPE 1 offence, the bonus also scales with the own-to-enemy
                    ' unit ratio (compressed above 3, and 3 when there are no enemy units) and
                    ' with average strength.
                    If front.Stance = DC2Enumerations.FrontStance.Offensive And ai.VAR_ZONES_TYPE = 1 Then
                        If enemyUnitsInFrontArea > 0 Then
                            unitRatioFactor = CSng((front.units.counter + 1) / enemyUnitsInFrontArea)
                            If unitRatioFactor > 3 Then unitRatioFactor = 2 + CSng(Math.Sqrt(unitRatioFactor - 2))
                        Else
                            unitRatioFactor = 3
                        End If
                        If front.strengthModifier < 100 And front.strengthModifier > 0 Then unitRatioFactor = unitRatioFactor * 100 / front.strengthModifier
                        scoreAtackBonus *= unitRatioFactor
                        If front.AverageStrength >= 4.66 Then
                            scoreAtackBonus *= 3
                        ElseIf front.AverageStrength >= 4.3 Then
                            scoreAtackBonus *= 2
                        ElseIf front.AverageStrength >= 4.1 Then
                            scoreAtackBonus *= 1.5!
                        End If
                    End If

                    Log = Log & " ,AttackTakingPlaceBonus: +" & scoreAtackBonus.ToString
                    initialPower += scoreAtackBonus
                    Exit For
                End If
            Next

            ' Artillery bonus: the first attack by a unit listed in artUnits adds a quarter of
            ' Max(50, |p|/20).
            For i = 0 To MoveList.Counter
                If MoveList.Move(i).AttackOn.onmap Then
                    tempInt = MoveList.Move(i).UnitAIid
                    If front.artUnits.FindAiIDSlot(tempInt) > -1 Then
                        tempInt4 = 25
                        artAttackBonus = Math.Max(50.0!, Math.Abs(initialPower / 20.0!))
                        artAttackBonus = artAttackBonus * tempInt4 / 100.0!
                        Log = Log & " ,ArtilleryAttackTakingPlaceBonus: +" & artAttackBonus.ToString
                        initialPower += artAttackBonus
                        Exit For
                    End If
                End If
            Next
        End If

        ' Retreat scoring compares each unit's final hex with the requested enemy distance, where
        ' VAR_MATRIX_RETREAT there is 0 or at least 100. Landing exactly on it earns most and one
        ' hex farther a quarter as much, while closer hexes are penalised. Amounts scale with
        ' |100+p| over the fourth root of Max(1, front.units.counter). Example: p 6000, counter 15
        ' and an exact hit give 12200/1.97 ≈ 6199.
        If RetreatToEnmDist > -1 Then
            scoreRetreatHexBonus = 0
            For j = 0 To front.units.counter
                tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(j))
                If tempUnr > -1 Then
                    tX = ai.game.Data.UnitObj(tempUnr).X
                    tY = ai.game.Data.UnitObj(tempUnr).Y
                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(j) AndAlso MoveList.Move(i).MoveTo.onmap Then
                            tX = MoveList.Move(i).MoveTo.x
                            tY = MoveList.Move(i).MoveTo.y
                        End If
                    Next

                    If ai.VAR_MATRIX_RETREAT.Value(tX, tY) = 0 Or ai.VAR_MATRIX_RETREAT.Value(tX, tY) >= 100 Then
                        tempInt = enemyDistance.Value(tX - Left, tY - Top) - RetreatToEnmDist

                        If tempInt = 0 Then
                            scoreRetreatHexBonus += CInt(Math.Abs((100 + initialPower) * 2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt = 1 Then
                            scoreRetreatHexBonus += CInt(Math.Abs((100 + initialPower) * 0.5) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt = -1 Then
                            scoreRetreatHexBonus += CInt(Math.Abs((100 + initialPower) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt >= 2 Then
                            scoreRetreatHexBonus += CInt(Math.Abs((100 + initialPower) * 0.2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt = -2 Then
                            scoreRetreatHexBonus -= CInt(Math.Abs((100 + initialPower) * 0.05) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt = -3 Then
                            scoreRetreatHexBonus -= CInt(Math.Abs((100 + initialPower) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        ElseIf tempInt <= -4 Then
                            scoreRetreatHexBonus -= CInt(Math.Abs((100 + initialPower) * 0.25) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                    End If
                End If
            Next

            initialPower += scoreRetreatHexBonus
            Log = Log & " ,DeltaRetreatHex: " & scoreRetreatHexBonus.ToString
        End If

        ' The intercept penalty applies unless this is a strong offensive front, with thresholds
        ' that depend on VAR_ZONES_TYPE.
        If ai.game.Data.RuleVar(428) > 0 Then

            behindDLMsplit = False
            If ai.VAR_ZONES_TYPE = 1 And Not (front.Stance = DC2Enumerations.FrontStance.Offensive And (front.strengthModifier < 100 Or front.AverageStrength >= 4.1)) Then behindDLMsplit = True
            If ai.VAR_ZONES_TYPE >= 2 And Not (front.Stance = DC2Enumerations.FrontStance.Offensive And (front.strengthModifier < 80 Or front.AverageStrength >= 4.35)) Then behindDLMsplit = True

            If behindDLMsplit Then

                penaltyNear = 0
                penaltyMid = 0
                penaltyFar = 0
                interceptSum = 0
                interceptCount = 0

                For i = 0 To MoveList.Counter

                    If MoveList.Move(i).MoveTo.onmap Then

                        tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                        posX = MoveList.Move(i).MoveTo.x
                        posY = MoveList.Move(i).MoveTo.y

                        ' Some destinations are exempt: FuzzyOwnerAssured terrain, bridges, hexes
                        ' with three or more roads, and moves by units with a defensive-line
                        ' history. On defence, hexes with three or more enemy-occupied neighbours
                        ' or any off-map neighbour are also exempt; an off-map neighbour counts as
                        ' 2.
                        behindDLM2 = False
                        If posX > -1 And posY > -1 Then
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(posX, posY).LandscapeType).FuzzyOwnerAssured Then behindDLM2 = True
                            If ai.game.HandyFunctionsObj.HasHexBridge(posX, posY, 0) Then behindDLM2 = True
                            If ai.game.HandyFunctionsObj.HexRoadCount(posX, posY, 0) >= 3 Then behindDLM2 = True
                        End If

                        If ai.game.Data.UnitObj(tempUnr).defLineModeHisID <> -1 Then
                            behindDLM2 = True
                        End If

                        If front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                            tempInt4 = 0
                            tempInt5 = 0
                            For k = 1 To 6
                                nb = ai.game.HandyFunctionsObj.HexNeighbour(posX, posY, 0, k)
                                If nb.onmap Then
                                    If ai.game.Data.MapObj(0).HexObj(nb.x, nb.y).Regime <> ai.game.Data.Turn Then
                                        If ai.game.Data.MapObj(0).HexObj(nb.x, nb.y).UnitCounter > -1 Then
                                            tempInt4 += 1
                                        End If
                                    End If
                                Else
                                    tempInt4 += 2
                                    tempInt5 += 1
                                End If
                            Next
                            If tempInt4 >= 3 Or tempInt5 > 0 Then behindDLM2 = True
                        End If

                        If Not behindDLM2 Then

                            ' Risk from enemy distance (capped at 4) becomes 5 - distance, so an
                            ' adjacent enemy gives 4. It is zeroed where enemy reach at the unit's
                            ' start is below 2, or below a third of the reach at the destination.
                            tempInt4 = Math.Min(4, enemyDistance.Value(GetMatrixX(posX), posY - Top))

                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(ai.game.Data.UnitObj(tempUnr).X - Left, ai.game.Data.UnitObj(tempUnr).Y - Top) < 2 Then
                                    tempInt4 = 0
                                ElseIf EnemyMoveLimit.Value(ai.game.Data.UnitObj(tempUnr).X - Left, ai.game.Data.UnitObj(tempUnr).Y - Top) < EnemyMoveLimit.Value(posX - Left, posY - Top) / 3 Then
                                    tempInt4 = 0
                                End If
                            End If

                            If tempInt4 > 0 And tempInt4 < 5 Then

                                tempInt4 = 5 - tempInt4
                                tempInt5 = GetAverageOffensiveMod2(tempUnr)

                                ' Units out of supply after the simulation, or already out before
                                ' it, carry no risk. Supplied units with a negative offensive
                                ' modifier weigh more, up to 4 times below -50. An attack halves
                                ' the risk, rounded up.
                                If transformedSupply.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnr).X), ai.game.Data.UnitObj(tempUnr).Y - Top) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    tempInt4 = 0
                                ElseIf supplyBeforeEnemyMove.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnr).X), ai.game.Data.UnitObj(tempUnr).Y - Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    If tempInt5 < -50 Then
                                        tempInt4 = tempInt4 * 4
                                    ElseIf tempInt5 < -25 Then
                                        tempInt4 = tempInt4 * 2
                                    ElseIf tempInt5 < -5 Then
                                        tempInt4 = CInt(tempInt4 * 1.33)
                                    End If
                                Else
                                    tempInt4 = 0
                                End If

                                If MoveList.Move(i).AttackOn.onmap Then
                                    tempInt4 = CInt(Math.Ceiling(tempInt4 / 2))
                                End If

                                If tempInt4 > 0 Then

                                    interceptSum += tempInt4
                                    interceptCount += 1

                                    ' Action points left after the move pick the bucket: 20 times
                                    ' RuleVar(428) or more is far, 10 times is mid, and less is
                                    ' near. Artillery units use MoveCostArtMove. Units found in
                                    ' neither list count in the average but are not bucketed.
                                    tempInt = front.units.FindUnrSlot(tempUnr)
                                    tempInt2 = ai.game.HandyFunctionsObj.GetLowestAp(tempUnr, False)

                                    If tempInt > -1 Then
                                        tempInt3 = MoveCostMove(tempInt).Value(GetMatrixX(posX), posY - Top)
                                        tempInt2 = tempInt2 - tempInt3
                                    Else
                                        tempInt = front.artUnits.FindUnrSlot(tempUnr)

                                        If tempInt > -1 Then
                                            tempInt3 = MoveCostArtMove(tempInt).Value(GetMatrixX(posX), posY - Top)
                                            tempInt2 = tempInt2 - tempInt3
                                        End If
                                    End If

                                    ' Low enemy pressure at the destination reduces the risk:
                                    ' below 5 to 0, below 25 to 1, and below 50 to half.
                                    If enemyPressureFull.Value(GetMatrixX(posX), posY - Top) < 5 Then
                                        tempInt4 = 0
                                    ElseIf enemyPressureFull.Value(GetMatrixX(posX), posY - Top) < 25 Then
                                        tempInt4 = 1
                                    ElseIf enemyPressureFull.Value(GetMatrixX(posX), posY - Top) < 50 Then
                                        tempInt4 = CInt(tempInt4 / 2)
                                    End If

                                    If tempInt > -1 Then
                                        If tempInt2 >= (ai.game.Data.RuleVar(428) * 20) Then
                                            penaltyFar += tempInt4
                                        ElseIf tempInt2 >= (ai.game.Data.RuleVar(428) * 10) Then
                                            penaltyMid += tempInt4
                                        Else
                                            penaltyNear += tempInt4
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next

                ' The penalty base is Max(15, |p|/24) times the average risk, doubled on defence
                ' when the average exceeds 3. The base is multiplied by the nearest non-empty
                ' bucket (near in full, mid at half, far at a fifth) and divided by all bucketed
                ' risk. Example: p 6000, average 3, near 2 and mid 3 give 750*2/5 = 300.
                If penaltyNear > 0 Or penaltyMid > 0 Or penaltyFar > 0 Then
                    interceptSum = CInt(interceptSum / interceptCount)
                    interceptBase = Math.Max(15.0!, Math.Abs(initialPower / 24.0!))

                    pointScoreBonus2 = 0
                    interceptBase *= interceptSum
                    If front.Stance = DC2Enumerations.FrontStance.Defensive And interceptSum > 3 Then
                        interceptBase = interceptBase * 2
                    End If
                    If penaltyNear > 0 Then
                        pointScoreBonus2 += interceptBase * penaltyNear
                    ElseIf penaltyMid > 0 Then
                        pointScoreBonus2 += interceptBase * 0.5! * penaltyMid
                    ElseIf penaltyFar > 0 Then
                        pointScoreBonus2 += interceptBase * 0.2! * penaltyFar
                    End If

                    pointScoreBonus2 /= (penaltyNear + penaltyMid + penaltyFar)
                    If tempvolume Then
                        pointScoreBonus2 *= 2
                    End If
                    Log = Log & " ,InterceptOplostPenalty: -" & pointScoreBonus2.ToString
                    initialPower -= pointScoreBonus2
                End If
            End If
        End If

        ' ftempInt holds initialPower before the protection penalties so their total can be
        ' logged.
        ftempInt = initialPower

        ' Protection: artillery units first, then the rest. For each unit that needs protection,
        ' protector power at its final hex counts protectors moving there plus protectors already
        ' there.
        For listPass = 1 To 2

            If listPass = 1 Then unitList = front.artUnits
            If listPass = 2 Then unitList = front.units
            For k = 0 To unitList.counter
                tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(unitList.AIid(k))
                If tempUnr > -1 AndAlso isUnitThatNeedsProtection(tempUnr) Then

                    tempInt = 0
                    tempInt4 = 0
                    posX = ai.game.Data.UnitObj(tempUnr).X
                    posY = ai.game.Data.UnitObj(tempUnr).Y

                    ' The final position is the unit's last MoveTo, or else its current hex, in
                    ' map coordinates.
                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).MoveTo.onmap AndAlso tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid) Then
                            posX = MoveList.Move(i).MoveTo.x
                            posY = MoveList.Move(i).MoveTo.y
                        End If
                    Next

                    For i = 0 To MoveList.Counter
                        tempInt5 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                        If isUnitThatProtects(tempUnr, tempInt5) AndAlso MoveList.Move(i).MoveTo.onmap Then
                            tempInt2 = MoveList.Move(i).MoveTo.x
                            tempInt3 = MoveList.Move(i).MoveTo.y
                            If tempInt2 = posX And tempInt3 = posY Then
                                tempInt += ai.game.Data.UnitObj(tempInt5).TempUnitPowerAbs
                            End If
                        End If
                    Next
                    For j = 0 To ai.game.Data.MapObj(0).HexObj(posX, posY).UnitCounter
                        tempInt5 = ai.game.Data.MapObj(0).HexObj(posX, posY).UnitList(j)
                        ' Protectors already in the hex are dropped if they have any move with an
                        ' on-map destination, since they are leaving.
                        If isUnitThatProtects(tempUnr, tempInt5) AndAlso (ai.game.Data.UnitObj(tempInt5).X = posX And ai.game.Data.UnitObj(tempInt5).Y = posY) Then
                            For i = 0 To MoveList.Counter
                                If MoveList.Move(i).MoveTo.onmap AndAlso tempInt5 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid) Then
                                    tempInt5 = -1
                                    Exit For
                                End If
                            Next
                            If tempInt5 > -1 Then tempInt += ai.game.Data.UnitObj(tempInt5).TempUnitPowerAbs
                        End If
                    Next

                    ' The base weight 0.33 applies off the matrix. On the matrix the weight
                    ' follows enemy distance and EnemyMoveLimit together, from 0.95 when adjacent
                    ' with reach above 3 down to 0.
                    protWeight = 0.33!
                    If (GetMatrixX(posX) <= Width And GetMatrixX(posX) >= 0) AndAlso (posY - Top <= Height And posY - Top >= 0) Then
                        If EnemyUnitCounter > -1 And Not IsNothing(EnemyMoveLimit) Then
                            If enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 1 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 3 Then
                                protWeight = 0.95!
                            ElseIf enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 2 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 7 Then
                                protWeight = 0.7!
                            ElseIf enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 3 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 12 Then
                                protWeight = 0.4!
                            ElseIf enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 4 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 17 Then
                                protWeight = 0.2!
                            ElseIf enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 5 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 20 Then
                                protWeight = 0.05!
                            ElseIf enemyDistance.Value(GetMatrixX(posX), posY - Top) <= 6 And EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) > 25 Then
                                protWeight = 0.01!
                            Else
                                protWeight = 0
                            End If
                        Else
                            protWeight = 0
                        End If
                    End If

                    If tempInt5 > -1 Then
                        If EnemyPressure.Value(GetMatrixX(posX), posY - Top) < ai.game.Data.UnitObj(tempUnr).TempUnitPowerAbs * 0.66 Then
                            protWeight = Min(0.15!, protWeight)
                        ElseIf EnemyPressure.Value(GetMatrixX(posX), posY - Top) < ai.game.Data.UnitObj(tempUnr).TempUnitPowerAbs * 1 Then
                            protWeight = Min(0.3!, protWeight)
                        ElseIf EnemyPressure.Value(GetMatrixX(posX), posY - Top) < ai.game.Data.UnitObj(tempUnr).TempUnitPowerAbs * 1.5 Then
                            protWeight = Min(0.45!, protWeight)
                        ElseIf EnemyPressure.Value(GetMatrixX(posX), posY - Top) < ai.game.Data.UnitObj(tempUnr).TempUnitPowerAbs * 2 Then
                            protWeight = Min(0.7!, protWeight)
                        End If
                    End If

                    ' Units that really need protection weigh 8 times more, reduced for
                    ' TempTopUnitAbsolute and where enemy reach is low. Other units weigh a
                    ' quarter on offence or half otherwise, and drop to 0 where reach is 2 or
                    ' less.
                    If isUnitThatReallyNeedsProtection(tempUnr) And protWeight >= 0.05 Then

                        protWeight *= 8

                        If ai.game.Data.UnitObj(tempUnr).TempTopUnitAbsolute Then
                            protWeight /= 3
                        End If
                        If EnemyUnitCounter > -1 Then
                            If EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 2 Then
                                protWeight = CSng(protWeight * 0.33)
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 10 Then
                                protWeight = CSng(protWeight * 0.5)
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 20 Then
                                protWeight = CSng(protWeight * 0.66)
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 30 Then
                                protWeight = CSng(protWeight * 0.8)
                            End If
                        End If
                    Else

                        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                            protWeight = CSng(protWeight * 0.25)
                        Else
                            protWeight = CSng(protWeight * 0.5)
                        End If
                        If EnemyUnitCounter > -1 Then
                            If EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 2 Then
                                protWeight = 0
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 10 Then
                                protWeight /= 8
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 20 Then
                                protWeight /= 4
                            ElseIf EnemyMoveLimit.Value(GetMatrixX(posX), posY - Top) <= 30 Then
                                protWeight /= 2
                            End If
                        End If
                    End If

                    ' protWeightFull drives the fixed part of the penalty, and half of it drives
                    ' the part proportional to the unit's power.
                    protWeightFull = protWeight
                    tempInt2 = ai.game.Data.UnitObj(tempUnr).TempUnitPowerAbs

                    protWeight /= 2

                    If protWeight > 0 And tempInt2 > 0 Then

                        If tempInt > 0 Then

                            stackFactor = 1
                            If ai.VAR_DC5_ALGO_ALLOWED = 1 AndAlso ai.game.Data.UnitObj(tempUnr).TempTopUnitAbsolute Then
                                stackFactor = 0.5!
                            End If

                            ' Protector power above twice the unit's costs nothing; the threshold
                            ' halves with stack factor 0.5. Less cover costs more, and no cover at
                            ' all costs most. Example: weight 0.95*8 = 7.6, power 400 and no
                            ' protector cost 0.1*400*3.8 + 200*7.6 = 152 + 1520 = 1672.
                            If tempInt > (tempInt2 * 2 * stackFactor) Then

                            ElseIf tempInt > (tempInt2 * 1 * stackFactor) Then
                                initialPower -= System.Math.Abs(CSng(0.1 * tempInt2 * (protWeight * 0.1)))
                                initialPower -= CSng(10 * protWeightFull)
                            ElseIf tempInt > (tempInt2 * 0.25 * stackFactor) Then
                                initialPower -= System.Math.Abs(CSng(0.1 * tempInt2 * (protWeight * 0.35)))
                                initialPower -= CSng(50 * protWeightFull)
                            Else
                                initialPower -= System.Math.Abs(CSng(0.1 * tempInt2 * (protWeight * 0.7)))
                                initialPower -= CSng(100 * protWeightFull)
                            End If

                        Else
                            initialPower -= System.Math.Abs(CSng(0.1 * tempInt2 * (protWeight * 1.0!)))
                            initialPower -= CSng(200 * protWeightFull)
                        End If
                    End If
                End If
            Next

        Next

        If initialPower <> ftempInt Then
            tempInt = CInt(CSng(initialPower - ftempInt))
            Log = Log & " ,Art(+Pz)UnitsProtection: " & tempInt.ToString
        End If

        ' Per-move terms: pass 1 scores the move destination and pass 2 the attack target. A unit
        ' is scored only on the last move in the list that qualifies for that pass, so multi-step
        ' orders count once.
        For i = 0 To MoveList.Counter

            For scorePass = 1 To 2
                tempUnr = -1

                If scorePass = 1 And MoveList.Move(i).MoveTo.onmap Then

                    tX = GetMatrixX(MoveList.Move(i).MoveTo.x)
                    tY = MoveList.Move(i).MoveTo.y - Top

                    tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    For j = i + 1 To MoveList.Counter
                        If tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) AndAlso (MoveList.Move(j).MoveTo.onmap And Not MoveList.Move(j).AttackOn.onmap) Then
                            tempUnr = -1
                        End If
                    Next

                End If

                If scorePass = 2 And MoveList.Move(i).AttackOn.onmap Then

                    tX = GetMatrixX(MoveList.Move(i).AttackOn.x)
                    tY = MoveList.Move(i).AttackOn.y - Top

                    tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    For j = i + 1 To MoveList.Counter
                        If tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) AndAlso MoveList.Move(j).AttackOn.onmap Then
                            tempUnr = -1
                        End If
                    Next

                End If

                If tempUnr > -1 Then

                    ' Overstacking: stack points at the destination start from the map, minus
                    ' units leaving that hex and plus units moving in. Each unit counts once,
                    ' through its last move. If an earlier-listed non-attack move also enters the
                    ' hex, baseIsOutstacked skips the penalty for this move, so only the first
                    ' mover into a hex is charged.
                    If tempUnr > -1 AndAlso Not MoveList.Move(i).AttackOn.onmap AndAlso Not MoveList.Move(i).IsAir AndAlso Not MoveList.Move(i).IsTransportAir Then
                        x3 = GetRealX(tX)
                        y3 = tY + Top
                        countedUnitIds = New HashSet(Of Integer)
                        baseIsOutstacked = False
                        tempInt = ai.game.HandyFunctionsObj.GetHexStackPts(x3, y3, 0)
                        For k = MoveList.Counter To 0 Step -1
                            moveObj = MoveList.Move(k)
                            If moveObj.MoveTo.onmap Then
                                ' moves by air or air transport are not counted in the unit's hex
                                If moveObj.IsAir Then Continue For
                                If moveObj.IsTransportAir Then Continue For
                                If Not countedUnitIds.Add(moveObj.UnitAIid) Then Continue For
                                tempUnr2 = ai.game.HandyFunctionsObj.GetUnitByAIid(moveObj.UnitAIid)
                                If tempUnr2 >= 0 Then
                                    stackPts = ai.game.HandyFunctionsObj.GetUnitStackPts(tempUnr2)
                                    If ai.game.Data.UnitObj(tempUnr2).X = x3 AndAlso ai.game.Data.UnitObj(tempUnr2).Y = y3 Then tempInt -= stackPts
                                    If moveObj.MoveTo.x = x3 AndAlso moveObj.MoveTo.y = y3 Then
                                        tempInt += stackPts
                                        If k < i AndAlso Not moveObj.AttackOn.onmap Then baseIsOutstacked = True
                                    End If
                                End If
                            End If
                        Next
                        If Not baseIsOutstacked AndAlso ai.VAR_HEX_STACK_REGULAR > 0 AndAlso tempInt > ai.VAR_HEX_STACK_REGULAR Then
                            ' The penalty is 25 + |p*(stack/limit - 1)| over sqrt(units). Example:
                            ' limit 100, 150 points, p 6000 and counter 8 give 3000/2.83 ≈ 1061,
                            ' so 1086.
                            overStackPenalty = 25 + CInt(Math.Abs(initialPower * ((tempInt / ai.VAR_HEX_STACK_REGULAR) - 1)) / Math.Sqrt(Math.Max(1, front.units.counter)))

                            Log = Log & "*OverStack: -" & overStackPenalty.ToString
                            initialPower -= overStackPenalty
                        End If
                    End If

                    If tempUnr > -1 Then
                        ' Defensive zone: a unit outside the zone earns 1000 + 0.3|Score| for
                        ' entering it. Otherwise it earns (400 + 0.2|Score|) per hex of distance
                        ' gained towards the front's average coordinate.
                        If front.DefensiveZone > 0 And Not (ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y) + 1000000 = front.FrontID) Then
                            If ai.VAR_MATRIX_ZONES.Value(GetRealX(tX), tY + Top) + 1000000 = front.FrontID Then
                                initialPower += 1000 + CInt(Math.Abs(Score) * 0.3)
                            Else
                                frontCenter = front.GetAverageFrontCoordinate(front.FrontID - 1000000)
                                tempInt = ai.game.HandyFunctionsObj.Distance(tX + Left, tY + Top, 0, frontCenter.x, frontCenter.y, 0, 9999)
                                tempInt2 = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y, 0, frontCenter.x, frontCenter.y, 0, 9999)
                                initialPower += (tempInt2 - tempInt) * (400 + CInt(Math.Abs(Score) * 0.2))
                            End If
                        End If

                        If (front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y) + 1000000 = front.FrontID) AndAlso ai.VAR_MATRIX_ZONES.Value(GetRealX(tX), tY + Top) + 1000000 <> front.FrontID Then
                            initialPower += 600 + CInt(Math.Abs(Score) * 0.3)
                        End If
                    End If

                    ' Retreat-proneness comes from retreatBackup, with 0 treated as 100, on a
                    ' non-sandbag defensive FrontType 1 front with both hexes in the area. Leaving
                    ' a hex of 50 or less for one of 200 or more costs most, and moving to any
                    ' higher value costs less. Moving to a lower value gains the difference plus a
                    ' share.
                    If tempUnr > -1 And tX <= Width And tY <= Height Then

                        fromX = GetMatrixX(ai.game.Data.UnitObj(tempUnr).X)
                        fromY = ai.game.Data.UnitObj(tempUnr).Y - Top
                        tempInt = retreatBackup.Value(fromX, fromY)
                        If tempInt = 0 Then tempInt = 100
                        tempInt2 = retreatBackup.Value(tX, tY)
                        If tempInt2 = 0 Then tempInt2 = 100

                        If Not front.sandUsage AndAlso (front.FrontType = 1 And front.Stance = DC2Enumerations.FrontStance.Defensive) AndAlso (FrontArea.Value(fromX, fromY) = front.FrontID And FrontArea.Value(tX, tY) = front.FrontID) Then

                            If tempInt <= 50 And tempInt2 >= 200 Then
                                Log = Log & "*MoveFromIdealHoldIntoBIGRetreatProne: -" & (225 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower -= 225 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))

                            ElseIf tempInt <= 50 And tempInt2 > tempInt Then
                                Log = Log & "*MoveToMoreRetreatProne: -" & (25 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower -= 25 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))

                            ElseIf tempInt > tempInt2 Then
                                Log = Log & "*MoveIntoLessRetreatProne: " & (tempInt - tempInt2 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower += tempInt - tempInt2 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))

                            ElseIf tempInt = tempInt2 And tempInt = 25 And ai.game.Data.MapObj(0).HexObj(GetRealX(fromX), fromY + Top).UnitCounter > 0 And ai.game.Data.MapObj(0).HexObj(GetRealX(tX), tY + Top).UnitCounter = -1 Then
                                Log = Log & "*MoveFrom25to25: " & (75 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower += 75 + CInt(Abs(initialPower * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))

                            End If
                        End If

                        ' Capturing or threatening a non-own FuzzyOwnerAssured hex is valued at
                        ' AIVP + 9 + 4*VP. That is divided by 7 if the hex is not owned, or by 25
                        ' if owned but poorly supplied, then square-rooted, halved for non-offence
                        ' and weak fronts, and reduced by 1. Example: AIVP 40 and VP 2, owned and
                        ' supplied, on a strong offence: sqrt 57 → 8 → 7, and the bonus is 1050 +
                        ' Min(2000, 6300)/10 units = 1250.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(tX + Left, tY + Top).LandscapeType).FuzzyOwnerAssured Then

                            If ai.game.Data.MapObj(0).HexObj(tX + Left, tY + Top).Regime <> ai.game.Data.Turn Then

                                If (Owner.Value(tX, tY) = 1 Or scorePass = 2) AndAlso (transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE Or scorePass = 2) Then

                                    tempInt3 = ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(tX + Left, tY + Top) + 9 + (4 * ai.game.Data.MapObj(0).HexObj(tX + Left, tY + Top).VP)

                                    If Owner.Value(tX, tY) <> 1 Then
                                        tempInt3 = CInt(Math.Ceiling(tempInt3 / 7))
                                    ElseIf transformedSupply.Value(tX, tY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        tempInt3 = CInt(Math.Ceiling(tempInt3 / 25))
                                    End If

                                    If tempInt3 > 0 Then
                                        tempInt3 = CInt(System.Math.Sqrt(tempInt3))
                                        If front.Stance <> DC2Enumerations.FrontStance.Offensive Then tempInt3 = CInt(tempInt3 / 2)
                                        If front.AverageStrength <= 3 Then tempInt3 = CInt(tempInt3 / 2)
                                        If front.AverageStrength <= 2.25 Then tempInt3 = CInt(tempInt3 / 2)
                                        tempInt3 = tempInt3 - 1

                                        If tempInt3 > 0 Then
                                            tempInt4 = (tempInt3 * 150) + CInt(Min(2000, Math.Abs(initialPower) * (0.15 * tempInt3)) / (front.units.counter + 1))

                                            Log = Log & "*Menace/Capture NonFuzzyHex: +" & tempInt4.ToString
                                            initialPower += tempInt4
                                        End If
                                    End If

                                End If

                            End If

                        ElseIf (front.Stance = DC2Enumerations.FrontStance.Offensive And scorePass = 2) AndAlso ai.game.Data.MapObj(0).HexObj(tX + Left, tY + Top).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(tX + Left, tY + Top).UnitCounter > -1 Then

                            ' Attacking an occupied enemy hex on offence starts from 1, or 16 with
                            ' a bridge and 9 with a broken bridge, multiplied for the move-limit
                            ' flags. A unit-count ratio above 1 multiplies by 6 in total, and
                            ' above 0.75 by 2. The value is reduced if the hex is not own or
                            ' poorly supplied, then square-rooted.
                            tempInt3 = 1
                            If ai.game.HandyFunctionsObj.HasHexBridge(tX + Left, tY + Top, 0) Then
                                tempInt3 = 16
                            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(tX + Left, tY + Top, 0) Then
                                tempInt3 = 9
                            End If

                            If tMoveLimit3 Then
                                tempInt3 *= 10
                            End If

                            If tMoveLimit2 Then
                                tempInt3 *= 3
                            End If

                            If front.UnitCountRatio > 1 Then
                                tempInt3 *= 3
                            End If
                            If front.UnitCountRatio > 0.75 Then
                                tempInt3 *= 2
                            End If

                            If Owner.Value(tX, tY) <> 1 Then
                                tempInt3 = CInt(Math.Ceiling(tempInt3 / 6))
                            ElseIf transformedSupply.Value(tX, tY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                tempInt3 = CInt(Math.Ceiling(tempInt3 / 25))
                            End If

                            tempInt3 = CInt(System.Math.Sqrt(tempInt3))

                            Log = Log & "*Defeat/Menace enemy troops: +" & ((tempInt3 * 150) + CInt(Abs(initialPower * (0.25 * tempInt3)) / (front.units.counter + 1))).ToString
                            initialPower += (tempInt3 * 150) + CInt(Abs(initialPower * (0.15 * tempInt3)) / (front.units.counter + 1))

                        End If

                        ' A unit moving out of a hex that is unsupplied in both the simulated and
                        ' FriendlySupply matrices, into a supplied hex, earns a bonus.
                        If (transformedSupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE) AndAlso transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            Log = Log & "*MoveIntoSup: +" & (150 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))).ToString
                            initialPower += 150 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))
                        End If

                        ' A supplied destination next to a hex of a FrontType 11 or 12 front earns
                        ' a bonus, larger when that hex holds units.
                        If transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then

                            For k = 0 To 5
                                tCoord1 = ai.TempHexNeighbour(tX + Left, tY + Top, k)
                                If tCoord1.onmap AndAlso ai.frontMatrix.Value(tCoord1.x, tCoord1.y) <> front.FrontID Then
                                    neighbourFront = frontList.FindFront(ai.frontMatrix.Value(tCoord1.x, tCoord1.y))
                                    If Not IsNothing(neighbourFront) AndAlso (neighbourFront.FrontType = 11 Or neighbourFront.FrontType = 12) Then

                                        If ai.game.Data.MapObj(0).HexObj(tCoord1.x, tCoord1.y).UnitCounter > -1 Then
                                            Log = Log & "*ContactWithEncircledUnit: +" & (550 + CInt(Abs(initialPower * 0.8) / (front.units.counter + 1))).ToString
                                            initialPower += 550 + CInt(Abs(initialPower * 0.8) / (front.units.counter + 1))
                                        Else
                                            Log = Log & "*ContactWithEncircledHex: +" & (350 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))).ToString
                                            initialPower += 350 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))
                                        End If
                                    End If
                                End If
                            Next

                        End If

                        If (transformedSupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE) AndAlso transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            Log = Log & "*MoveIntoSup: +" & (200 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))).ToString
                            initialPower += 200 + CInt(Abs(initialPower * 0.5) / (front.units.counter + 1))
                        End If

                        If front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 And Not (posX = tX And posY = tY) Then
                            tempInt4 = 0
                            tempInt5 = 0
                            For k = 1 To 6
                                tCoord1 = ai.game.HandyFunctionsObj.HexNeighbour(posX + Left, posY + Top, 0, k)
                                tCoord2 = ai.game.HandyFunctionsObj.HexNeighbour(tX + Left, tY + Top, 0, k)
                                If tCoord1.onmap AndAlso ai.game.Data.MapObj(0).HexObj(tCoord1.x, tCoord1.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(tCoord1.x, tCoord1.y).UnitCounter > -1 Then
                                    tempInt4 += 1
                                End If
                                If tCoord2.onmap AndAlso ai.game.Data.MapObj(0).HexObj(tCoord2.x, tCoord2.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(tCoord2.x, tCoord2.y).UnitCounter > -1 Then
                                    tempInt5 += 1
                                End If
                            Next

                            If tempInt4 = 3 And tempInt4 > tempInt5 Then
                                Log = Log & "*Abandon exposed position3: +" & (20 + CInt(Math.Abs(initialPower * 0.05) / (front.units.counter + 1))).ToString
                                initialPower += 20 + CInt(Math.Abs(initialPower * 0.05) / (front.units.counter + 1))
                            ElseIf tempInt4 = 4 And tempInt4 > tempInt5 Then
                                Log = Log & "*Abandon exposed position4: +" & (100 + CInt(Math.Abs(initialPower * 0.2) / (front.units.counter + 1))).ToString
                                initialPower += 100 + CInt(Math.Abs(initialPower * 0.2) / (front.units.counter + 1))
                            ElseIf tempInt4 >= 5 And tempInt4 > tempInt5 Then
                                Log = Log & "*Abandon exposed position5: +" & (200 + CInt(Math.Abs(initialPower * 0.35) / (front.units.counter + 1))).ToString
                                initialPower += 200 + CInt(Math.Abs(initialPower * 0.35) / (front.units.counter + 1))
                            End If

                        End If

                        ' Moving from a supplied hex into an own hex that ends beyond maximum
                        ' supply range is penalised, with a larger fixed part when ProdBonus is
                        ' below 100.
                        If (transformedSupply.Value(tX, tY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And ownerInitialBeforeAlgo.Value(tX, tY) = 1) AndAlso transformedSupply.Value(fromX, fromY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If Not (ai.GetRegime(ai.map.HexObj(GetRealX(tX), tY + Top).Regime) = ai.GetGameDataTurn()) And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                    Log = Log & "*MoveOutOfSup: -" & (125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    initialPower -= 125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                Else
                                    Log = Log & "*MoveOutOfSup: -" & (425 + CInt(Abs(initialPower * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    initialPower -= 425 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                End If
                            ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                    Log = Log & "*MoveOutOfSup: -" & (125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    initialPower -= 125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                Else
                                    Log = Log & "*MoveOutOfSup: -" & (125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                    initialPower -= 125 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                                End If
                            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                Log = Log & "*MoveOutOfSup: -" & (425 + CInt(Abs(initialPower * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower -= 425 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            Else
                                Log = Log & "*MoveOutOfSup: -" & (425 + CInt(Abs(initialPower * 0.75) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                                initialPower -= 425 + CInt(Abs(initialPower * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                            End If
                        End If

                        ' Ending on an own hex that friendlySupplyIdeal marks at 999 or more costs
                        ' 50 + |p|/units.
                        If friendlySupplyIdeal.Value(tX, tY) >= 999 And ownerInitialBeforeAlgo.Value(tX, tY) = 1 Then
                            Log = Log & "*MoveOutOfIDEALSup: -" & (50 + CInt(CSng(Abs(initialPower) / (front.units.counter + 1)))).ToString
                            initialPower -= 50 + CInt(CSng(Abs(initialPower) / (front.units.counter + 1)))
                        End If
                    End If

                End If
            Next
        Next

        ' initialPower is capped at 99000 before joining Score; there is no lower cap.
        If initialPower > 99000 Then
            initialPower = 99000
        End If

        Score += CInt(initialPower)
        ' The stack and front-shape bonuses from the start of the method join here, unscaled.
        Score += scoreStackChangeBonus

        ' Flat penalty tiers apply when the own out-of-supply ratio rose: more than 0.3 worse
        ' costs 1000, down to 25 for a rise between 0.01 and 0.02.
        If initEncRatio1 - finalEncRatio1 < 0 Then
            If initEncRatio1 - finalEncRatio1 < -0.3 Then
                Score -= 1000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.2 Then
                Score -= 500
            ElseIf initEncRatio1 - finalEncRatio1 < -0.1 Then
                Score -= 250
            ElseIf initEncRatio1 - finalEncRatio1 < -0.05 Then
                Score -= 125
            ElseIf initEncRatio1 - finalEncRatio1 < -0.02 Then
                Score -= 50
            ElseIf initEncRatio1 - finalEncRatio1 < -0.01 Then
                Score -= 25
            Else
                Score -= 0
            End If
        End If
        ' maxScore3 is a tenth of |Score|, at least 400, and is the scale for the Schwerpunkt and
        ' spread terms.
        maxScore3 = Abs(Math.Max(400, Math.Abs(CInt(Score / 10))))
        If maxScore3 < 200 Then maxScore3 = 200

        pointScoreBonus = 0
        ' The Schwerpunkt bonus applies only when the destination sum beats the start sum:
        ' maxScore3 times after/Max(20, before). Example: 100 before, 150 after and maxScore3 600
        ' give 900, before the stance multipliers and divisors.
        If schwerpunktPowerAfter > belowSchwerpunktPowerWithoutMod Then
            pointScoreBonus = CInt(maxScore3 * (schwerpunktPowerAfter / Math.Max(20, belowSchwerpunktPowerWithoutMod)))
        End If
        If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso pointScoreBonus > 0 Then
            If front.AverageStrength >= 4.7 Or front.UnitCountRatio >= 1.5 Then
                pointScoreBonus = CInt(pointScoreBonus * 3.5)
            ElseIf front.AverageStrength >= 4.5 Or front.UnitCountRatio >= 1.5 Then
                pointScoreBonus = CInt(pointScoreBonus * 2.5)
            ElseIf front.AverageStrength >= 4.2 Or front.UnitCountRatio >= 1.2 Then
                pointScoreBonus = CInt(pointScoreBonus * 1.5)
            ElseIf front.AverageStrength >= 3.9 Or front.UnitCountRatio >= 1.0 Then
                pointScoreBonus = CInt(pointScoreBonus * 1.25)
            End If
        End If

        If pointScoreBonus > 0 And front.sandUsage Then
            pointScoreBonus = CInt(pointScoreBonus ^ 0.75)
        End If

        Log = Log & "*Schwerpunkt (" & (tX + Left).ToString & "," & (tY + Top).ToString & "): +" & pointScoreBonus.ToString

        ' Stance divisors: /3 defensive, /6 for stance 1 or sandbag, /20 for stance 4.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            pointScoreBonus = CInt(pointScoreBonus / 3)
        ElseIf front.Stance = 1 OrElse front.Stance = DC2Enumerations.FrontStance.Sandbag Then
            pointScoreBonus = CInt(pointScoreBonus / 6)
        ElseIf front.Stance = 4 Then
            pointScoreBonus = CInt(pointScoreBonus / 20)
        End If

        If front.PocketCleaning And pointScoreBonus > 0 Then
            pointScoreBonus = pointScoreBonus * 3
        End If

        If ai.VAR_ZONES_TYPE = 2 Then
            pointScoreBonus = CInt(pointScoreBonus / 2)
        End If

        Score += pointScoreBonus
        ' Weakened offensive fronts (strengthModifier 1 to 99) under VAR_ZONES_TYPE 1 add the
        ' bonus again, scaled by 100/strengthModifier; 60 adds 1.67 times it.
        If front.strengthModifier > 0 And front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
            Score += CInt(pointScoreBonus * 100 / front.strengthModifier)
        End If

        ' Sand terms use counterE (power ending in the front or attack area) and counterF (power
        ' ending outside). outsideShare is the outside fraction, and the penalty is sandBase times
        ' that share times 5 (defensive, stance 1 or 4) or 3. Example: sandBase 600 with 200 of
        ' 1000 outside on defence costs 600.
        If front.sandUsage And (counterE > 0 Or counterF > 0) Then
            sandBase = Abs(Math.Max(500, Math.Abs(CInt(Score / 3))))
            If ai.VAR_CONSISTENT_OPPORTUNITY Then
                sandBase = Abs(Math.Min(800, Math.Abs(CInt(Score / 1))))
            End If
            outsideShare = CSng(counterF / (counterE + counterF))
            If outsideShare > 0 Then
                If front.Stance = DC2Enumerations.FrontStance.Defensive Or front.Stance = 1 Or front.Stance = 4 Then
                    Score -= CInt(CSng(sandBase * 5 * outsideShare))
                    Log = Log & "*SAND_OutOfArea: -" & CInt(CSng(sandBase * outsideShare * 5.0!)).ToString
                Else
                    Score -= CInt(CSng(sandBase * 3 * outsideShare))
                    Log = Log & "*SAND_OutOfArea: -" & CInt(CSng(sandBase * outsideShare * 3.0!)).ToString
                End If
            End If

            ' tempInt2 becomes the average power per front unit, the yardstick for objective
            ' weights.
            tempInt2 = 0
            For i = 0 To front.units.counter
                tempInt3 = front.units.unr(i)
                tempInt2 += DrawMod.TGame.Data.UnitObj(tempInt3).TempUnitPowerAbs
            Next
            If tempInt2 > 0 Then tempInt2 = CInt(tempInt2 / (front.units.counter + 1))

            ' On defence, each weighted objective adds a share of sandBase scaled by its weight
            ' against the average unit power. It also adds a tier bonus, from 1.5 times the
            ' average down to a sixth. The sum is raised to the power 0.8.
            If front.Stance = DC2Enumerations.FrontStance.Defensive And Not IsNothing(frontCenterOfMass) And tempInt2 > 0 Then
                tempInt = 0
                sandBonus = 0
                For i = 0 To frontCenterOfMass.counter
                    tempInt = 0
                    If frontCenterOfMass.coord(i).data1 > 0 Then
                        tempInt3 = CInt(Math.Sqrt(Max(1, frontCenterOfMass.coord(i).data1)))
                        tempInt += CInt(CInt(sandBase / (1.1 * (frontCenterOfMass.counter + 1))) * (Min(Max(1, frontCenterOfMass.coord(i).data1), tempInt2) / tempInt2))
                        If frontCenterOfMass.coord(i).data1 >= tempInt2 * 1.5 Then
                            tempInt += CInt(sandBase / (frontCenterOfMass.counter + 1))
                        ElseIf frontCenterOfMass.coord(i).data1 >= tempInt2 Then
                            tempInt += CInt(sandBase / (1.1 * (frontCenterOfMass.counter + 1)))
                        ElseIf frontCenterOfMass.coord(i).data1 >= tempInt2 / 2 Then
                            tempInt += CInt(sandBase / (1.2 * (frontCenterOfMass.counter + 1)))
                        ElseIf frontCenterOfMass.coord(i).data1 >= tempInt2 / 4 Then
                            tempInt += CInt(sandBase / (1.3 * (frontCenterOfMass.counter + 1)))
                        ElseIf frontCenterOfMass.coord(i).data1 >= tempInt2 / 6 Then
                            tempInt += CInt(sandBase / (1.4 * (frontCenterOfMass.counter + 1)))
                        End If
                        If frontCenterOfMass.coord(i).data2 = 1 Then
                            sandBonus = CInt(sandBonus / 10)
                        End If
                        sandBonus += tempInt
                    End If
                Next

                If sandBonus > 0 Then
                    sandBonus = CInt(sandBonus ^ 0.8)
                End If
                Log = Log & "*SAND_DefUnitsOnObjectives: +" & sandBonus.ToString

                Score += sandBonus
            End If
        End If

        ' Spread term for FrontType 1 fronts of average strength under 4.5, computed after
        ' MakeSpreadMatrix. Each supplied hex of the front adds maxScore3 times the fractional
        ' drop from spreadMatrixEnemyFull to spreadMatrixEnemy, both square-rooted and weighted.
        ' The share is halved unless the hex is enemy-held on offence or own-held otherwise.
        If front.FrontType = 1 And front.AverageStrength < 4.5 Then

            MakeSpreadMatrix()
            spreadFull = 0
            spreadPart = 0
            specSpreadValue = 0
            For X = 0 To Width
                For Y = 0 To Height

                    If FrontArea.Value(X, Y) = front.FrontID AndAlso transformedSupply.Value(X, Y) < 999 Then

                        considerHex = True

                        ' Under tempvolume, hexes within 2 of the enemy with no Location are
                        ' ignored; hexes beyond the 25 percent supply range are always ignored.
                        If tempvolume AndAlso (origEnemyDistance.Value(X, Y) <= 2 And ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).Location = -1) Then
                            considerHex = False
                        End If

                        If transformedSupply.Value(X, Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            considerHex = False
                        End If

                        If considerHex Then

                            ' Hexes exactly at the 25 percent range weigh 10 and those below it
                            ' 20. A hex held by the relevant side weighs vpMatrix + 20 instead.
                            If transformedSupply.Value(X, Y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                pointWeight = 20
                            Else
                                pointWeight = 10
                            End If

                            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                If ownerInitialBeforeAlgo.Value(X, Y) = 2 Then pointWeight = vpMatrix.Value(X, Y) + 20
                            ElseIf ownerInitialBeforeAlgo.Value(X, Y) = 1 Then
                                pointWeight = vpMatrix.Value(X, Y) + 20
                            End If

                            spreadFull = CInt(System.Math.Sqrt(spreadMatrixEnemyFull.Value(X, Y)) * pointWeight)
                            spreadPart = CInt(System.Math.Sqrt(spreadMatrixEnemy.Value(X, Y)) * pointWeight)

                            If spreadFull > 0 AndAlso spreadPart < spreadFull Then

                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                    If ownerInitialBeforeAlgo.Value(X, Y) = 2 Then
                                        specSpreadValue += CInt((spreadFull - spreadPart) / spreadFull * maxScore3)
                                    Else
                                        specSpreadValue += CInt((spreadFull - spreadPart) / spreadFull * maxScore3 / 2)
                                    End If
                                ElseIf ownerInitialBeforeAlgo.Value(X, Y) = 1 Then
                                    specSpreadValue += CInt((spreadFull - spreadPart) / spreadFull * maxScore3)
                                Else
                                    specSpreadValue += CInt((spreadFull - spreadPart) / spreadFull * maxScore3 / 2)
                                End If
                            End If

                        End If

                    End If

                Next
            Next

            ' The total is compressed: to the power 0.4 or 0.6 on offence, then divided further
            ' for strong fronts, or to 0.75 otherwise. It is then squeezed in steps above 1, 1.5,
            ' 2, 2.5, 3 and 4 times maxScore3, and never exceeds 5 times. Example: maxScore3 400
            ' turns 700 into 640, then 624.
            If specSpreadValue > 0 Then

                If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        specSpreadValue = CInt(specSpreadValue ^ 0.4)
                    Else
                        specSpreadValue = CInt(specSpreadValue ^ 0.6)
                    End If

                    If front.AverageStrength >= 4.3 Then
                        specSpreadValue = CInt(specSpreadValue / 4)
                    ElseIf front.AverageStrength >= 3.9 Then
                        specSpreadValue = CInt(specSpreadValue / 2)
                    ElseIf front.AverageStrength >= 3.65 Then
                        specSpreadValue = CInt(specSpreadValue / 1.5)
                    End If
                Else
                    specSpreadValue = CInt(specSpreadValue ^ 0.75)
                End If
                If specSpreadValue > maxScore3 Then specSpreadValue = maxScore3 + CInt((specSpreadValue - maxScore3) * 0.8)
                If specSpreadValue > CInt(maxScore3 * 1.5) Then specSpreadValue = CInt(maxScore3 * 1.5) + CInt((specSpreadValue - maxScore3 * 1.5) * 0.6)
                If specSpreadValue > maxScore3 * 2 Then specSpreadValue = maxScore3 * 2 + CInt((specSpreadValue - maxScore3 * 2) * 0.4)
                If specSpreadValue > CInt(maxScore3 * 2.5) Then specSpreadValue = CInt(maxScore3 * 2.5) + CInt((specSpreadValue - maxScore3 * 2.5) * 0.2)
                If specSpreadValue > maxScore3 * 3 Then specSpreadValue = maxScore3 * 3 + CInt((specSpreadValue - maxScore3 * 3) * 0.01)
                If specSpreadValue > maxScore3 * 4 Then specSpreadValue = maxScore3 * 4 + CInt((specSpreadValue - maxScore3 * 4) * 0.05)
                If specSpreadValue > maxScore3 * 5 Then specSpreadValue = maxScore3 * 5
                Log = Log & "*SpreadScore +" & specSpreadValue.ToString
                Score += specSpreadValue
            End If

        End If

        ' Vigor penalty, active only when RuleVar(399) > 0. Each moving or attacking unit's
        ' average vigor picks a share of Max(500, |Score|^0.75): all of it below 33, down to 1.5%
        ' below 87, and none from 87 up. Example: vigor 50 with base 500 costs 190.
        If ai.game.Data.RuleVar(399) > 0 Then

            For i = 0 To MoveList.Counter
                If MoveList.Move(i).MoveTo.onmap Or MoveList.Move(i).AttackOn.onmap Then
                    vigorBase = Max(300, CInt(Abs(Score) ^ 0.75))
                    If vigorBase < 500 Then vigorBase = 500
                    tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    vigor = ai.game.HandyFunctionsObj.GetAverageVigor(tempUnr)

                    tempInt = 0
                    If vigor < 33 Then
                        tempInt = vigorBase * 1
                    ElseIf vigor < 48 Then
                        tempInt = CInt(vigorBase * 0.6)
                    ElseIf vigor < 55 Then
                        tempInt = CInt(vigorBase * 0.38)
                    ElseIf vigor < 62 Then
                        tempInt = CInt(vigorBase * 0.22)
                    ElseIf vigor < 67 Then
                        tempInt = CInt(vigorBase * 0.12)
                    ElseIf vigor < 72 Then
                        tempInt = CInt(vigorBase * 0.07)
                    ElseIf vigor < 82 Then
                        tempInt = CInt(vigorBase * 0.04)
                    ElseIf vigor < 87 Then
                        tempInt = CInt(vigorBase * 0.015)
                    End If

                    ' With RuleVar(470) > 0 the penalty grows with the round: double up to round
                    ' 8, triple up to 12 and quadruple after that.
                    If ai.game.Data.RuleVar(470) > 0 AndAlso ai.game.Data.Round > 4 Then
                        If ai.game.Data.Round <= 8 Then
                            tempInt = tempInt * 2
                        ElseIf ai.game.Data.Round <= 12 Then
                            tempInt = tempInt * 3
                        Else
                            tempInt = tempInt * 4
                        End If
                    End If

                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        If vigor < 66 Then
                            tempInt = tempInt * 2
                        Else
                            tempInt = CInt(tempInt * 1.5)
                        End If
                    End If

                    If vigor < 90 And tempInt > 0 Then
                        Log = Log & " ,Worsen-Vigor penalty: -" & tempInt.ToString
                        Score -= tempInt
                    End If
                End If

                ' Entrenchment loss for units starting in supply: the penalty is a share of
                ' Max(250, |Score|) times the unit's entrenchment above auto, in percent.
                If MoveList.Move(i).MoveTo.onmap Or MoveList.Move(i).AttackOn.onmap Then
                    tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    tX = ai.game.Data.UnitObj(tempUnr).X - Left
                    tY = ai.game.Data.UnitObj(tempUnr).Y - Top

                    If transformedSupply.Value(tX, tY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                            If Not MoveList.Move(i).IsArt Or MoveList.Move(i).MoveTo.onmap Then

                                entrBase = Abs(Score)
                                If entrBase < 250 Then entrBase = 250
                                entrench = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(tempUnr, -1)

                                If tempvolume Then

                                    If ai.game.Data.Round <= 1 And Not front.sandUsage Then
                                        tempInt = CInt(entrBase * 1 * entrench / 100)
                                    ElseIf ai.game.Data.Round <= 3 And Not front.sandUsage Then
                                        tempInt = CInt(entrBase * 0.8 * entrench / 100)
                                    ElseIf front.sandUsage Then
                                        If enemyDistance.Value(tX, tY) <= 1 Then
                                            tempInt = CInt(entrBase * 0.55 * entrench / 100)
                                        ElseIf enemyDistance.Value(tX, tY) <= 2 Then
                                            tempInt = CInt(entrBase * 0.45 * entrench / 100)
                                        ElseIf enemyDistance.Value(tX, tY) <= 4 Then
                                            tempInt = CInt(entrBase * 0.35 * entrench / 100)
                                        Else
                                            tempInt = CInt(entrBase * 0.25 * entrench / 100)
                                        End If
                                    Else
                                        tempInt = CInt(entrBase * 0.55 * entrench / 100)
                                    End If
                                Else
                                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                        If enemyDistance.Value(tX, tY) <= 1 Then
                                            tempInt = CInt(entrBase * 0.3 * entrench / 100)
                                        Else
                                            tempInt = CInt(entrBase * 0.15 * entrench / 100)
                                        End If
                                    ElseIf enemyDistance.Value(tX, tY) <= 1 Then
                                        tempInt = CInt(entrBase * 0.15 * entrench / 100)
                                    Else
                                        tempInt = CInt(entrBase * 0.05 * entrench / 100)
                                    End If

                                    tempInt = CInt(entrBase * 0.4 * entrench / 100)
                                End If

                                ' Units that really need protection use half of entrBase times
                                ' entrenchment, whatever the branch above chose.
                                If isUnitThatReallyNeedsProtection(tempUnr) Then
                                    tempInt = CInt(entrBase * 0.5 * entrench / 100)
                                End If

                                ' Other units in the start hex reduce the penalty, and any
                                ' defensive-line unit among them cancels it. Their average
                                ' entrenchment is scaled down if their power is below the unit's.
                                ' The penalty is divided by 10, 7 or 3 when that average reaches
                                ' 90, 66 or 50 percent of the unit's. Example: unit 100 and others
                                ' 80 divide it by 7.
                                If DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y).UnitCounter > 0 Then

                                    entrSum = 0
                                    powerSum = 0
                                    defLineCount = 0
                                    tempInt4 = 0

                                    For tempInt2 = 0 To DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y).UnitCounter
                                        tempInt3 = DrawMod.TGame.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(tempUnr).X, ai.game.Data.UnitObj(tempUnr).Y).UnitList(tempInt2)
                                        If tempInt3 <> tempUnr Then
                                            entrSum += ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(tempInt3, -1)
                                            powerSum += ai.game.Data.UnitObj(tempInt3).TempUnitPower
                                            tempInt4 += 1

                                            If ai.game.HandyFunctionsObj.IsDefensiveLineUnit(tempInt3) Then
                                                defLineCount += 1
                                            End If
                                        End If
                                    Next

                                    If defLineCount > 0 Then
                                        tempInt = 0
                                    End If
                                    If tempInt4 > 0 Then
                                        entrSum = CInt(entrSum / tempInt4)
                                        If powerSum < ai.game.Data.UnitObj(tempUnr).TempUnitPower Then
                                            entrSum = CInt(entrSum * powerSum / ai.game.Data.UnitObj(tempUnr).TempUnitPower)
                                        End If

                                        If entrSum > entrench * 0.9 Then
                                            tempInt = CInt(tempInt / 10)
                                        ElseIf entrSum > entrench * 0.66 Then
                                            tempInt = CInt(tempInt / 7)
                                        ElseIf entrSum > entrench * 0.5 Then
                                            tempInt = CInt(tempInt / 3)
                                        End If
                                    End If

                                End If

                                Log = Log & " ,Lose-Entr penalty: -" & tempInt.ToString
                                Score -= tempInt
                            End If
                        ElseIf (front.Stance = DC2Enumerations.FrontStance.Offensive Or front.Stance = 1 Or front.Stance = DC2Enumerations.FrontStance.Sandbag) AndAlso (Not MoveList.Move(i).IsArt Or MoveList.Move(i).MoveTo.onmap) Then

                            ' Offensive, stance 1 and sandbag fronts pay less for leaving
                            ' entrenchment the stronger the front is: 3% of entrBase times
                            ' entrenchment above 4.6 average strength, rising to 30% at 3.4 or
                            ' below.
                            entrBase = Math.Abs(Score)
                            If entrBase < 200 Then entrBase = 200
                            entrench = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(tempUnr, -1)

                            If front.AverageStrength > 4.6 Then
                                tempInt = CInt(entrBase * 0.03 * entrench / 100)
                            ElseIf front.AverageStrength > 4.2 Then
                                tempInt = CInt(entrBase * 0.08 * entrench / 100)
                            ElseIf front.AverageStrength > 3.9 Then
                                tempInt = CInt(entrBase * 0.13 * entrench / 100)
                            ElseIf front.AverageStrength > 3.7 Then
                                tempInt = CInt(entrBase * 0.17 * entrench / 100)
                            ElseIf front.AverageStrength > 3.4 Then
                                tempInt = CInt(entrBase * 0.25 * entrench / 100)
                            Else
                                tempInt = CInt(entrBase * 0.3 * entrench / 100)
                            End If

                            Log = Log & " ,Lose-Entr penalty: -" & tempInt.ToString
                            Score -= tempInt
                        End If
                    End If
                End If
            Next

        End If

        ' Without debug the long log is dropped, and the returned string is just "x".
        If Not ai.VAR_DEBUG_ON Then
            Log = "x"
        End If

        ' In debug mode, the names of units with a move destination are appended.
        If ai.VAR_DEBUG_ON And MoveList.Counter > -1 Then

            Log &= "..... UNITS: "
            For i = 0 To MoveList.Counter
                tempUnr = -1
                If MoveList.Move(i).MoveTo.onmap Then
                    tX = GetMatrixX(MoveList.Move(i).MoveTo.x)
                    tY = MoveList.Move(i).MoveTo.y - Top

                    tempUnr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                    Log = Log & ai.game.Data.UnitObj(tempUnr).Name & ","
                End If
            Next

        End If

        ' logString and the return value carry the same text.
        logString = Log
        Return Log

    End Function

End Class
