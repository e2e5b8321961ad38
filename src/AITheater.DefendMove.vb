' Picks one hex for a front to defend and the unit that should move there, filling the shared
' MoveList with the resulting AIMove and setting Score so callers can weigh this option against
' others. SetDefendMove first scans the front's matrix and scores each eligible hex, where a lower
' score means more urgent, from defence scores, map features, stacking and mode flags. It keeps
' the lowest hex or, when threadNumber is positive, the entry at rank threadNumber-1 of the sorted
' candidates. It then compares each front unit's current hex with that target using the same
' defence scores plus supply, enemy distance and retreat data, and takes the cheapest unit whose
' move pays off. A hex that finds no unit is added to passList so later calls skip it, and triedX
' and triedY report the hex that was tried.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Public Class AITheater
    ''' <summary>
    ''' Matrix cells are indexed 0..Width and 0..Height, and the matching map hex is at x+Left (or
    ''' GetRealX(x)), y+Top. passList, tempPassList and tryPassList hold hexes already handled under
    ''' code 2, and any hex found in one is skipped. stimulateDefend and extraMoveIncentive raise a
    ''' unit's willingness to leave its hex. RandomHex swaps the hex score for a random value and
    ''' drops the unit comparison. RetreatToEnmDist favours hexes at that enemy distance.
    ''' MoveToFrontline stops the unit at the last affordable step of its path.
    ''' </summary>
    Public Sub SetDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False, Optional ByRef excludeUnitAiId As SimpleList = Nothing, Optional ByVal extraMoveIncentive As Integer = 0, Optional ByVal RandomHex As Boolean = False, Optional ByVal RetreatToEnmDist As Integer = -1, Optional ByVal threadNumber As Integer = -1)
        ' MoveList is reset on every call, so after an early exit it is empty and Score is left
        ' unchanged by the final block.
        MoveList = New AIMoveList
        Dim hexlist As SimpleList
        Dim lowScore As Integer = 99999
        Dim lowX As Integer
        Dim lowY As Integer
        Dim x As Integer
        Dim y As Integer
        Dim unitLimit As Integer = 1
        Dim hexX As Integer
        Dim hexY As Integer
        Dim reallowscore As Integer
        Dim di As Integer
        Dim unitNr As Integer
        Dim ViableHex(,) As Integer
        ' These stay at -1 when no hex scores below 9999, which shows the caller that nothing was
        ' tried.
        triedX = -1
        triedY = -1

        hexlist = New SimpleList
        ' Entrenchment lost by moving is divided by this value before it is added to the move
        ' cost. Defensive fronts use 1.25 instead of 4, so an entrenchment of 100 costs 80 per
        ' charge instead of 25.
        Dim defenceViewpointDivider As Single = 4
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            defenceViewpointDivider = 1.25
        End If

        For x = 0 To Width
            For y = 0 To Height
                ' Owner values 1 and 3 always qualify. Values 2 and 0 qualify only when allTroops
                ' and troopsstrength are both zero there.
                If (Owner.Value(x, y) = 1 Or Owner.Value(x, y) = 3 Or ((Owner.Value(x, y) = 2 Or Owner.Value(x, y) = 0) And allTroops.Value(x, y) = 0 And troopsstrength.Value(x, y) = 0)) Then
                    If FrontArea.Value(x, y) = front.FrontID Or FrontAreaForAttack.Value(x, y) = front.FrontID Or frontAreaForExtraDefend.Value(x, y) = front.FrontID Then
                        ' A hex owned with value 1 qualifies even when TroopsReach is 0. Any other
                        ' hex must be reachable by troops.
                        If Owner.Value(x, y) = 1 Or TroopsReach.Value(x, y) > 0 Then
                            ' The defended score is scaled down by 10, the hex's importance is
                            ' subtracted, and the result is divided by 10 again. Each assignment
                            ' to the Integer rounds the Double result.
                            reallowscore = HexDefendedScore(x, y, -1, -1, 0, 0, True) / 10
                            reallowscore = reallowscore - HexDefendImportance(x, y)
                            reallowscore = reallowscore / 10

                            ' In random mode the score becomes 500..999, which stays below both
                            ' the 9999 thread limit and the 99999 starting lowScore.
                            If RandomHex Then reallowscore = RandyNumber.Next(500, 1000)

                            ' di collects the weight of the hex's features. The first chain is
                            ' exclusive: either the VP value, or 2 for a fuzzy-owner-assured
                            ' landscape, a bridge or three or more roads. River segment value 2
                            ' adds 3, a supply base adds 3 and a supply source adds 10.
                            di = 0
                            hexX = x
                            hexY = y
                            If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).VP > 0 Then
                                di += ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).VP
                            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).LandscapeType).FuzzyOwnerAssured Then
                                di += 2
                            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(hexX + Left, hexY + Top, 0) = True Then
                                di += 2
                            ElseIf ai.game.HandyFunctionsObj.HexRoadCount(hexX + Left, hexY + Top, 0) >= 3 Then
                                di += 2
                            End If
                            If IsNothing(riverLineSegment) = False Then
                                If riverLineSegment.Value(hexX, hexY) = 2 Then
                                    di += 3
                                End If
                            End If
                            If ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location2 > -1 Then
                                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location2).Type).isSupplyBase Then
                                    di += 3
                                End If
                                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(hexX + Left, hexY + Top).Location2).Type).isSupplySource Then
                                    di += 10
                                End If
                            End If


                            ' A positive score shrinks as features add up. For example, 60 with a
                            ' VP of 2 plus a supply base (di 5) becomes 12, which ranks ahead of a
                            ' plain hex scoring 60.
                            If di > 0 Then
                                reallowscore = reallowscore / di
                            End If
                            ' This applies only where the retreat matrix is 0 or at least 100. The
                            ' score is multiplied by 16, 8, 4 or 2 as the hex's enemy distance is
                            ' 0, 1, 2 or 3 away from RetreatToEnmDist. A negative score therefore
                            ' becomes more attractive and a positive one less.
                            If RetreatToEnmDist > -1 And (ai.VAR_MATRIX_RETREAT.Value(x + Left, y + Top) = 0 Or ai.VAR_MATRIX_RETREAT.Value(x + Left, y + Top) >= 100) Then
                                If Abs(enemyUnitDistance.Value(x, y) - RetreatToEnmDist) = 0 Then
                                    reallowscore *= 16
                                ElseIf Abs(enemyUnitDistance.Value(x, y) - RetreatToEnmDist) = 1 Then
                                    reallowscore *= 8
                                ElseIf Abs(enemyUnitDistance.Value(x, y) - RetreatToEnmDist) = 2 Then
                                    reallowscore *= 4
                                ElseIf Abs(enemyUnitDistance.Value(x, y) - RetreatToEnmDist) = 3 Then
                                    reallowscore *= 2
                                End If
                            End If
                            ' On a defensive front that uses sand, hexes outside both the
                            ' well-spread matrix and this front's attack area get 9999999. That
                            ' value fails both the lowScore and the 9999 thread test, so those
                            ' hexes drop out.
                            If front.sandUsage = True And front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                If ai.frontMatrixWellSpread.Value(x + Left, y + Top) <> front.FrontID And FrontAreaForAttack.Value(x, y) <> front.FrontID Then
                                    reallowscore = 9999999
                                End If
                            End If
                            If MoveToFrontline Then
                                ' Crowded hexes are penalised by ((UnitCounter+1)*5)^2. That adds
                                ' 25 for an empty hex, 100 with one unit and 225 with two.
                                reallowscore += CInt(Pow((ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1) * 5, 2))
                            End If
                            ' And binds tighter than Or, so in thread mode any score under 9999 is
                            ' a candidate, while otherwise only a new lowest is. Hexes already in
                            ' any of the three pass lists are skipped.
                            If (reallowscore < lowScore Or reallowscore < 9999 And threadNumber > 0) AndAlso passList.Exists(x, y, 2) = False AndAlso tempPassList.Exists(x, y, 2) = False AndAlso tryPassList.Exists(x, y, 2) = False Then
                                Dim att As Boolean = False
                                Dim b As Integer
                                ' The hex counts only if at least one front unit that is not
                                ' excluded has a move cost below 999 to reach it.
                                For b = 0 To front.units.counter
                                    unitNr = front.units.unr(b)
                                    If unitNr > -1 Then
                                        If MoveCostMove(b).Value(x, y) < 999 Then
                                            If IsNothing(excludeUnitAiId) = True Then
                                                att = True
                                            Else
                                                If excludeUnitAiId.FindNr(front.units.AIid(b), -1, -1, -1, -1, -1) = -1 Then
                                                    att = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                If att = True Then
                                    If Owner.Value(x, y) = 2 Then
                                        ' An enemy-owned hex whose regime is not actually at war
                                        ' gets -99999. That value fails the following > -99999
                                        ' test, so the hex is dropped.
                                        If ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Regime, True) = True Then
                                            reallowscore = -99999
                                        End If
                                    Else
                                        ' Stacking above RuleVar(30) raises the score by a share
                                        ' of its absolute value: a fifth above 1x, half above 1.4x
                                        ' and double above 2x. Above 3x the hex is dropped. For
                                        ' example, a score of 40 with stack at 1.5x becomes 60.
                                        Dim stack As Integer = ai.game.HandyFunctionsObj.GetHexStackPts(x + Left, y + Top, 0)
                                        Dim maxStack As Integer = ai.game.Data.RuleVar(30)
                                        If stack > maxStack * 3 Then
                                            reallowscore = -9999999
                                        ElseIf stack > maxStack * 2 Then
                                            reallowscore += CInt(Abs(reallowscore) * 2)
                                        ElseIf stack > maxStack * 1.4 Then
                                            reallowscore += CInt(Abs(reallowscore) / 2)
                                        ElseIf stack > maxStack * 1 Then
                                            reallowscore += CInt(Abs(reallowscore) / 5)
                                        End If
                                    End If
                                    ' In thread mode every surviving hex is recorded, and lowScore
                                    ' follows the last one seen. The ranking chosen below then
                                    ' decides which hex is used.
                                    If reallowscore > -99999 AndAlso (reallowscore < lowScore Or threadNumber > 0) Then
                                        lowScore = reallowscore
                                        lowX = x
                                        lowY = y
                                        If threadNumber > 0 Then
                                            ' The key packs the coordinates as x*1000+y, and the
                                            ' hex score is the sort weight.
                                            hexlist.Add(lowX * 1000 + lowY, reallowscore, lowX, lowY, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next
        Next
        ' After sorting, entry threadNumber-1 is used, so thread 1 takes the first candidate and
        ' thread 2 the second. With too few candidates, lowScore 999999 skips the move phase. With
        ' none at all, lowScore stays at 99999, which also skips it.
        If threadNumber > 0 And hexlist.Counter > -1 Then
            hexlist.SortHighSpeed()
            If threadNumber - 1 <= hexlist.Counter Then
                lowScore = hexlist.Weight(threadNumber - 1)
                lowX = hexlist.Data1(threadNumber - 1)
                lowY = hexlist.Data2(threadNumber - 1)
            Else
                lowX = -1
                lowY = -1
                lowScore = 999999
            End If
        End If
        Dim counterUnitsMoved As Integer = 0
        Dim second As Boolean
        Dim bestScore As Integer
        Dim bestUnit As Integer
        Dim bestMove As Coordinate
        Dim bi As Integer
        Dim chosenUnits As UnitList
        Dim currentScore As Integer
        Dim currentBaseScore As Integer
        Dim targetScore As Integer
        Dim targetBaseScore As Integer
        Dim moveCost As Integer
        Dim addEntrenchCost As Boolean
        Dim allowMove As Boolean
        Dim tempX As Integer
        Dim tempY As Integer
        Dim total As Integer
        Dim unitLimitOverrideTemp As Integer
        ' Only a hex scoring below 9999 gets a unit. Otherwise MoveList stays empty and Score is
        ' not touched.
        If lowScore < 9999 Then
            triedX = lowX
            triedY = lowY
            chosenUnits = New UnitList
            ' ViableHex collects the TempUnitPower already committed to leave each hex during this
            ' call. It is passed to HexDefendedScore when that hex is judged as a unit's current
            ' position.
            ReDim ViableHex(Width, Height)

            ' Each pass picks at most one unit, the one with the lowest accepted move cost.
            ' bestScore is reset so every pass starts fresh.
            Do
                second = False
                bestScore = 9999999
                For bi = 0 To front.units.counter
                    unitNr = front.units.unr(bi)

                    ' Units are dropped by setting unitNr to -1. Exclusion can come from the given
                    ' AI id list, from tempCoords already holding the target hex, or from category
                    ' rules.
                    If IsNothing(excludeUnitAiId) = False Then
                        If excludeUnitAiId.FindNr(front.units.AIid(bi), -1, -1, -1, -1, -1) > -1 Then
                            unitNr = -1
                        End If
                    End If
                    If unitNr > -1 Then
                        If IsNothing(ai.game.Data.UnitObj(unitNr).tempCoords) = False Then
                            If ai.game.Data.UnitObj(unitNr).tempCoords.FindSlot(lowX + Left, lowY + Top, 0) > -1 Then
                                unitNr = -1
                            End If
                        End If
                    End If

                    ' An enemy-owned target takes no unit of TempCategory 2, 4 or 5, and none of
                    ' TempCategory2 14.
                    If unitNr > -1 AndAlso Owner.Value(lowX, lowY) = 2 Then
                        If ai.game.Data.UnitObj(unitNr).TempCategory = 2 Or ai.game.Data.UnitObj(unitNr).TempCategory = 5 Or ai.game.Data.UnitObj(unitNr).TempCategory2 = 14 Then
                            unitNr = -1
                        End If
                        If unitNr > -1 Then
                            If ai.game.Data.UnitObj(unitNr).TempCategory = 4 Then
                                unitNr = -1
                            End If
                        End If
                    End If
                    If unitNr > -1 Then
                        ' chosenUnits stops the same unit from being chosen twice.
                        If chosenUnits.CheckIfPresent(unitNr) = False Then
                            If MoveCostMove(bi).Value(lowX, lowY) < 999 Then
                                moveCost = MoveCostMove(bi).Value(lowX, lowY)
                                ' By default, leaving an entrenched hex adds to the move cost. The
                                ' offensive and front-type-2 checks drop that charge when the
                                ' unit's BaseEnemyMoveLimit shows little enemy reach, below 50 and
                                ' below 5 respectively.
                                addEntrenchCost = True
                                If EnemyUnitCounter > -1 Then
                                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                        If BaseEnemyMoveLimit.Value((GetMatrixX(ai.game.Data.UnitObj(unitNr).X)), ai.game.Data.UnitObj(unitNr).Y - Top) < 50 Then
                                            addEntrenchCost = False
                                        End If
                                    ElseIf front.FrontType = 2 AndAlso BaseEnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(unitNr).X), ai.game.Data.UnitObj(unitNr).Y - Top) < 5 Then
                                        addEntrenchCost = False
                                    End If
                                End If
                                If extraMoveIncentive > 0 Then addEntrenchCost = False
                                ' In retreat mode, a unit on a retreat value of 0 or 100+ pays the
                                ' entrenchment charge only if its enemy distance already meets or
                                ' exceeds RetreatToEnmDist. reallowscore is reused here as
                                ' scratch.
                                If RetreatToEnmDist > -1 Then
                                    If ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y) = 0 Or ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(unitNr).X, ai.game.Data.UnitObj(unitNr).Y) >= 100 Then
                                        addEntrenchCost = False
                                        reallowscore = enemyUnitDistance.Value(GetMatrixX(ai.game.Data.UnitObj(unitNr).X), ai.game.Data.UnitObj(unitNr).Y - Top)
                                        If reallowscore - RetreatToEnmDist >= 0 Then addEntrenchCost = True
                                    End If
                                End If
                                If addEntrenchCost = True Then
                                    ' No charge applies when the unit already stands on the
                                    ' target. Otherwise one charge applies, a second if an enemy
                                    ' is adjacent, and a third if the front is also defensive. For
                                    ' example, entrenchment 100 on a defensive front gives 80
                                    ' each, or 240 in all.
                                    If lowX <> GetMatrixX(ai.game.Data.UnitObj(unitNr).X) Or lowY <> ai.game.Data.UnitObj(unitNr).Y - Top Then
                                        moveCost += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(unitNr) / defenceViewpointDivider)
                                        If enemyUnitDistance.Value(GetMatrixX(ai.game.Data.UnitObj(unitNr).X), ai.game.Data.UnitObj(unitNr).Y - Top) = 1 Then
                                            moveCost += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(unitNr) / defenceViewpointDivider)
                                            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                                moveCost += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(unitNr) / defenceViewpointDivider)
                                            End If
                                        End If
                                    End If
                                End If

                                ' With extraMoveIncentive above 0, the cost comparison is skipped,
                                ' so the last qualifying unit in list order wins. TempProtector
                                ' units need an incentive of at least 1.
                                If (moveCost < bestScore Or extraMoveIncentive > 0) And (ai.game.Data.UnitObj(unitNr).TempProtector = False Or extraMoveIncentive >= 1) Then
                                    tempX = GetMatrixX(ai.game.Data.UnitObj(unitNr).X)
                                    tempY = ai.game.Data.UnitObj(unitNr).Y - Top
                                    ' And binds tighter than Or here. In frontline mode, a unit
                                    ' already inside this front's area must not have moved or
                                    ' attacked this turn.
                                    If MoveToFrontline = False Or ai.game.Data.UnitObj(unitNr).DidMove = False And ai.game.Data.UnitObj(unitNr).DidAttack = False Or FrontArea.Value(tempX, tempY) <> front.FrontID Then
                                        allowMove = True
                                        ' Frontline mode blocks units that feel enemy pressure,
                                        ' unless the enemy's move limit at their hex is under 10.
                                        If MoveToFrontline Then
                                            If enemyPressureFull.Value(tempX, tempY) > 0 Then allowMove = False
                                            If EnemyUnitCounter > -1 Then
                                                If BaseEnemyMoveLimit.Value(tempX, tempY) < 10 Then allowMove = True
                                            End If
                                        End If
                                        ' Random mode accepts any allowed unit without comparing
                                        ' scores.
                                        If allowMove And RandomHex Then
                                            bestScore = moveCost
                                            bestUnit = unitNr
                                            bestMove = MoveFromMove(bi).Value(lowX, lowY)
                                            unitLimitOverrideTemp = bi
                                        ElseIf allowMove AndAlso (tempX <> lowX Or tempY <> lowY) Then
                                            currentScore = HexDefendedScore(tempX, tempY, -1, unitNr, ViableHex(tempX, tempY), 0, False)
                                            currentBaseScore = HexDefendedScore(tempX, tempY, -1, -1, 0, 0, False)
                                            reallowscore = HexDefendImportance(tempX, tempY)
                                            currentScore -= reallowscore
                                            currentBaseScore -= reallowscore
                                            ' Poor supply makes a hex look worse in two steps.
                                            ' Each range passed first adds 200, 100 or 50, and
                                            ' each then multiplies by 2, 1.5 or 1.25. Past all
                                            ' three, a score s becomes (s+350)*3.75.
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then currentScore += 200
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then currentScore += 100
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then currentScore += 50
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then currentScore *= 2
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then currentScore *= 1.5
                                            If friendlySupplyIdeal.Value(tempX, tempY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then currentScore *= 1.25

                                            ' Here the unit is passed as the one joining the
                                            ' target, and total carries the weighted power of
                                            ' units already chosen.
                                            targetScore = HexDefendedScore(lowX, lowY, unitNr, -1, 0, total, False)
                                            targetBaseScore = HexDefendedScore(lowX, lowY, -1, -1, 0, 0, False)
                                            reallowscore = HexDefendImportance(lowX, lowY)
                                            targetScore -= reallowscore
                                            targetBaseScore -= reallowscore
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then targetScore += 200
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then targetScore += 100
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then targetScore += 50
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then targetScore *= 2
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then targetScore *= 1.5
                                            If friendlySupplyIdeal.Value(lowX, lowY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then targetScore *= 1.25

                                            ' When enemies can reach the target and staying looks
                                            ' better, the target falls back to its base score.
                                            ' This happens only if that base score is more than 5%
                                            ' below the current hex's base score.
                                            If EnemyUnitCounter > -1 Then
                                                If BaseEnemyMoveLimit.Value(lowX, lowY) > 0 Then
                                                    If currentScore < targetScore Then
                                                        If targetBaseScore < currentBaseScore * 0.95 Then
                                                            targetScore = targetBaseScore
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' Each unit counted by
                                            ' CountUnitsWithSameHistoricalNearHex takes 5% off.
                                            ' For example, 2 such units cut a score of 200 by 20.
                                            If currentScore > 0 Then
                                                currentScore -= CInt(currentScore / 20 * CountUnitsWithSameHistoricalNearHex(unitNr, GetRealX(tempX), tempY + Top))
                                            End If
                                            targetScore -= CInt(targetScore / 20 * CountUnitsWithSameHistoricalNearHex(unitNr, GetRealX(lowX), lowY + Top))

                                            ' The target's score is scaled by combined stack
                                            ' points over a per-band divisor of 9.25, 3.25 or 1.25
                                            ' times VAR_HEX_STACK_REGULAR. For example, a total of
                                            ' 4x regular multiplies by 4/9.25, about 0.43, and
                                            ' 1.2x multiplies by 0.96.
                                            Dim targetUnitPoints As Integer = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(lowX), lowY + Top, 0) + ai.game.HandyFunctionsObj.GetUnitStackPts(unitNr)
                                            If targetUnitPoints > ai.VAR_HEX_STACK_REGULAR * 3 Then
                                                targetScore = CInt(targetScore * targetUnitPoints / (ai.VAR_HEX_STACK_REGULAR * 9.25))
                                            ElseIf targetUnitPoints > ai.VAR_HEX_STACK_REGULAR * 2 Then
                                                targetScore = CInt(targetScore * targetUnitPoints / (ai.VAR_HEX_STACK_REGULAR * 3.25))
                                            ElseIf targetUnitPoints > ai.VAR_HEX_STACK_REGULAR * 1 Then
                                                targetScore = CInt(targetScore * targetUnitPoints / (ai.VAR_HEX_STACK_REGULAR * 1.25))
                                            End If

                                            Dim testStimulateDefend As Integer = stimulateDefend
                                            ' On offense, a unit d hexes farther from the enemy
                                            ' than the target gains d*30 on its current score,
                                            ' then a further d tenths of the result. For example,
                                            ' 100 with d=2 becomes 160 and then 192.
                                            If front.Stance = DC2Enumerations.FrontStance.Offensive And FrontArea.Value(lowX, lowY) = front.FrontID Then
                                                reallowscore = enemyUnitDistance.Value(tempX, tempY) - enemyUnitDistance.Value(lowX, lowY)
                                                If reallowscore > 0 Then
                                                    currentScore += reallowscore * 30
                                                    currentScore += CInt(currentScore * reallowscore / 10)
                                                End If
                                            End If


                                            ' On defense, a unit inside the front area is kept in
                                            ' place when the target's retreatBackup is higher than
                                            ' its own. It is also kept when the target's value is
                                            ' no more than 25 lower and the unit would give up a
                                            ' location, entrenchment of 100+ or a bridge. Both
                                            ' cases need its own value to be at most 50. Setting
                                            ' testStimulateDefend negative blocks the later
                                            ' acceptance.
                                            If extraMoveIncentive < 1 AndAlso (front.Stance = DC2Enumerations.FrontStance.Defensive And FrontArea.Value(tempX, tempY) = front.FrontID) Then
                                                If ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).UnitCounter <= 0 Then
                                                    If retreatBackup.Value(tempX, tempY) <> 0 Then
                                                        If retreatBackup.Value(tempX, tempY) < retreatBackup.Value(lowX, lowY) Then
                                                            If retreatBackup.Value(tempX, tempY) <= 50 And LowestRetreatModifierAllowed <= 50 Then testStimulateDefend = -9999999
                                                        Else
                                                            If retreatBackup.Value(tempX, tempY) - 25 <= retreatBackup.Value(lowX, lowY) Then
                                                                If retreatBackup.Value(tempX, tempY) <= 50 And LowestRetreatModifierAllowed <= 50 Then
                                                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).Location > -1 AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(lowX), lowY + Top).Location = -1 Then testStimulateDefend = -9999999
                                                                    If ai.game.HandyFunctionsObj.GetAverageEntrench(unitNr) >= 100 Then testStimulateDefend = -9999999
                                                                    If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(tempX), tempY + Top, 0) Or ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(tempX), tempY + Top, 0) Then
                                                                        If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(lowX), lowY + Top, 0) = False And ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(lowX), lowY + Top, 0) = False Then
                                                                            testStimulateDefend = -9999999
                                                                        End If
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' When the move does not bring the unit closer to the
                                            ' enemy, entrenchment above 50 is added to the target
                                            ' score, scaled by how high both scores are. For
                                            ' example, on defense with scores 200 and 300 and
                                            ' entrenchment 90, the multiplier 1.5 adds 60.
                                            If enemyUnitDistance.Value(tempX, tempY) <= enemyUnitDistance.Value(lowX, lowY) Then
                                                reallowscore = ai.game.HandyFunctionsObj.GetAverageEntrench(unitNr)
                                                If currentScore > 100 And targetScore > 100 And reallowscore > 50 Then
                                                    reallowscore -= 50
                                                    Dim multi As Single
                                                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                                        multi = (currentScore + targetScore - 200) / 500
                                                        If multi > 1 Then multi = 1
                                                    Else
                                                        multi = (currentScore + targetScore - 200) / 200
                                                        If multi > 2 Then multi = 2
                                                    End If
                                                    targetScore += CInt(multi * reallowscore)
                                                End If
                                            End If

                                            ' Under enemy reach on defense, the averaged move
                                            ' limit, clamped to 0..40, lowers the multiplier by
                                            ' limit/120. The lowest it can reach is about 0.67,
                                            ' and an average of 30 gives 0.75.
                                            Dim userPressureMultiplier As Single = 1
                                            If EnemyUnitCounter > -1 And front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                                If BaseEnemyMoveLimit.Value(lowX, lowY) > 0 Or BaseEnemyMoveLimit.Value(tempX, tempY) > 0 Then
                                                    reallowscore = CInt((BaseEnemyMoveLimit.Value(lowX, lowY) + BaseEnemyMoveLimit.Value(tempX, tempY)) / 2)
                                                    If reallowscore > 40 Then reallowscore = 40
                                                    If reallowscore < 0 Then reallowscore = 0
                                                    userPressureMultiplier -= CSng(reallowscore / 120)
                                                End If
                                            End If

                                            'DEAL WITH THE EXCEPTION IN WHICH THE UNIT IS CLOSER TO DEFEND AGAINST ENEMY BUT WE CANNOT AFFORD THAT
                                            If front.Stance = DC2Enumerations.FrontStance.Offensive And EnemyUnitCounter > -1 Then
                                                ' Each hex of distance the unit would close counts
                                                ' 20, plus the gain in Advance. The positive total
                                                ' raises the current score by that percent, scaled
                                                ' down as the enemy limit at the unit nears 20. For
                                                ' example, 100 with 30 and limit 5 gains 22.
                                                If BaseEnemyMoveLimit.Value(lowX, lowY) < 10 Then
                                                    reallowscore = enemyUnitDistance.Value(tempX, tempY) * 20 - enemyUnitDistance.Value(lowX, lowY) * 20
                                                    Dim advanceDiff As Integer = Advance.Value(lowX, lowY) - Advance.Value(tempX, tempY)
                                                    reallowscore += advanceDiff
                                                    If reallowscore > 0 Then
                                                        If EnemyUnitCounter > -1 Then
                                                            Dim enemyLimit As Integer = BaseEnemyMoveLimit.Value(tempX, tempY)
                                                            If enemyLimit > 20 Then enemyLimit = 20
                                                            currentScore += CInt(currentScore * reallowscore / 100 * (20 - enemyLimit) / 20)
                                                        Else
                                                            currentScore += CInt(currentScore * reallowscore / 100)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If testStimulateDefend >= 0 Then
                                                ' A unit is accepted when its boosted current score
                                                ' meets the target score. It then replaces any
                                                ' earlier pick, and bestScore becomes its move cost,
                                                ' so later units must be cheaper.
                                                If (currentScore + stimulateDefend + extraMoveIncentive) * userPressureMultiplier >= targetScore Or RandomHex Then
                                                    bestScore = moveCost
                                                    bestUnit = unitNr
                                                    bestMove = MoveFromMove(bi).Value(lowX, lowY)
                                                    unitLimitOverrideTemp = bi
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' A move cost of 999 or more never counts as a pick. The cost is also added to
                ' counterUnitsMoved, which later worsens Score.
                If bestScore < 999 Then
                    counterUnitsMoved += bestScore
                    ' The unit's index in front.units is kept as data, because MoveCostMove and
                    ' MoveFromMove are indexed by it.
                    chosenUnits.add(bestUnit, unitLimitOverrideTemp, -1, -1)
                    tempX = ai.game.Data.UnitObj(bestUnit).X
                    tempY = ai.game.Data.UnitObj(bestUnit).Y

                    ' bestMove is the step before the target on the unit's path. Power is booked
                    ' as leaving the unit's hex only when that step is not the unit's own hex.
                    If bestMove.x + Left <> tempX Or bestMove.y + Top <> tempY Then
                        ViableHex(GetMatrixX(tempX), tempY - Top) += ai.game.Data.UnitObj(bestUnit).TempUnitPower
                    End If
                    ' Power is divided by max(100, 60+entrenchment)/100. For example, entrenchment
                    ' 80 gives 1.4, so a power of 700 adds 500.
                    total += CInt(ai.game.Data.UnitObj(bestUnit).TempUnitPower / (Max(100, (60 + ai.game.HandyFunctionsObj.GetAverageEntrench(bestUnit))) / 100))
                    second = True
                End If
                ' unitLimit is 1 and never changes, so the loop ends after its first pass whether
                ' or not a unit was chosen.
                If chosenUnits.counter + 1 >= unitLimit Then second = False
                If RandomHex Then second = False
            Loop Until second = False

            If chosenUnits.counter > -1 Then
                For bi = 0 To chosenUnits.counter
                    bestUnit = chosenUnits.unr(bi)
                    unitLimitOverrideTemp = chosenUnits.data(bi)
                    Dim finalPos As New Coordinate
                    finalPos.onmap = True
                    finalPos.x = lowX
                    finalPos.y = lowY
                    Dim lowestBestX As Integer = lowX
                    Dim lowestBestY As Integer = lowY
                    ' In frontline mode the path is walked back from the target through
                    ' MoveFromMove until a hex fits within the unit's lowest AP. The walk stops at
                    ' the map edge, at an off-map step or after 99 steps, and the original target
                    ' is kept in lowestBest for finalTo.
                    If MoveToFrontline = True Then
                        reallowscore = 0
                        Do While finalPos.onmap = True And finalPos.x > -1 And finalPos.y > -1 And finalPos.x <= Width And finalPos.y <= Height And reallowscore < 99
                            reallowscore += 1
                            If MoveCostMove(unitLimitOverrideTemp).Value(finalPos.x, finalPos.y) <= ai.game.HandyFunctionsObj.GetLowestAp(bestUnit, False) Then
                                Exit Do
                            End If
                            finalPos = MoveFromMove(unitLimitOverrideTemp).Value(finalPos.x, finalPos.y)
                        Loop
                        lowX = finalPos.x
                        lowY = finalPos.y
                    End If

                    ' A walk that left the map produces no move for that unit.
                    If finalPos.onmap = True Then
                        Dim tempMove As New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(bestUnit).AIid
                        tempMove.MoveTo.x = GetRealX(lowX)
                        tempMove.MoveTo.y = lowY + Top
                        tempMove.MoveTo.onmap = True
                        If MoveToFrontline = True And lowestBestX > -1 Then
                            tempMove.finalTo.x = GetRealX(lowestBestX)
                            tempMove.finalTo.y = lowestBestY + Top
                            tempMove.finalTo.onmap = True
                        End If
                        MoveList.AddMove(tempMove)
                    End If
                Next
            Else
                ' When no unit qualified, the hex is recorded in passList under code 2, which
                ' makes the next scan skip it.
                passList.AddCoord(lowX, lowY, 2)
            End If
        End If
        If MoveList.Counter > -1 Then
            ' Unit move cost counts double on defense and once on offense, so more costly moves
            ' give a lower Score.
            If front.Stance = DC2Enumerations.FrontStance.Defensive Then lowScore += 2 * counterUnitsMoved
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then lowScore += 1 * counterUnitsMoved
            ' High scores are compressed. For example, 600 becomes 200+sqrt(400)*10, which is 400,
            ' and 1000 becomes 483 and then 400+CInt(sqrt(83)*2), which is 418.
            If lowScore > 200 Then
                lowScore = 200 + CInt(Sqrt(lowScore - 200) * 10)
            End If
            If lowScore > 400 Then
                lowScore = 400 + CInt(Sqrt(lowScore - 400) * 2)
            End If
            ' Score falls as the hex score and stimulateDefend rise. It is floored at 0, raised by
            ' 25 (plus 75 in random mode) and divided by 5. For example, lowScore 100 with
            ' stimulateDefend 10 gives (380+25)/5, which is 81.
            Score = 500 - lowScore - stimulateDefend * 2
            If Score < 0 Then Score = 0
            Score += 25
            If RandomHex Then Score += 75
            Score = Score / 5
            If Score < 0 Then Score = 0
        End If


    End Sub



End Class
