' Plans one front's defensive and retreat moves on theater-wide matrices, then writes the chosen
' moves back into those matrices so later planning sees their effect. SetRetreatDefendMove and
' SetDefendMoveBACKUP each reset MoveList, pick a target by scanning matrix hexes, and set Score
' for the caller to compare. When they cannot produce a move, they add the hex they rejected to
' passList with code 2, so repeated calls with the same list move on to other hexes.
' ImplementMoveList reads whatever MoveList holds and updates Owner, allTroops and
' tookNonFriendlyHex, so it must run after a move list has been built. All three work in matrix
' coordinates: x goes through GetMatrixX and GetRealX, y is offset by Top. MoveCostMove and
' MoveFromMove are indexed by a unit's position in front.units.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class AITheater

#Region "Retreat"

#Region "SetRetreatDefendMove"
    ''' <summary>
    ''' Runs in two phases. First it picks the friendly hex under the heaviest weighted enemy
    ''' strength within MaxDist. Then it searches friendly reachable hexes for a unit standing there
    ''' and keeps the destination with the lowest score. MoveList ends with at most one move. Score
    ''' becomes 1000 minus the compressed best score when a move is made, and 0 otherwise. triedX
    ''' and triedY record the chosen source hex. Only passList gets additions; tempPassList and
    ''' tryPassList are only read.
    ''' </summary>
    Sub SetRetreatDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False, Optional ByVal MaxDist As Integer = 3, Optional ByVal blockAlreadyMoved As Boolean = False, Optional ByRef excludeUnitAiId As SimpleList = Nothing)

        ' Reused for two things. In phase one it is the highest enemy strength found at any source
        ' hex. In phase two it is the lowest destination score for the unit being moved, because
        ' lower scores win there.
        Dim retreatDefendscore As Integer
        Dim i As Integer
        Dim j As Integer
        Dim index As Integer
        Dim unr As Integer

        Dim moveScore As Integer
        Dim moveX As Integer
        Dim moveY As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim movecost As Integer
        Dim tempzaehler4 As Integer
        Dim lowestap As Integer
        Dim dontmove As Boolean
        Dim tempLoc As Coordinate
        Dim moveStrength As Integer
        Dim enemyStrength As Integer
        Dim tempFrontArea As AIMatrix
        Dim maxFrontValue As Integer
        Dim minFrontValue As Integer
        Dim maxAreaValue As Integer
        Dim sumCloseValue As Integer
        Dim countClose As Integer
        Dim bestStartX As Integer
        Dim bestStartY As Integer
        Dim bestSupplyGain As Integer
        Dim moveSupplyGain As Integer
        Dim troopRoot As Integer
        Dim stackCounter As Integer
        Dim tempUnitOnHex As Integer
        Dim createMoveBoolean As Boolean
        Dim excludeUnitAiidFound As Boolean
        Dim cleardir As Integer
        Dim influencing As Coordinate

        MoveList = New AIMoveList
        ' Stance 4 makes supply gain the primary key for choosing a destination, with the score
        ' deciding only ties.
        Dim useSupplyGain As Boolean = front.Stance = 4
        retreatDefendscore = -9999
        triedX = -1
        ' Stay -1 unless phase one finds a source hex.
        triedY = -1

        ' A front-area matrix built for this front. It is reshaped below into the value scale that
        ' destination hexes are compared against.
        tempFrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)

        ' Fronts with stance 1 or 4 are relabelled with this front's id, so their ground joins
        ' this front's region before every other value is cleared to 0 and the merged region is
        ' set to 1.
        For index = 0 To frontList.Counter Step 1
            If frontList.Front(index).Stance = 1 Or frontList.Front(index).Stance = 4 Then
                tempFrontArea.SetValueXToValueY(frontList.Front(index).FrontID, front.FrontID)
            End If
        Next index

        tempFrontArea.SetAllValuesNotValueXTo(0, front.FrontID)

        'solid zone found
        tempFrontArea.SetValueXToValueY(front.FrontID, 1)
        tempFrontArea.ExpandAndAddValueForSameRegime(99)

        tempFrontArea.RemoveValuesByMask(Owner, 2, -1)
        ' Values are multiplied by 1000 before the remaining masking and averaging, so every
        ' threshold derived below is on that scale.
        tempFrontArea.MultiplyAllValues(1000)
        tempFrontArea.RemoveValuesByMask(enemyUnitDistance, 1, -1)
        tempFrontArea = tempFrontArea.AverageValuesForSameRegime(5, Owner, False, -1)

        ' These gather four statistics from the reshaped matrix: the highest and lowest positive
        ' value on this front's hexes, the highest value anywhere, and the average positive value
        ' on hexes next to an enemy.
        maxFrontValue = 0
        minFrontValue = 999999
        maxAreaValue = 0
        sumCloseValue = 0
        countClose = 0

        For i = 0 To Width Step 1
            For j = 0 To Height Step 1
                ' The first pass only counts hexes whose FriendlySupply is below
                ' ai.VAR_SUPPLY_25PERCENT_RANGE and that lie 1 to 5 hexes from an enemy unit.
                If FriendlySupply.Value(i, j) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    If enemyUnitDistance.Value(i, j) >= 1 And enemyUnitDistance.Value(i, j) <= 5 Then
                        If FrontArea.Value(i, j) = front.FrontID Then
                            If tempFrontArea.Value(i, j) > maxFrontValue Then
                                maxFrontValue = tempFrontArea.Value(i, j)
                            End If
                            If tempFrontArea.Value(i, j) > 0 And tempFrontArea.Value(i, j) < minFrontValue Then
                                minFrontValue = tempFrontArea.Value(i, j)
                            End If
                        End If
                        If tempFrontArea.Value(i, j) > maxAreaValue Then
                            maxAreaValue = tempFrontArea.Value(i, j)
                        End If
                        If enemyUnitDistance.Value(i, j) = 1 And tempFrontArea.Value(i, j) > 0 Then
                            sumCloseValue += tempFrontArea.Value(i, j)
                            countClose += 1
                        End If
                    End If
                End If
            Next j
        Next i

        ' If no counted hex of this front had a positive value, the whole matrix is rescanned
        ' without the supply and distance filters. Anything found in the first pass is kept and
        ' can only be raised or lowered further.
        If maxFrontValue = 0 Then
            For i = 0 To Width Step 1
                For j = 0 To Height Step 1
                    If FrontArea.Value(i, j) = front.FrontID Then
                        If tempFrontArea.Value(i, j) > maxFrontValue Then
                            maxFrontValue = tempFrontArea.Value(i, j)
                        End If
                        If tempFrontArea.Value(i, j) > 0 And tempFrontArea.Value(i, j) < minFrontValue Then
                            minFrontValue = tempFrontArea.Value(i, j)
                        End If
                    End If
                    If tempFrontArea.Value(i, j) > maxAreaValue Then
                        maxAreaValue = tempFrontArea.Value(i, j)
                    End If
                Next j
            Next i
        End If

        ' Turns the sum into an average of the positive values found on hexes adjacent to enemies.
        If countClose > 0 Then
            sumCloseValue = CInt(sumCloseValue / countClose)
        End If
        ' These raise the minimum to floors derived from the other statistics. Example: maxFront
        ' 8000, min 1500, close average 10000, maxArea 30000. The first floor gives 2000, the
        ' second gives 2500, and the third does not apply because 24000 is not below 30000. Adding
        ' 100 then gives 2600.
        If minFrontValue < maxFrontValue / 4 Then
            minFrontValue = CInt(maxFrontValue / 4)
        End If
        If minFrontValue < sumCloseValue / 4 Then
            minFrontValue = CInt(sumCloseValue / 4)
        End If
        If minFrontValue < maxAreaValue / 24 And maxFrontValue * 3 < maxAreaValue Then
            minFrontValue = CInt(maxAreaValue / 24)
        End If
        minFrontValue += 100

        retreatDefendscore = -9999

        ' Phase one: find the source hex.
        For index = 0 To Me.front.units.counter Step 1

            ' A negative index means the AI id did not resolve to a unit, and such units are
            ' skipped.
            tempUnitOnHex = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(index))
            If tempUnitOnHex >= 0 Then
                If ai.game.Data.UnitObj(tempUnitOnHex).X >= 0 Then
                    If ai.game.Data.UnitObj(tempUnitOnHex).Y >= 0 Then

                        ' Converts to matrix coordinates. The bounds checks that follow drop units
                        ' standing outside this theater's window.
                        tempX = GetMatrixX(ai.game.Data.UnitObj(tempUnitOnHex).X)
                        tempY = ai.game.Data.UnitObj(tempUnitOnHex).Y - Top

                        If tempX >= 0 Then
                            If tempY >= 0 Then
                                If tempX <= Width Then
                                    If tempY <= Height Then

                                        ' True here means the unit may be considered: either no
                                        ' exclusion list was passed, or the list does not contain
                                        ' this unit's AI id.
                                        excludeUnitAiidFound = False
                                        If VB.IsNothing(excludeUnitAiId) Then
                                            excludeUnitAiidFound = True
                                        Else
                                            If excludeUnitAiId.FindNr(front.units.AIid(index), -1, -1, -1, -1, -1) = -1 Then
                                                excludeUnitAiidFound = True
                                            End If
                                        End If

                                        ' With blockAlreadyMoved set, units whose DidMove is true
                                        ' are skipped.
                                        If (blockAlreadyMoved = False Or ai.game.Data.UnitObj(tempUnitOnHex).DidMove = False) And excludeUnitAiidFound = True Then

                                            ' And binds tighter than Or, so this reads as Owner 1,
                                            ' or Owner 3 with TempProtector false. Units with
                                            ' TempProtector set on an Owner 1 hex still pass.
                                            If Owner.Value(tempX, tempY) = 1 Or Owner.Value(tempX, tempY) = 3 And ai.game.Data.UnitObj(tempUnitOnHex).TempProtector = False Then

                                                ' Strictly below MaxDist, while the first-step check
                                                ' in phase two allows a distance equal to MaxDist.
                                                If (enemyUnitDistance.Value(tempX, tempY) < MaxDist) Then

                                                    ' Full pressure counts whole and plain pressure
                                                    ' counts half. Then retreatBackup adds value/400 of
                                                    ' the total, and the stack adds 25% times the square
                                                    ' root of the unit count. Example: 400 with backup
                                                    ' 100 gives 500. With two units (UnitCounter 1) it
                                                    ' becomes 500 + CInt(500 * 0.25 * 1.414) = 677.
                                                    enemyStrength = enemyPressureFull.Value(tempX, tempY)
                                                    enemyStrength += CInt(EnemyPressure.Value(tempX, tempY) / 2)

                                                    enemyStrength += CInt(enemyStrength * retreatBackup.Value(tempX, tempY) / 400)

                                                    ' UnitCounter is the index of the last unit on the
                                                    ' hex, so 0 already means one unit, and UnitCounter
                                                    ' + 1 is the count.
                                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).UnitCounter >= 0 Then

                                                        enemyStrength += CInt(enemyStrength * 0.25 * Sqrt(ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).UnitCounter + 1))

                                                    End If


                                                    If enemyStrength > retreatDefendscore Then

                                                        ' A hex present with code 2 in any of the three
                                                        ' lists is skipped, so each call moves on to the
                                                        ' next most pressured hex.
                                                        If Not passList.Exists(tempX, tempY, 2) Then
                                                            If Not tempPassList.Exists(tempX, tempY, 2) Then
                                                                If Not tryPassList.Exists(tempX, tempY, 2) Then

                                                                    retreatDefendscore = enemyStrength
                                                                    moveX = tempX
                                                                    moveY = tempY

                                                                End If

                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If


                                    End If
                                End If
                            End If

                        End If

                    End If
                End If
            End If


        Next

        moveStrength = 0

        ' Phase two runs only if a source hex was found; otherwise Score is simply set to 0.
        If retreatDefendscore > -9999 Then

            moveStrength = retreatDefendscore
            triedX = moveX
            triedY = moveY

            ' Only units standing on moveX, moveY pass the position test below, and that hex was
            ' already bounds-checked in phase one.
            For unr = 0 To front.units.counter Step 1

                tempUnitOnHex = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unr))

                createMoveBoolean = False
                If VB.IsNothing(excludeUnitAiId) Then
                    createMoveBoolean = True
                Else
                    If excludeUnitAiId.FindNr(front.units.AIid(unr), -1, -1, -1, -1, -1) = -1 Then
                        createMoveBoolean = True
                    End If
                End If

                If tempUnitOnHex > -1 And createMoveBoolean = True Then

                    tempX = GetMatrixX(ai.game.Data.UnitObj(tempUnitOnHex).X)
                    tempY = ai.game.Data.UnitObj(tempUnitOnHex).Y - Top

                    bestStartX = -1
                    bestStartY = -1

                    If blockAlreadyMoved = False Or ai.game.Data.UnitObj(tempUnitOnHex).DidMove = False Then

                        If tempX = moveX And tempY = moveY And ai.game.Data.UnitObj(tempUnitOnHex).TempProtector = False Then

                            ' Starts very high so the first acceptable destination is always
                            ' taken. The unit's lowest AP caps which destinations count as
                            ' reachable this turn.
                            retreatDefendscore = 99999999
                            lowestap = ai.game.HandyFunctionsObj.GetLowestAp(tempUnitOnHex, False)
                            bestSupplyGain = Integer.MinValue
                            bestStartX = -1
                            bestStartY = -1

                            For i = 0 To Width Step 1

                                For j = 0 To Height Step 1

                                    ' Only hexes with Owner value 1 are considered as
                                    ' destinations, and the unit's own hex is excluded.
                                    If Owner.Value(i, j) = 1 Then

                                        ' The matrices are looked up by unr, the unit's index in
                                        ' front.units, so that list and MoveCostMove and
                                        ' MoveFromMove must stay aligned.
                                        movecost = MoveCostMove(unr).Value(i, j)

                                        If tempX <> i Or tempY <> j Then
                                            'selfhex is no target hex

                                            If movecost >= 0 And movecost < 999 And movecost <= lowestap Then
                                                'possible move

                                                tempLoc = New Coordinate
                                                tempLoc.x = i
                                                tempLoc.y = j
                                                tempLoc.onmap = True
                                                tempLoc.map = 0

                                                ' The walk follows MoveFromMove predecessors back
                                                ' from i, j. It stops on the hex whose predecessor
                                                ' is the unit's own hex, which is the first step
                                                ' out, or where the chain leaves the map or the
                                                ' matrix. It is capped at 99 steps.
                                                tempzaehler4 = 0

                                                'follow the path back towards the unit's hex
                                                Do While tempLoc.onmap = True And tempzaehler4 < 99 And tempLoc.x <= Width And tempLoc.y <= Height

                                                    If MoveFromMove(unr).Value(tempLoc.x, tempLoc.y).x = tempX And MoveFromMove(unr).Value(tempLoc.x, tempLoc.y).y = tempY Then
                                                        tempLoc.onmap = False
                                                    ElseIf MoveFromMove(unr).Value(tempLoc.x, tempLoc.y).onmap And MoveFromMove(unr).Value(tempLoc.x, tempLoc.y).x <= Width And MoveFromMove(unr).Value(tempLoc.x, tempLoc.y).y <= Height Then
                                                        tempLoc = MoveFromMove(unr).Value(tempLoc.x, tempLoc.y)
                                                    Else
                                                        tempLoc.onmap = False
                                                    End If

                                                    tempzaehler4 += 1

                                                Loop

                                                ' Further checks use the first step: it must be
                                                ' reachable and no more than MaxDist from an enemy
                                                ' unit.
                                                If MoveCostMove(unr).Value(tempLoc.x, tempLoc.y) <= 999 Then
                                                    If enemyUnitDistance.Value(tempLoc.x, tempLoc.y) <= MaxDist Then

                                                        ' The base score falls with the destination's
                                                        ' distance from enemies: 250 at distance 1 and
                                                        ' below, down to 210 at 5 or more. Since lower wins,
                                                        ' farther hexes are mildly favoured.
                                                        moveScore = 250

                                                        If enemyUnitDistance.Value(i, j) = 1 Then
                                                            moveScore = 250
                                                        ElseIf enemyUnitDistance.Value(i, j) = 2 Then
                                                            moveScore = 240
                                                        ElseIf enemyUnitDistance.Value(i, j) = 3 Then
                                                            moveScore = 230
                                                        ElseIf enemyUnitDistance.Value(i, j) = 4 Then
                                                            moveScore = 220
                                                        ElseIf enemyUnitDistance.Value(i, j) >= 5 Then
                                                            moveScore = 210
                                                        End If

                                                        If moveScore < 100 Then
                                                            moveScore = 100
                                                        End If
                                                        If moveScore > 400 Then
                                                            moveScore = 400
                                                        End If

                                                        ' Adds the square root of the square root of the
                                                        ' friendly troops on the first step, after removing
                                                        ' the unit's own power when that hex is its start.
                                                        ' Example: troops 1600 gives a root of 40 and adds
                                                        ' 6.
                                                        troopRoot = CInt(Sqrt(troopsstrength.Value(tempLoc.x, tempLoc.y)))
                                                        If tempLoc.x = tempX And tempLoc.y = tempY Then
                                                            troopRoot -= ai.game.Data.UnitObj(tempUnitOnHex).TempUnitPowerAbs
                                                            If troopRoot < 0 Then
                                                                troopRoot = 0
                                                            End If
                                                        End If
                                                        If troopRoot > 0 Then
                                                            moveScore += CInt(Sqrt(troopRoot))
                                                        End If

                                                        ' Evacuation hexes are penalised: a destination
                                                        ' marked for evacuation triples the score, and a
                                                        ' first step so marked multiplies it by 1.3.
                                                        If EvacuateHex(i, j) Then
                                                            moveScore = moveScore * 3
                                                        End If
                                                        If EvacuateHex(tempLoc.x, tempLoc.y) Then
                                                            moveScore = CInt(moveScore * 1.3)
                                                        End If

                                                        ' These bands scale the score by the destination's
                                                        ' front value relative to minFrontValue, and the
                                                        ' lowest factor wins. Values between 2.5 and 3.5
                                                        ' times the minimum get 0.5, the best band. Values
                                                        ' below half the minimum get 21. Example: minimum
                                                        ' 2600 and value 7000 is about 2.7 times, so the
                                                        ' score is halved.
                                                        If minFrontValue > 0 Then

                                                            If tempFrontArea.Value(i, j) < minFrontValue * 0.5 Then
                                                                moveScore = moveScore * 21
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 0.65 Then
                                                                moveScore = moveScore * 16
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 0.8 Then
                                                                moveScore = moveScore * 13
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 0.95 Then
                                                                moveScore = moveScore * 9
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 1.1 Then
                                                                moveScore = moveScore * 5
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 1.25 Then
                                                                moveScore = CInt(moveScore * 4.25)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 1.5 Then
                                                                moveScore = CInt(moveScore * 3.5)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 1.75 Then
                                                                moveScore = CInt(moveScore * 2.75)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 2 Then
                                                                moveScore = moveScore * 2
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 2.5 Then
                                                                moveScore = CInt(moveScore * 1.25)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 3.5 Then
                                                                moveScore = CInt(moveScore * 0.5)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 4.5 Then
                                                                moveScore = CInt(moveScore * 1.0)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 6 Then
                                                                moveScore = CInt(moveScore * 1.5)
                                                            ElseIf tempFrontArea.Value(i, j) < minFrontValue * 8 Then
                                                                moveScore = CInt(moveScore * 2.5)
                                                            Else
                                                                moveScore = moveScore * 4
                                                            End If
                                                        Else
                                                            moveScore = moveScore * 5
                                                        End If


                                                        ' Unless the front is in real retreat, low
                                                        ' retreatBackup on the first step raises the score:
                                                        ' up to 25 triples it, up to 50 doubles it, up to 75
                                                        ' multiplies it by 1.5.
                                                        If Not front.RealRetreat Then
                                                            If retreatBackup.Value(tempLoc.x, tempLoc.y) <= 25 Then
                                                                moveScore = moveScore + (Math.Abs(moveScore) * 2)
                                                            ElseIf retreatBackup.Value(tempLoc.x, tempLoc.y) <= 50 Then
                                                                moveScore = moveScore + (Math.Abs(moveScore) * 1)
                                                            ElseIf retreatBackup.Value(tempLoc.x, tempLoc.y) <= 75 Then
                                                                moveScore = moveScore + Math.Abs(CInt(moveScore * 0.5))
                                                            End If
                                                            ' Exit For here leaves only the inner j loop. The
                                                            ' rest of this column is skipped, and scanning
                                                            ' resumes with the next i.
                                                            If retreatBackup.Value(moveX, moveY) < retreatBackup.Value(tempLoc.x, tempLoc.y) Then
                                                                If retreatBackup.Value(moveX, moveY) <= 50 And LowestRetreatModifierAllowed <= 50 Then
                                                                    If front.UnitCountRatio >= 0.4 Or front.Strength <> 1 Or front.units.counter >= ai.VAR_FRONTLINE_MAX_LENGTH Then
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            End If

                                                        End If

                                                        ' Moving to a hex with a higher front value that
                                                        ' lies farther from the enemy is penalised by
                                                        ' sqrt(stackCounter + 2) times the score. Example: stackCounter 2
                                                        ' multiplies the score by 3.
                                                        If tempFrontArea.Value(i, j) > tempFrontArea.Value(tempX, tempY) Then

                                                            ' stackCounter is the last-unit index on the first
                                                            ' step, reduced by one when that hex is the unit's
                                                            ' own start.
                                                            If enemyUnitDistance.Value(i, j) > enemyUnitDistance.Value(tempX, tempY) And enemyUnitDistance.Value(moveX, moveY) >= 1 Then
                                                                stackCounter = ai.game.Data.MapObj(0).HexObj(GetRealX(tempLoc.x), tempLoc.y + Top).UnitCounter
                                                                If tempLoc.x = tempX And tempLoc.y = tempY Then
                                                                    stackCounter -= 1
                                                                End If

                                                                If stackCounter >= 0 Then
                                                                    moveScore = moveScore + System.Math.Abs(CInt(moveScore * Math.Sqrt(1 * (stackCounter + 2))))
                                                                End If
                                                            End If
                                                        End If

                                                        ' Twice the move cost is added, so cheaper paths win
                                                        ' among otherwise equal hexes.
                                                        moveScore = moveScore + (MoveCostMove(unr).Value(i, j) * 2)

                                                        If moveScore > -9999 Then
                                                            moveSupplyGain = 0
                                                            ' True means the candidate replaces the current
                                                            ' best. Without supply gain that needs a strictly
                                                            ' lower score, so ties keep the earlier hex.
                                                            dontmove = moveScore < retreatDefendscore
                                                            If useSupplyGain Then

                                                                moveSupplyGain = GetRetreatSupplyGain(GetRealX(tempX), tempY + Top, GetRealX(i), j + Top)

                                                                Dim intTemp As Integer
                                                                ' With supply gain, the first candidate is always
                                                                ' taken. After that a candidate wins on higher gain,
                                                                ' or on equal gain with a strictly lower score.
                                                                If bestStartX >= 0 AndAlso moveSupplyGain <= bestSupplyGain AndAlso (moveSupplyGain <> bestSupplyGain OrElse moveScore >= retreatDefendscore) Then
                                                                    intTemp = 0
                                                                Else
                                                                    intTemp = 1
                                                                End If
                                                                dontmove = intTemp <> 0

                                                            End If
                                                            If dontmove = True Then

                                                                bestSupplyGain = moveSupplyGain
                                                                retreatDefendscore = moveScore
                                                                bestStartX = i
                                                                bestStartY = j

                                                            End If

                                                        End If

                                                    End If
                                                End If

                                            End If

                                        End If
                                    End If

                                Next


                            Next

                            ' Emits a move only if some destination was chosen for this unit.
                            If bestStartX > -1 And Not (tempX = bestStartX And tempY = bestStartY) Then

                                influencing = New Coordinate
                                influencing.x = bestStartX
                                influencing.y = bestStartY
                                influencing.onmap = True
                                influencing.map = 0
                                cleardir = 0

                                If Not (influencing.x = tempX And influencing.y = tempY) Then

                                    Dim CreateMove As AIMove
                                    CreateMove = New AIMove
                                    ' Matrix coordinates are converted back to map coordinates for
                                    ' the move.
                                    CreateMove.UnitAIid = ai.game.Data.UnitObj(tempUnitOnHex).AIid
                                    CreateMove.MoveTo.x = GetRealX(influencing.x)
                                    CreateMove.MoveTo.y = influencing.y + Top
                                    CreateMove.MoveTo.onmap = True

                                    ' These compress the best score in stages and cap it at 1000,
                                    ' so Score stays between 0 and 1000. Example: 600 becomes 500
                                    ' + CInt(100 * 0.75) = 575, giving Score 425.
                                    If retreatDefendscore > 500 Then
                                        retreatDefendscore = 500 + CInt((retreatDefendscore - 500) * 0.75)
                                    End If
                                    If retreatDefendscore > 700 Then
                                        retreatDefendscore = 700 + CInt((retreatDefendscore - 700) * 0.5)
                                    End If
                                    If retreatDefendscore > 900 Then
                                        retreatDefendscore = 900 + CInt((retreatDefendscore - 900) * 0.25)
                                    End If
                                    If retreatDefendscore > 950 Then
                                        retreatDefendscore = 950 + CInt((retreatDefendscore - 950) * 0.1)
                                    End If
                                    If retreatDefendscore > 1000 Then
                                        retreatDefendscore = 1000
                                    End If
                                    Score = 1000 - retreatDefendscore

                                    MoveList.AddMove(CreateMove)
                                    ' The first unit on the source hex that finds a destination
                                    ' ends the call. On success passList is left unchanged, while
                                    ' triedX and triedY still name the source hex.
                                    Exit Sub

                                End If

                            End If

                        End If
                    End If
                End If

            Next

            ' No unit on the chosen hex could move, so the hex is marked with code 2 and later
            ' calls pick the next most pressured hex.
            passList.AddCoord(moveX, moveY, 2)

        End If

        Score = 0

    End Sub


#End Region

#Region "make defend move based on discrepancy between move cost and hex strength"
    ''' <summary>
    ''' Picks one friendly hex on this front under enemy pressure, favouring a low ForceRatio, and
    ''' sends it a single reinforcing unit. The unit must not weaken its own hex relative to its
    ''' enemy pressure more than it strengthens the target. If no unit qualifies, the target is
    ''' added to passList.
    ''' </summary>
    Sub SetDefendMoveBACKUP(ByRef passList As PassHexList)

        Dim j As Integer
        Dim x As Integer
        Dim y As Integer
        Dim FinallyTo As Coordinate
        Dim NextVal As Boolean
        Dim valueNr As Integer
        Dim movedList As UnitList
        Dim chargedPower(,) As Integer
        Dim maxUnits As Integer
        Dim movingUnit As Integer
        Dim movingMoveCosts As Integer
        Dim x4 As Integer
        Dim y4 As Integer
        Dim tempUnitOnHex As Integer
        Dim moveAllowed As Boolean
        Dim fromPressure As Integer
        Dim fromRemaining As Integer
        Dim fromRatio As Integer
        Dim toPressure As Integer
        Dim toStrength As Integer
        Dim toRatio As Integer
        Dim addedPower As Integer
        Dim otherMoveAlreadyDefends As Integer
        Dim CreateMove As AIMove
        Dim d As Integer

        Dim bestScore As Integer
        Dim moveX As Integer
        Dim moveY As Integer
        Dim AttackMoveScore As Integer

        MoveList = New AIMoveList
        bestScore = -9999
        ' The selection loop stops once movedList holds maxUnits entries, so with 1 at most one
        ' unit is sent.
        maxUnits = 1

        For moveX = 0 To Width Step 1
            For moveY = 0 To Height Step 1
                If Owner.Value(moveX, moveY) = 1 Then
                    'potential target hex
                    If FrontArea.Value(moveX, moveY) = Me.front.FrontID Then
                        If EnemyPressure.Value(moveX, moveY) > 0 Then

                            AttackMoveScore = 0
                            ' Lower ForceRatio gives a higher score. Example: ForceRatio 50 gives
                            ' CInt(100 * 0.2) = 20.
                            AttackMoveScore += CInt(100 * (10 / ForceRatio.Value(moveX, moveY)))

                            ' The comparison is strictly greater, so among equal scores the first
                            ' hex scanned wins. Hexes in passList with code 2 and evacuation hexes
                            ' are skipped.
                            If AttackMoveScore > bestScore Then
                                If Not passList.Exists(moveX, moveY, 2) Then
                                    If Not EvacuateHex(moveX, moveY) Then
                                        bestScore = AttackMoveScore
                                        x = moveX
                                        y = moveY
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next moveY
        Next moveX

        ' Any hex found has a score of at least 0, while -9999 means none was found.
        If bestScore > -1 Then

            movedList = New UnitList()

            otherMoveAlreadyDefends = troopsstrength.Value(x, y)
            ' chargedPower holds the power already charged against each start hex by units chosen in
            ' earlier passes of this loop.
            chargedPower = New Integer(Width, Height) {}
            ' Each pass picks the cheapest allowed unit not yet chosen.
            Do
                NextVal = False
                movingMoveCosts = 9999
                For j = 0 To front.units.counter Step 1

                    tempUnitOnHex = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(j))

                    If tempUnitOnHex > -1 Then

                        If movedList.CheckIfPresent(tempUnitOnHex) = False Then

                            ' Keeps only units cheaper than the best found so far in this pass;
                            ' reachability is tested after the loop.
                            If MoveCostMove(j).Value(x, y) < movingMoveCosts Then

                                x4 = GetMatrixX(ai.game.Data.UnitObj(tempUnitOnHex).X)
                                y4 = ai.game.Data.UnitObj(tempUnitOnHex).Y - Top

                                ' A unit already standing on the target cannot reinforce it.
                                If Not (x4 = x And y4 = y) Then

                                    moveAllowed = True

                                    'strength ratio left behind on the start hex
                                    fromPressure = EnemyPressure.Value(x4, y4)
                                    ' Both ratios are strength over enemy pressure times 100, or
                                    ' 999 when there is no pressure. Example: start troops 300,
                                    ' unit power 100, pressure 400 gives fromRatio 50. Target
                                    ' troops 100 plus 100, pressure 200 gives toRatio 100. Since
                                    ' 50 is below 100, the move is blocked.
                                    fromRemaining = troopsstrength.Value(x4, y4)
                                    fromRemaining -= ai.game.Data.UnitObj(tempUnitOnHex).TempUnitPower
                                    fromRemaining -= chargedPower(x4, y4)
                                    If fromPressure > 0 Then
                                        fromRatio = CInt(fromRemaining / fromPressure * 100)
                                    Else
                                        fromRatio = 999
                                    End If

                                    'strength ratio on the target hex after the move
                                    toPressure = EnemyPressure.Value(x, y)
                                    toStrength = troopsstrength.Value(x, y)
                                    toStrength += addedPower
                                    toStrength += ai.game.Data.UnitObj(tempUnitOnHex).TempUnitPower
                                    If toPressure > 0 Then
                                        toRatio = CInt(toStrength / toPressure * 100)
                                    Else
                                        toRatio = 999
                                    End If

                                    ' Blocked when the start hex would be left relatively weaker
                                    ' than the target. The overrides below run in order, so a
                                    ' later one wins over an earlier one.
                                    If fromRatio < toRatio Then
                                        moveAllowed = False
                                    End If
                                    ' An empty target may be filled from a hex that keeps some
                                    ' strength behind.
                                    If troopsstrength.Value(x, y) = 0 And fromRemaining > 0 Then
                                        moveAllowed = True
                                    End If
                                    ' A unit may leave its hex empty for an empty target only if
                                    ' the target's FriendlyBottleneck is higher.
                                    If troopsstrength.Value(x, y) = 0 And fromRemaining = 0 AndAlso FriendlyBottleneck.Value(x, y) > FriendlyBottleneck.Value(x4, y4) Then
                                        moveAllowed = True
                                    End If
                                    ' A unit may leave its hex empty for an occupied target whose
                                    ' bottleneck is over 35 and more than three times the start's,
                                    ' with target ForceRatio below 50.
                                    If troopsstrength.Value(x, y) > 0 And FriendlyBottleneck.Value(x, y) > 35 And fromRemaining = 0 AndAlso FriendlyBottleneck.Value(x, y) / 3 > FriendlyBottleneck.Value(x4, y4) AndAlso ForceRatio.Value(x, y) < 50 Then
                                        moveAllowed = True
                                    End If
                                    ' A start hex whose bottleneck is over 35 and more than three
                                    ' times an empty target's, with ForceRatio below 50, keeps its
                                    ' unit.
                                    If troopsstrength.Value(x, y) = 0 And FriendlyBottleneck.Value(x4, y4) > 35 AndAlso FriendlyBottleneck.Value(x4, y4) / 3 > FriendlyBottleneck.Value(x, y) AndAlso ForceRatio.Value(x4, y4) < 50 Then
                                        moveAllowed = False
                                    End If
                                    ' A unit on an evacuation hex is always allowed while no power
                                    ' has yet been added to the target.
                                    If EvacuateHex(x4, y4) And addedPower = 0 Then
                                        moveAllowed = True
                                    End If

                                    If moveAllowed Then
                                        movingMoveCosts = MoveCostMove(j).Value(x, y)
                                        movingUnit = tempUnitOnHex
                                        ' FinallyTo is the hex the unit's path enters the target
                                        ' from.
                                        FinallyTo = MoveFromMove(j).Value(x, y)
                                        valueNr = j
                                    End If

                                End If
                            End If
                        End If

                    End If
                Next

                'chose unit with less moveCost
                If movingMoveCosts < 999 Then

                    movedList.add(movingUnit, valueNr, -1, -1)

                    x4 = GetMatrixX(ai.game.Data.UnitObj(movingUnit).X)
                    y4 = ai.game.Data.UnitObj(movingUnit).Y - Top
                    ' The unit's power is charged against its start hex, which later passes
                    ' subtract, unless it enters the target straight from that hex. addedPower
                    ' raises the target side of later comparisons.
                    If FinallyTo.x <> x4 Or FinallyTo.y <> y4 Then
                        chargedPower(x4, y4) += ai.game.Data.UnitObj(movingUnit).TempUnitPower
                    End If
                    addedPower += ai.game.Data.UnitObj(movingUnit).TempUnitPower

                    NextVal = True
                End If

                If movedList.counter + 1 >= maxUnits Then
                    NextVal = False
                End If
            Loop While NextVal


            ' Every chosen unit gets a move straight to the target.
            If movedList.counter > -1 Then

                For d = 0 To movedList.counter Step 1
                    movingUnit = movedList.unr(d)
                    valueNr = movedList.data(d)

                    CreateMove = New AIMove
                    CreateMove.UnitAIid = ai.game.Data.UnitObj(movingUnit).AIid
                    CreateMove.MoveTo.x = GetRealX(x)
                    CreateMove.MoveTo.y = y + Top
                    CreateMove.MoveTo.onmap = True
                    MoveList.AddMove(CreateMove)
                Next

            Else
                ' No unit qualified, so the target is marked with code 2 and later calls skip it.
                passList.AddCoord(x, y, 2)

            End If

        End If


        ' Score is only assigned when a move was produced. It is doubled for a defensive stance.
        If MoveList.Counter > -1 Then

            Score = bestScore
            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                Score = Score * 2
            End If

        End If

    End Sub
#End Region


#End Region

    ''' <summary>
    ''' Applies MoveList to the theater matrices. The first pass moves unit power in allTroops from
    ''' start hexes to destinations and marks each path's hexes as Owner 1. The second pass applies
    ''' attacks to their target hexes. tookNonFriendlyHex reports whether any hex not already at
    ''' Owner 1 was taken.
    ''' </summary>
    Sub ImplementMoveList()

        Dim moveCounter As Integer
        Dim innerLoop As Integer
        Dim unitIndex As Integer
        Dim i As Integer
        Dim k As Integer
        Dim isOwnUnit As Boolean
        Dim UnitOK As Boolean
        Dim OK1 As Boolean
        Dim CreateMove As AIMove
        Dim attackTroops As Integer
        Dim pressure As Integer
        Dim stayingPower As Integer
        Dim tempLoc As Coordinate
        Dim tempUnitOnHex As Integer
        Dim tempUnit As Integer
        Dim unitid As Integer
        Dim usableX As Integer
        Dim usableY As Integer
        Dim considerMatrixX As Integer
        Dim considerMatrixY As Integer
        Dim tempzaehler4 As Integer
        Dim artPercent As Integer

        Me.tookNonFriendlyHex = False

        For moveCounter = 0 To MoveList.Counter Step 1

            Dim unitFrontIndex As Integer = -1

            CreateMove = MoveList.Move(moveCounter)

            isOwnUnit = False

            ' isOwnUnit becomes true when the same unit has a later on-map move, so troops are
            ' shifted only by its last move.
            For innerLoop = moveCounter + 1 To MoveList.Counter

                If MoveList.Move(innerLoop).UnitAIid = CreateMove.UnitAIid Then
                    If MoveList.Move(innerLoop).MoveTo.onmap And CreateMove.MoveTo.onmap Then
                        unitid = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(innerLoop).UnitAIid)
                        isOwnUnit = True
                    End If
                End If

            Next

            ' Uses the last match in front.units. Moves of units outside this front keep -1 and
            ' are skipped.
            For unitIndex = 0 To front.units.counter Step 1
                If front.units.AIid(unitIndex) = MoveList.Move(moveCounter).UnitAIid Then
                    unitFrontIndex = unitIndex
                End If
            Next

            If Not VB.IsNothing(CreateMove.MoveTo) And unitFrontIndex > -1 Then
                If CreateMove.MoveTo.onmap = True Then

                    unitid = ai.game.HandyFunctionsObj.GetUnitByAIid(CreateMove.UnitAIid)
                    usableX = GetMatrixX(ai.game.Data.UnitObj(unitid).X)
                    usableY = ai.game.Data.UnitObj(unitid).Y - Top

                    If unitid > -1 And CreateMove.IsAir = False Then
                        ' The unit must start inside the matrix, must not be an air move, and must
                        ' not already stand on its destination.
                        If usableX <= Width And usableY <= Height And usableX >= 0 And usableY >= 0 And Not (usableX = GetMatrixX(CreateMove.MoveTo.x) And usableY = CreateMove.MoveTo.y - Top) Then

                            attackTroops = 0

                            If unitFrontIndex > -1 Then
                                If GetMatrixX(CreateMove.MoveTo.x) >= 0 And GetMatrixX(CreateMove.MoveTo.x) <= Width And CreateMove.MoveTo.y - Top >= 0 And CreateMove.MoveTo.y - Top <= Height Then
                                    ' Shifts happen only when the unit's lowest AP covers the move
                                    ' cost to a destination inside the matrix.
                                    If ai.game.HandyFunctionsObj.GetLowestAp(unitid, False) >= MoveCostMove(unitFrontIndex).Value(GetMatrixX(CreateMove.MoveTo.x), CreateMove.MoveTo.y - Top) Then
                                        attackTroops = 1
                                    End If
                                End If
                            End If


                            If attackTroops = 1 Then

                                pressure = ai.game.Data.UnitObj(unitid).TempUnitPowerWithoutMatrixAbs
                                stayingPower = 0

                                'power of the units that stay on the start hex
                                For i = 0 To ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitid).X, ai.game.Data.UnitObj(unitid).Y).UnitCounter Step 1

                                    ' A unit on the start hex counts as staying unless some on-map
                                    ' move sends it elsewhere, and this also leaves out the moving
                                    ' unit itself.
                                    tempUnitOnHex = ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitid).X, ai.game.Data.UnitObj(unitid).Y).UnitList(i)

                                    UnitOK = True
                                    For k = 0 To MoveList.Counter Step 1

                                        If tempUnitOnHex = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(k).UnitAIid) Then
                                            If MoveList.Move(k).MoveTo.onmap = True Then
                                                If Not (MoveList.Move(k).MoveTo.x = GetRealX(usableX) And MoveList.Move(k).MoveTo.y = usableY + Top) Then
                                                    UnitOK = False
                                                End If
                                            End If
                                        End If

                                    Next

                                    If UnitOK = True Then
                                        stayingPower += ai.game.Data.UnitObj(tempUnitOnHex).TempUnitPowerWithoutMatrixAbs
                                    End If

                                Next

                                'power of other units moving onto the start hex
                                For i = 0 To MoveList.Counter Step 1

                                    ' A unit moving onto the start hex counts as staying there
                                    ' only if no later move in the list takes it on elsewhere.
                                    UnitOK = False

                                    tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)

                                    If MoveList.Move(i).MoveTo.onmap = True Then

                                        If unitid <> tempUnit Then
                                            If MoveList.Move(i).MoveTo.x = GetRealX(usableX) And MoveList.Move(i).MoveTo.y = usableY + Top Then

                                                OK1 = False
                                                For k = i + 1 To MoveList.Counter Step 1

                                                    If ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(k).UnitAIid) = tempUnit Then

                                                        'if the unit has a later move, it only passes through this hex
                                                        If Not (MoveList.Move(k).MoveTo.x = GetRealX(usableX) And MoveList.Move(k).MoveTo.y = usableY + Top) Then
                                                            OK1 = True
                                                        End If

                                                    End If

                                                Next

                                                If Not OK1 Then
                                                    UnitOK = True
                                                End If

                                            End If
                                        End If

                                    End If

                                    If UnitOK = True Then
                                        stayingPower = stayingPower + ai.game.Data.UnitObj(tempUnit).TempUnitPowerWithoutMatrixAbs
                                    End If

                                Next

                                If isOwnUnit = False Then

                                    If CreateMove.finalTo.onmap Then

                                        ' Removes the mover's power, then clamps the start hex to
                                        ' at most stayingPower and at least 0. Example: 500 minus
                                        ' 300 leaves 200, cut to 150 if only 150 stays.
                                        allTroops.Value(usableX, usableY) = allTroops.Value(usableX, usableY) - pressure

                                        If allTroops.Value(usableX, usableY) > stayingPower Then
                                            allTroops.Value(usableX, usableY) = stayingPower
                                        End If
                                        If 0 > allTroops.Value(usableX, usableY) Then
                                            allTroops.Value(usableX, usableY) = 0
                                        End If

                                        ' With a finalTo, the power is split in half between
                                        ' MoveTo and finalTo. Without one it all goes to MoveTo.
                                        allTroops.Value(GetMatrixX(CreateMove.MoveTo.x), CreateMove.MoveTo.y - Top) = allTroops.Value(GetMatrixX(CreateMove.MoveTo.x), CreateMove.MoveTo.y - Top) + CInt(pressure / 2)

                                        allTroops.Value(GetMatrixX(CreateMove.finalTo.x), CreateMove.finalTo.y - Top) = allTroops.Value(GetMatrixX(CreateMove.finalTo.x), CreateMove.finalTo.y - Top) + CInt(pressure / 2)

                                    Else

                                        allTroops.Value(usableX, usableY) = allTroops.Value(usableX, usableY) - pressure

                                        If allTroops.Value(usableX, usableY) > stayingPower Then
                                            allTroops.Value(usableX, usableY) = stayingPower
                                        End If
                                        If 0 > allTroops.Value(usableX, usableY) Then
                                            allTroops.Value(usableX, usableY) = 0
                                        End If

                                        allTroops.Value(GetMatrixX(CreateMove.MoveTo.x), CreateMove.MoveTo.y - Top) = allTroops.Value(GetMatrixX(CreateMove.MoveTo.x), CreateMove.MoveTo.y - Top) + pressure

                                    End If

                                End If


                                'the hexes along the path become friendly
                                tempLoc.x = GetMatrixX(CreateMove.MoveTo.x)
                                tempLoc.y = CreateMove.MoveTo.y - Top
                                tempLoc.onmap = True

                                ' The path is walked back from finalTo when one is set, otherwise
                                ' from MoveTo.
                                If CreateMove.finalTo.onmap = True Then

                                    tempLoc.x = GetMatrixX(CreateMove.finalTo.x)
                                    tempLoc.y = CreateMove.finalTo.y - Top
                                    tempLoc.onmap = True
                                End If
                                tempzaehler4 = 0

                                Do While tempLoc.onmap = True

                                    tempzaehler4 += 1

                                    considerMatrixX = tempLoc.x
                                    considerMatrixY = tempLoc.y

                                    If considerMatrixX <= Width And considerMatrixY <= Height Then

                                        ' Any hex on the path not already at Owner 1 sets
                                        ' tookNonFriendlyHex before being claimed.
                                        If Me.Owner.Value(considerMatrixX, considerMatrixY) <> 1 Then
                                            Me.tookNonFriendlyHex = True
                                        End If
                                        Me.Owner.Value(considerMatrixX, considerMatrixY) = 1
                                        ' Steps to the predecessor from this unit's move matrix.
                                        tempLoc = MoveFromMove(unitFrontIndex).Value(tempLoc.x, tempLoc.y)

                                    Else
                                        tempLoc.onmap = False
                                    End If

                                    ' Stops on reaching the start hex, so the start itself is not
                                    ' re-marked.
                                    If tempLoc.x = usableX And tempLoc.y = usableY Then
                                        tempLoc.onmap = False
                                    End If
                                    ' Caps the walk at 1000 steps in case the predecessor chain
                                    ' loops.
                                    If tempzaehler4 > 999 Then
                                        Exit Do
                                    End If

                                Loop

                            End If

                        End If
                    End If

                End If
            End If

        Next moveCounter

        ' Second pass: applies moves that carry an on-map AttackOn.
        For moveCounter = 0 To MoveList.Counter Step 1

            CreateMove = MoveList.Move(moveCounter)

            If Not VB.IsNothing(CreateMove.AttackOn) Then

                If CreateMove.AttackOn.onmap = True Then

                    unitid = ai.game.HandyFunctionsObj.GetUnitByAIid(CreateMove.UnitAIid)
                    usableX = GetMatrixX(ai.game.Data.UnitObj(unitid).X)
                    usableY = ai.game.Data.UnitObj(unitid).Y - Top

                    ' The artillery percentage scales the damage an air or artillery attack does
                    ' below.
                    artPercent = DrawMod.TGame.HandyFunctionsObj.GetArtPercent(unitid, False)

                    ' Only targets with Owner value 2 are reduced or taken here.
                    If Owner.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) = 2 And unitid > -1 Then

                        If CreateMove.IsAir = True Or CreateMove.IsArt = True Then

                            ' Air and artillery reduce the target by half their power scaled by
                            ' artPercent, but by at most 90% of what is there. Example: power 400
                            ' at 50% gives 100, subtracted from 1000 to leave 900.
                            allTroops.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) = allTroops.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) - Min(CInt(DrawMod.TGame.Data.UnitObj(unitid).TempUnitPower * artPercent / 100 / 2), CInt(allTroops.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) * 0.9))
                        Else
                            ' A ground attack clears the target's troops and claims it as Owner 1.
                            allTroops.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) = 0

                            Owner.Value(GetMatrixX(CreateMove.AttackOn.x), CreateMove.AttackOn.y - Top) = 1
                            Me.tookNonFriendlyHex = True

                        End If
                    End If
                    ' Ground attackers, whatever the target's owner, lift a negative start value
                    ' back to 0 and add their full power to the attacked hex.
                    If CreateMove.IsAir = False And CreateMove.IsArt = False Then

                        pressure = ai.game.Data.UnitObj(unitid).TempUnitPowerWithoutMatrixAbs

                        If usableX >= 0 And usableY >= 0 And usableX <= Width And usableY <= Height Then

                            If allTroops.Value(usableX, usableY) < 0 Then

                                allTroops.Value(usableX, usableY) = 0

                            End If

                        End If

                        usableX = GetMatrixX(CreateMove.AttackOn.x)
                        usableY = CreateMove.AttackOn.y - Top

                        If usableX >= 0 And usableY >= 0 And usableX <= Width And usableY <= Height Then
                            allTroops.Value(usableX, usableY) = allTroops.Value(usableX, usableY) + pressure

                        End If

                    End If
                End If
            End If


        Next

    End Sub
End Class
