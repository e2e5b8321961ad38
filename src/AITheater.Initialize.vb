' Builds the grid matrices a theater plans from, then optionally blows bridges and queues
' bridge-blowing candidates; a second routine derives friendly and enemy spread matrices from
' those grids. Every theater matrix is Width+1 by Height+1 cells in local coordinates, offset by
' Left and Top; game hexes and frontMatrix are read at absolute coordinates. Initialize runs in a
' fixed order: bounds, Owner, front area, supply, troops, distances, move costs, pressure and
' force ratio, bottlenecks, retreat limits, Score, then the bridge phase. Later matrices are
' cloned from or masked by earlier ones. MakeSpreadMatrix reads Owner, allTroops, enemySupply and
' both ideal supply matrices, so it needs Initialize to have run first.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic


Partial Public Class AITheater

    ''' <summary>
    ''' Returns True only when at least one BlowBridge call reports OK. The explicit bounds are used
    ''' only when tleft is above -1, and then ttop, tright and tbottom must also be given.
    ''' </summary>
    Public Function Initialize(ByVal Iteration As Integer, Optional ByVal extraAP As Integer = 0, Optional ByVal isArt As Boolean = False, Optional ByVal tleft As Integer = -1, Optional ByVal ttop As Integer = -1, Optional ByVal tright As Integer = -1, Optional ByVal tbottom As Integer = -1, Optional ByVal front2mode As Boolean = False, Optional ByVal enemyDistanceOnlyForUnits As Boolean = False, Optional ByVal prevNoMove As AITheater = Nothing, Optional ByVal limitedEnemyMove As Boolean = False, Optional ByVal allowBlowBridge As Boolean = True) As Boolean

        Dim shownotice As Boolean
        Dim strengthmatrix As AIMatrix
        Dim edgeMatrix As AIMatrix
        Dim templimit As Integer
        Dim tempmatrix As AIMatrix
        Dim x, y As Integer
        Dim i0, i1, i2, oldX, oldY, lowestAp As Integer
        Dim co, po As Coordinate
        Dim blowResult As OrderResult
        Dim z1, currentUnitNumber, incx, incy, xa, ya As Integer

        ' Resets the enemy unit counter to -1 on every call, so a repeated Initialize starts it
        ' fresh.
        EnemyUnitCounter = -1

        ' Width and Height are differences, while the loops below run 0 To Width inclusive; Left
        ' 10 and Right 30 give Width 20 and 21 columns.
        If tleft > -1 Then
            Left = tleft
            Top = ttop
            Right = tright
            Bottom = tbottom
            Width = Right - Left
            Height = Bottom - Top

        Else

            SetMatrixDimensions()
        End If
        ' Owner is built first because nearly every later step masks by it; the code treats 1 as
        ' the friendly side and 2 as the enemy side.
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        currentVP = 0

        ' currentVP covers the whole map, not just this theater, counting VP of each hex whose
        ' regime resolves to the current turn.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(x, y).Regime) = ai.GetGameDataTurn Then currentVP = currentVP + map.HexObj(x, y).VP
            Next
        Next

        Dim useSand As Boolean
        useSand = False
        If front.Stance <> DC2Enumerations.FrontStance.Offensive And front.sandUsage = True Then
            useSand = False 'prevents core issues. Charges are too early, controlled retreats are too early, coastal defense is worthless.
        End If

        ' A normal pass (no extra AP, not artillery) picks the front area by stance; a defensive
        ' zone takes priority over an offensive stance. When receivedJoin is positive, -1 is
        ' passed in place of the front ID.
        If extraAP = 0 And isArt = False Then
            If front.DefensiveZone > 0 Then
                FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)
            ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                If front.receivedJoin > 0 Then
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, useSand, True)
                Else
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, useSand, True)
                End If
            Else
                If front.receivedJoin > 0 Then
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, useSand, False)
                Else
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, useSand, False)
                End If

            End If
        Else
            ' Extra-AP and artillery passes always use this front's own ID with the plain flags.
            FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, useSand, False)
        End If

        friendlySupplyIdeal = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(friendlySupplyIdeal, Owner, 1, True, 0, -1, False) 'counts true supply route (town to town)
        ' Every value above the maximum supply range becomes 9999, so tiles out of range share one
        ' sentinel value.
        friendlySupplyIdeal.SetAllValuesHigherThenXTo(ai.VAR_SUPPLY_MAXIMUM_RANGE, 9999)
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1, False) 'faster, counts true supply route and unit positioning together.

        ' The two calls differ only in the tenth argument, which is False when extra AP is given.
        If extraAP > 0 Then
            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Width, Height, Left, Top, Nothing, -1, True, False, FrontArea, front.FrontID, False)
        Else
            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Width, Height, Left, Top, Nothing, -1, True, True, FrontArea, front.FrontID, False)
        End If

        ' Snapshot taken before anything below alters allTroops.
        origAllTroops = allTroops.Clone

        InitializeRetreatBackup()


        ' tempTroopsMove drops enemy tiles and this front's own area, then grows three steps; it
        ' serves only as the mask for the extra-defend expansion below.
        Dim tempTroopsMove As AIMatrix
        tempTroopsMove = troopsMove.Clone
        tempTroopsMove.RemoveValuesByMask(Owner, 2, -1)
        tempTroopsMove.RemoveValuesByMask(FrontArea, front.FrontID, -1)
        tempTroopsMove.ExpandValueForAnyRegime(3, -1, False)

        ' The attack area is this front's area grown five steps, with tiles whose Owner value is 0
        ' cut away.
        FrontAreaForAttack = FrontArea.Clone
        FrontAreaForAttack.ExpandSpecificValueForAnyRegime(front.FrontID, 5, False)
        FrontAreaForAttack.RemoveValuesByMask(Owner, 0, -1)

        'get frontAreaForExtraDefend
        frontAreaForExtraDefend = FrontAreaForAttack.Clone
        ' Grown four more steps, but only through tempTroopsMove, so the extra-defend area reaches
        ' into nearby ground outside the front.
        frontAreaForExtraDefend.ExpandSpecificValueForAnyRegimeMasked(front.FrontID, 4, tempTroopsMove, False)
        For x = 0 To Width
            For y = 0 To Height
                ' frontMatrix is global and read at absolute coordinates, while Owner and the
                ' theater matrices use local ones.
                If ai.frontMatrix.Value(x + Left, y + Top) = 0 AndAlso Owner.Value(x, y) = 1 Then
                    frontAreaForExtraDefend.Value(x, y) = 0
                End If
                ' Clearing tiles outside FrontArea keeps the extra-defend zone within the
                ' theater's front area.
                If FrontArea.Value(x, y) = 0 Then
                    frontAreaForExtraDefend.Value(x, y) = 0
                End If
            Next
        Next
        'END get frontAreaForExtraDefend

        GetInitialScores()

        vpMatrix = ai.SetAveragedVPMatrix(FrontArea, front.FrontID)
        vpMatrix.Percentify()


        ' origAdvance is cloned after Percentify, so it keeps the percent-scaled values.
        Advance = ai.SetAdvanceMatrix(Me, FrontArea, Owner)
        If front.FrontID = 67 Then
            Top = Top
        End If
        Advance.Percentify()
        origAdvance = Advance.Clone
        enemyDistance = Owner.Clone
        ' Enemy tiles that are empty (no troops or no unit) and not owner-assured are recoded to
        ' 1, the same value as friendly tiles, so the masking and expansion below treat them
        ' alike; the result becomes enemyUnitDistance.
        For x = 0 To Width
            For y = 0 To Height
                If Owner.Value(x, y) = 2 AndAlso (allTroops.Value(x, y) < 1 Or ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter = -1) AndAlso ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured = False Then
                    enemyDistance.Value(x, y) = 1
                    'distance should also omit from tiles that shouldn't be in the matrix at all.
                End If
            Next
        Next
        enemyDistance.RemoveValuesByMask(enemyDistance, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        ' Rebuilt from a fresh Owner copy; without the flag, every enemy tile keeps value 2, so
        ' distance is taken from all enemy ground, not just occupied tiles.
        enemyDistance = Owner.Clone
        If enemyDistanceOnlyForUnits = True Then
            For x = 0 To Width
                For y = 0 To Height
                    If Owner.Value(x, y) = 2 AndAlso (allTroops.Value(x, y) < 1 Or ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter = -1) AndAlso ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured = False Then
                        enemyDistance.Value(x, y) = 1
                        'distance should also omit from tiles that shouldn't be in the matrix at all.
                    End If
                Next
            Next
        End If
        enemyDistance.RemoveValuesByMask(enemyDistance, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

        ' Friendly move cost is set before enemy cost; limitedEnemyMove wins over front2mode, and
        ' the default pair is (30, 100).
        SetMoveCost(extraAP, front2mode, prevNoMove)
        If limitedEnemyMove = True Then
            SetEnemyMoveCost(0, 30)
        Else
            If front2mode = True Then
                SetEnemyMoveCost(20, 50)
            Else
                SetEnemyMoveCost(30, 100)
            End If
        End If
        ' Troop reach is computed only after both move-cost matrices exist.
        TroopsReach = ai.SetTroopReach(Me)
        TroopsReach.Percentify()


        ' The edge matrix is built from friendly tiles only, since everything not matching Owner
        ' value 1 is removed first.
        tempmatrix = Owner.Clone
        tempmatrix.RemoveValuesByNotMask(Owner, 1)
        edgeMatrix = tempmatrix.DetectAndMakeEdgeMatrix(False)
        If front.FrontID = 1739 Then
            edgeMatrix = edgeMatrix
        End If
        ai.SetTroopsAndAPMatrix(troopsstrength, troopsMove, Width, Height, Left, Top, Nothing, front.FrontID, False, True, FrontArea, front.FrontID, False)
        ai.SetTroopsWithOwnTempPower(troopsstrength, Width, Height, Left, Top, False)
        ' The averaged strength matrix feeds both enemy-pressure builders below.
        strengthmatrix = troopsstrength.AverageAndDivideValuesForSameRegime(3, Owner, False, 2, 6, -1, -1, False, -1, -1, False)     'this is to reduce prio for cut off units.

        enemyPressureFull = ai.SetEnemyPressureFullMatrix(Owner, strengthmatrix, FrontAreaForAttack, front.FrontID)

        ' A lower unit-count ratio picks a smaller averaging radius: below 0.45 uses 0, below 0.8
        ' uses 1, else 2; a ratio of 0.6 averages over 1.
        If front.UnitCountRatio < 0.45 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, strengthmatrix.Clone.AverageValuesForSameRegime(0, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)

        ElseIf front.UnitCountRatio < 0.8 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, strengthmatrix.Clone.AverageValuesForSameRegime(1, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)

        Else
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, strengthmatrix.Clone.AverageValuesForSameRegime(2, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)

        End If

        ' ForceRatio is taken before EnemyPressure is smoothed twice below, so it uses the
        ' unsmoothed pressure.
        ForceRatio = ai.SetRatioInPercentage(troopsstrength, EnemyPressure, FrontAreaForAttack, front.FrontID)
        ForceRatio.SetValueXToValueY(999, 0)
        ForceRatio.ExpandAndAddValueForSameOwner(998, Owner)
        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(5, Owner, False, 1, 200, -1, -1, False, -1, -1, False)
        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(2, Owner, False, 1, 50, -1, -1, False, -1, -1, False)
        'AutoSkin ForceRatio by Owner matrix
        ForceRatio.RemoveValuesByNotMask(Owner, 1)

        ' enemySupply spans all fronts (-1), while enemySupplyOwnFront is limited to this front's
        ' ID; the ideal version grows from a copy of enemySupply.
        enemySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(enemySupply, Owner, 2, False, 0, -1, False)
        enemySupplyIdeal = enemySupply.Clone
        enemySupplyIdeal.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_ENEMY_MOVETYPE, Owner, 2, True, False, False, 5, 1)
        enemySupplyOwnFront = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(enemySupplyOwnFront, Owner, 2, False, 0, front.FrontID, False)


        ' Both bottleneck matrices share enemySupplyIdeal but differ in the supply matrix, the
        ' own-front flag and the last numeric argument.
        EnemyBottleneck = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupply, Owner, False, 2, enemySupplyIdeal)
        EnemyBottleneckOwnFrontOnly = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupplyOwnFront, Owner, True, 1, enemySupplyIdeal)
        If front.FrontID = 1 Then
            x = x
        End If
        ' A fresh matrix built with the same arguments as the earlier FriendlySupply call, so the
        ' friendly bottleneck sees clean supply values.
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1, False)
        FriendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(front, FriendlySupply, Owner, False, 2)

        tempMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        ' Front type 12 changes the last flag passed here and the own-front bottleneck argument
        ' further down (2 instead of 0).
        If front.FrontType = 12 Then

            SetsupplymatrixIdeal(tempMatrix, Owner, 1, enemySupply, troopsstrength, True) 'theoratically, if a capital is at threat the Owner will usually protect each other with strong units.
        Else
            SetsupplymatrixIdeal(tempMatrix, Owner, 1, enemySupply, troopsstrength, False)
        End If

        FriendlyBottleneckIdeal = ai.SetFriendlyBottleNeckMatrix(front, tempMatrix, Owner, False, 1)  'ineffectively counts 1 too low. Friendlybottleneck matrix counts 1 too low on its own, then isn't prevented from subsequent refinement.
        If front.FrontType = 12 Then
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(front, tempMatrix, Owner, True, 2)
        Else
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(front, tempMatrix, Owner, True, 0)
        End If
        schwerpunktMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        If front.FrontID = 62 Or front.FrontID = 63 Then
            Top = Top
        End If
        ' Without an offensive stance and either enough average strength or zone type 1,
        ' schwerpunktMatrix stays the empty matrix created just above.
        If front.Stance = DC2Enumerations.FrontStance.Offensive And (front.AverageStrength >= 3.8 Or ai.VAR_ZONES_TYPE = 1) Then
            MakeSchwerpunktMatrix()
            If front.FrontID = 2 Then
                x = x
            End If
        End If

        ' Besides Defensive, raw stance values 1 and 4 also modify the retreat backup.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Or front.Stance = 1 Or front.Stance = 4 Then
            ModifyRetreatBackup()
        End If

        getInitialScores2()

        Dim driftUnits, fullPrio, totalUnits, units80, lowestUnits As Integer

        driftUnits = 0
        totalUnits = 0
        fullPrio = 0
        units80 = 0
        lowestUnits = 0
        For x = 0 To Width
            For y = 0 To Height
                ' Counts only tiles of the current regime where both this theater's FrontArea and
                ' the global frontMatrix equal this front's ID.
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(GetRealX(x), y + Top).Regime) = ai.GetGameDataTurn AndAlso (FrontArea.Value(x, y) = front.FrontID And ai.frontMatrix.Value(GetRealX(x), y + Top) = front.FrontID) Then
                    totalUnits = totalUnits + 1
                    fullPrio = fullPrio + retreatBackup.Value(x, y)
                    ' The bands overlap: a value of 20 is counted in units80, driftUnits and
                    ' lowestUnits alike.
                    If retreatBackup.Value(x, y) <= 75 Then units80 = units80 + 1
                    If retreatBackup.Value(x, y) <= 50 Then driftUnits = driftUnits + 1
                    If retreatBackup.Value(x, y) <= 25 Then lowestUnits = lowestUnits + 1
                End If
            Next
        Next

        ' Each later test can only lower the limit. Example: 12 tiles and depth 3 give limits 4, 3
        ' and 2 (CInt rounds 2.67 to 3); with units80 3, drift 2 and lowest 1, 6>=4 sets 75, 3>=3
        ' sets 50, 1>=2 fails, leaving 50.
        If totalUnits > 0 Then
            LowestRetreatModifierAllowed = 100
            templimit = CInt(totalUnits / ai.VAR_FRONTLINE_DEPTH)
            If units80 + driftUnits + lowestUnits >= templimit Then LowestRetreatModifierAllowed = 75
            templimit = CInt(totalUnits / (ai.VAR_FRONTLINE_DEPTH * 1.5))
            If driftUnits + lowestUnits >= templimit Then LowestRetreatModifierAllowed = 50
            templimit = CInt(totalUnits / (ai.VAR_FRONTLINE_DEPTH * 2))
            If lowestUnits >= templimit Then LowestRetreatModifierAllowed = 25
        Else
            ' With no counted tiles the most permissive value, 25, is used.
            LowestRetreatModifierAllowed = 25
        End If

        ' Comparisons are strict, so a ratio of exactly 1 falls to the next band: 220 when
        ' defensive, 133 otherwise; a ratio of 1.2 gives 160 or 100.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            If front.UnitCountRatio > 3 Then
                Score = 60
            ElseIf front.UnitCountRatio > 2 Then
                Score = 90
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 1 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 220
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 280
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 350
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 425
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 480
            Else
                Score = 550
            End If

        Else

            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 133
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 166
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 200
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 235
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 270
            Else
                Score = 300
            End If

        End If


        'make sure AI doesn't open the blow the bridge dialog box in middle of turn:

        shownotice = False

        ' templimit is reused as a strength-based threshold for the bridge tests; average strength
        ' 2.2 gives 50.
        If front.AverageStrength <= 1 Then
            templimit = 20
        ElseIf front.AverageStrength <= 1.5 Then
            templimit = 30
        ElseIf front.AverageStrength <= 2 Then
            templimit = 40
        ElseIf front.AverageStrength <= 2.5 Then
            templimit = 50
        ElseIf front.AverageStrength <= 3 Then
            templimit = 60
        ElseIf front.AverageStrength <= 3.5 Then
            templimit = 70
        ElseIf front.AverageStrength <= 4 Then
            templimit = 80
        ElseIf front.AverageStrength <= 4.5 Then
            templimit = 90
        Else
            templimit = 95
        End If

        If 0 And front.Stance = DC2Enumerations.FrontStance.Defensive And ai.VAR_DC5_ALGO_ALLOWED > 0 Then
            For x = 0 To front.units.counter
                i0 = front.units.unr(x)
                oldX = ai.game.Data.UnitObj(i0).X - Left
                oldY = ai.game.Data.UnitObj(i0).Y - Top
                i1 = 1
                Do
                    co = ai.game.HandyFunctionsObj.HexNeighbour(oldX, oldY, 0, i1)
                    If co.onmap = True And co.x <= Width And co.y <= Height Then
                        i2 = ai.game.HandyFunctionsObj.HexFacing(oldX, oldY, 0, co.x, co.y, 0) - 1
                        If ai.game.Data.MapObj(0).HexObj(oldX + Left, oldY + Top).Bridge(i2) = True Then
                            If ai.game.Data.MapObj(0).HexObj(oldX + Left, oldY + Top).RiverType(i2) > -1 Then
                                If Owner.Value(co.x, co.y) = 2 Or FrontArea.Value(co.x, co.y) = 0 Then
                                    lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(i0, False)
                                    If lowestAp >= 50 Then
                                        blowResult = ai.game.ProcessingObj.BlowBridge(i0, oldX + Left, oldY + Top, 0, i2)
                                        If blowResult.OK = False Then
                                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(i0, False)
                                            If lowestAp >= 50 Then
                                                blowResult = ai.game.ProcessingObj.BlowBridge(i0, oldX + Left, oldY + Top, 0, i2)
                                                If blowResult.OK = True Then shownotice = True
                                            End If

                                        Else
                                            shownotice = True
                                        End If
                                    End If
                                End If

                            Else
                                i2 = i2
                            End If
                        End If

                    End If
                    i1 = i1 + 1
                Loop Until i1 > 6
            Next
        End If





        ' The bridge phase runs only when a river line force is set and the caller allows it.
        If riverLineSegmentForce > 0 And allowBlowBridge = True Then
            For z1 = 0 To front.units.counter
                currentUnitNumber = front.units.unr(z1)
                oldX = ai.game.Data.UnitObj(currentUnitNumber).X - Left
                oldY = ai.game.Data.UnitObj(currentUnitNumber).Y - Top
                If ai.game.Data.UnitObj(currentUnitNumber).X = 14 And ai.game.Data.UnitObj(currentUnitNumber).Y = 13 Then
                    i2 = i2
                End If
                If VB.InStr(ai.game.Data.UnitObj(currentUnitNumber).Name, "Group Lev") > 0 Then
                    i2 = i2
                End If
                If riverLineSegment.Value(oldX, oldY) = 1 Then
                    i1 = 1
                    Do
                        co = ai.game.HandyFunctionsObj.HexNeighbour(oldX, oldY, 0, i1)
                        If co.onmap = True And co.x <= Width And co.y <= Height Then
                            ' VB's And binds tighter than Or, so this reads: neighbour is segment
                            ' 2, or (sub-product 1 and zone type 2 or 3).
                            If riverLineSegment.Value(co.x, co.y) = 2 Or ai.game.Data.SubProduct = 1 And (ai.VAR_ZONES_TYPE = 2 Or ai.VAR_ZONES_TYPE = 3) Then 'campaign option makes all tiles linesegments and all are value (2 one iteration)

                                ' HexFacing minus one gives the zero-based index used for Bridge
                                ' and RiverType.
                                i2 = ai.game.HandyFunctionsObj.HexFacing(oldX, oldY, 0, co.x, co.y, 0) - 1
                                ' A bridge qualifies when the river force is at or below the
                                ' strength threshold, or when the far side is enemy ground.
                                If ai.game.Data.MapObj(0).HexObj(oldX + Left, oldY + Top).Bridge(i2) And (riverLineSegmentForce <= templimit Or Owner.Value(co.x, co.y) = 2) Then
                                    ' The unit needs at least 50 lowest AP; a failed blow is
                                    ' retried once, after AP is checked again, and any success
                                    ' sets the return flag.
                                    lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(currentUnitNumber, False)
                                    If lowestAp >= 50 Then
                                        blowResult = ai.game.ProcessingObj.BlowBridge(currentUnitNumber, oldX + Left, oldY + Top, 0, i2)
                                        If blowResult.OK = False Then
                                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(currentUnitNumber, False)
                                            If lowestAp >= 50 Then
                                                blowResult = ai.game.ProcessingObj.BlowBridge(currentUnitNumber, oldX + Left, oldY + Top, 0, i2)
                                                If blowResult.OK = True Then shownotice = True
                                            End If

                                        Else
                                            shownotice = True
                                        End If
                                    End If
                                End If

                            End If

                        End If
                        i1 = i1 + 1
                    Loop Until i1 > 6
                End If
            Next

            ' Artillery follows the same rules but also requires a river on that hex side.
            For z1 = 0 To front.artUnits.counter
                currentUnitNumber = front.artUnits.unr(z1)
                oldX = ai.game.Data.UnitObj(currentUnitNumber).X - Left
                oldY = ai.game.Data.UnitObj(currentUnitNumber).Y - Top

                If riverLineSegment.Value(oldX, oldY) = 1 Then
                    i1 = 1
                    Do
                        co = ai.game.HandyFunctionsObj.HexNeighbour(oldX, oldY, 0, i1)
                        If co.onmap = True And co.x <= Width And co.y <= Height Then
                            If riverLineSegment.Value(co.x, co.y) = 2 Or ai.game.Data.SubProduct = 1 And (ai.VAR_ZONES_TYPE = 2 Or ai.VAR_ZONES_TYPE = 3) Then 'campaign option makes all tiles linesegments and all are value (2 one iteration)

                                i2 = ai.game.HandyFunctionsObj.HexFacing(oldX, oldY, 0, co.x, co.y, 0) - 1
                                If ai.game.Data.MapObj(0).HexObj(oldX + Left, oldY + Top).Bridge(i2) = True And ai.game.Data.MapObj(0).HexObj(oldX + Left, oldY + Top).RiverType(i2) > -1 And (riverLineSegmentForce <= templimit Or Owner.Value(co.x, co.y) = 2) Then
                                    lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(currentUnitNumber, False)
                                    If lowestAp >= 50 Then
                                        blowResult = ai.game.ProcessingObj.BlowBridge(currentUnitNumber, oldX + Left, oldY + Top, 0, i2)
                                        If blowResult.OK = False Then
                                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(currentUnitNumber, False)
                                            If lowestAp >= 50 Then
                                                blowResult = ai.game.ProcessingObj.BlowBridge(currentUnitNumber, oldX + Left, oldY + Top, 0, i2)
                                                If blowResult.OK = True Then shownotice = True
                                            End If

                                        Else
                                            shownotice = True
                                        End If
                                    End If
                                End If

                            End If

                        End If
                        i1 = i1 + 1
                    Loop Until i1 > 6
                End If
            Next

            ' Candidates come from every friendly segment-1 tile, whether or not a unit stands
            ' there; they are queued rather than blown at once.
            For incx = 0 To Width
                For incy = 0 To Height
                    x = incx + Left
                    y = incy + Top
                    xa = incx
                    ya = incy
                    If riverLineSegment.Value(xa, ya) = 1 And Owner.Value(xa, ya) = 1 Then
                        i1 = 1
                        Do
                            po = ai.game.HandyFunctionsObj.HexNeighbour(xa, ya, 0, i1)
                            If po.onmap = True And po.x <= Width And po.y <= Height Then
                                If riverLineSegment.Value(po.x, po.y) = 2 Or ai.game.Data.SubProduct = 1 And (ai.VAR_ZONES_TYPE = 2 Or ai.VAR_ZONES_TYPE = 3) Then 'campaign option makes all tiles linesegments and all are value (2 one iteration)
                                    i2 = ai.game.HandyFunctionsObj.HexFacing(xa, ya, 0, po.x, po.y, 0) - 1
                                    If ai.game.Data.MapObj(0).HexObj(xa + Left, ya + Top).Bridge(i2) = True And (riverLineSegmentForce <= templimit Or Owner.Value(po.x, po.y) = 2) Then
                                        ' Priority example: strength 4.5 gives 150, plus 100 is
                                        ' 250, doubled for an enemy neighbour to 500, tripled when
                                        ' that hex holds a unit to 1500; strength 6 or higher
                                        ' starts at 0.
                                        i2 = CInt((6 - front.AverageStrength) * 100)
                                        If i2 < 0 Then i2 = 0
                                        i2 = i2 + 100
                                        If Owner.Value(po.x, po.y) = 2 Then i2 = i2 * 2
                                        If Owner.Value(po.x, po.y) = 2 And ai.game.Data.MapObj(0).HexObj(po.x + Left, po.y + Top).UnitCounter > -1 Then
                                            i2 = i2 * 3
                                        End If
                                        If y = 35 Then
                                            y = y
                                        End If
                                        ' i2 now holds the priority, so the direction is passed as
                                        ' i1 - 1, with absolute x and y.
                                        ai.bridgeBlowList.Add(i1 - 1, i2, x, y, 0, 0, 0, False, False) 'blowonlybritish=false in this context, as front.regime property targets attacker only.

                                    End If
                                End If
                            End If
                            i1 = i1 + 1
                        Loop Until i1 > 6

                    End If

                Next
            Next
        End If


        Return shownotice

    End Function

    ''' <summary>
    ''' Builds friendly and enemy spread matrices; spreadMatrixEnemyFull keeps the enemy spread
    ''' before friendly presence is subtracted.
    ''' </summary>
    Public Sub MakeSpreadMatrix()
        Dim totalstrength, total As Integer
        Dim z1, currentUnitNumber, x, y As Integer
        total = 0
        totalstrength = 0
        For z1 = 0 To front.units.counter
            currentUnitNumber = front.units.unr(z1)
            totalstrength = totalstrength + ai.game.Data.UnitObj(currentUnitNumber).TempUnitPower
            total = total + 1
        Next
        ' Average power plus 10, then its fourth root, with a floor of 3: powers 290, 300 and 400
        ' give 1000/3 = 333, fourth root about 4.27, CInt 4; with no units the floor gives 3.
        If total > 0 Then totalstrength = CInt((totalstrength + 10) / total)
        totalstrength = CInt(System.Math.Sqrt(System.Math.Sqrt(totalstrength)))
        If 3 > totalstrength Then totalstrength = 3
        spreadMatrixEnemy = New AIMatrix(ai, Width, Height, Top, Left)
        spreadMatrixFriendly = New AIMatrix(ai, Width, Height, Top, Left)

        For x = 0 To Width
            For y = 0 To Height
                If Owner.Value(x, y) = 1 Then
                    ' Fourth root of troops times 100 damps big stacks: 16 troops give 200, 81
                    ' give 300.
                    spreadMatrixFriendly.Value(x, y) = CInt(System.Math.Sqrt(System.Math.Sqrt(allTroops.Value(x, y))) * 100)
                ElseIf Owner.Value(x, y) = 2 Then
                    spreadMatrixEnemy.Value(x, y) = CInt(System.Math.Sqrt(System.Math.Sqrt(allTroops.Value(x, y))) * 100)
                    ' Occupied enemy tiles gain twice the base; good supply adds the base, weaker
                    ' supply below 999 adds half, and no supply keeps the larger of the base and a
                    ' sixth of the value.
                    If allTroops.Value(x, y) > 0 Then spreadMatrixEnemy.Value(x, y) += totalstrength * 2
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        spreadMatrixEnemy.Value(x, y) += totalstrength
                    ElseIf enemySupply.Value(x, y) < 999 Then
                        spreadMatrixEnemy.Value(x, y) += CInt(totalstrength / 2)
                    Else
                        spreadMatrixEnemy.Value(x, y) = System.Math.Max(totalstrength, CInt(spreadMatrixEnemy.Value(x, y) / 6))
                    End If

                End If
            Next

        Next
        ' Offensive stance spreads over 3 steps with stronger friendly factors; other stances
        ' spread over 4 steps.
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 3)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.6, 0.33, Nothing, 3)
        Else
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 4)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.4, 0.25, Nothing, 4)
        End If
        spreadMatrixEnemyFull = spreadMatrixEnemy.Clone
        For x = 0 To Width
            For y = 0 To Height
                ' Only tiles with both values positive are reduced, and the result is floored at
                ' 0.
                If spreadMatrixFriendly.Value(x, y) > 0 AndAlso spreadMatrixEnemy.Value(x, y) > 0 Then
                    spreadMatrixEnemy.Value(x, y) = spreadMatrixEnemy.Value(x, y) - spreadMatrixFriendly.Value(x, y)
                    If 0 > spreadMatrixEnemy.Value(x, y) Then spreadMatrixEnemy.Value(x, y) = 0

                End If

            Next
        Next
        x = x
    End Sub
End Class
