' Holds two routines of the theater AI that work on matrices in theater coordinates, where X +
' Left and Y + Top give the map hex. GetEnemyMove_backup simulates one step of enemy advance: for
' every side-1 hex it totals the side-2 strength able to reach it, compares that with the hex's
' defence value, and where the attack wins it gives the hex to side 2 in the caller's tOwner and
' tTroops and thins the enemy troops around it. CheckMoveModes reads the class's distance, reach
' and pressure matrices and MoveList. For the front's ordinary and artillery units it either calls
' GoToMarchMode or sets moveMode back to 0, depending on how far each unit is from the enemy now
' or after its planned move.
Partial Public Class AITheater


    ''' <summary>
    ''' In tOwner, 1 marks the side being attacked and 2 the attacking side; tTroops holds strength
    ''' per hex. Only ring distances 0 (the hex itself) and 1 (a neighbour) occur, so the weight
    ''' (RANGE + 1 - distance) / RANGE gives 2 and 1 for RANGE 1, and 1.5 and 1 for RANGE 2. Both
    ''' matrices are changed in place, and enemyDistance is set to 1 beside every hex that falls.
    ''' </summary>
    Public Sub GetEnemyMove_backup(ByVal RatioNeeded As Single, ByVal DiminishForMultipleTarget As Boolean, ByRef tOwner As AIMatrix, ByRef tTroops As AIMatrix, ByVal RANGE As Integer, ByVal onlyOverRoad As Boolean, Optional ByVal notAdjustedForEnemyMoveMatrix As Boolean = False, Optional ByVal skipRiverAndSuchChecks As Boolean = False, Optional ByVal HelpLineBuildingMod As Single = 1)
        ' EnemyMove collects, per hex, the side-2 strength judged able to enter it; it is filled
        ' by the first scan and only read by the second.
        Dim EnemyMove(Width, Height) As Integer
        Dim Ratio As Single
        Dim ExtraRatio, Troops1 As Integer
        Dim Diminish As Boolean
        Dim MaxTroops As Integer
        Dim DefenderTroops As Integer
        Dim TempActVal, whatNow, RiverLoc, RiverBonus, X, Y, x1, y1, ThisCounter As Integer
        Dim HelpLineValue As Integer
        Dim EnemyTroopsNearbyAdd As Integer
        Dim enemyTroopsNearby As Integer
        Dim EnemyAntiInfMod As Single
        Dim MinEnemyMoveValue As Single
        Dim ConcentricBonus As Single
        Dim Entrenchment, DefenseBonus, ExtraDefense As Integer
        Dim Neigh, Neigh1 As Coordinate
        Dim NeighList As Neighbours
        Dim Move1 As AIMove
        Dim i, Iy, u As Integer

        Diminish = DiminishForMultipleTarget
        HelpLineValue = 0
        Troops1 = 0
        DefenderTroops = 0
        Dim unrAiID As Integer
        For unrAiID = 0 To front.units.counter
            ' The TempUnitPowerAbs of each front unit is totalled; counter is the last index, so
            ' the list has counter + 1 entries.
            Troops1 = Troops1 + DrawMod.TGame.Data.UnitObj(front.units.unr(unrAiID)).TempUnitPowerAbs
        Next
        ' HelpLineValue is the average TempUnitPowerAbs of the front's units times
        ' HelpLineBuildingMod. Powers 300, 600 and 900 with mod 0.5 give 600, then 300. With no
        ' power it stays 0 and the help step is skipped.
        If Troops1 > 0 Then
            ' Troops1 is an Integer, so the average is rounded before the mod is applied.
            Troops1 = Troops1 / (front.units.counter + 1)
            HelpLineValue = CInt(Troops1 * HelpLineBuildingMod)
        End If
        For X = 0 To Width
            For Y = 0 To Height

                ' Only side-1 hexes are targets. The first scan only reads tOwner and tTroops, so
                ' every hex is judged against the matrices as they were on entry.
                If tOwner.Value(X, Y) = 1 Then
                    ' Diminish is reset for each hex, because a hex with FriendlyBottleneck 66 or
                    ' more turns it off and that must not carry over to the next hex.
                    Diminish = DiminishForMultipleTarget
                    If FriendlyBottleneck.Value(X, Y) >= 66 Then
                        Diminish = False
                    End If
                    If enemyDistance.Value(X, Y) = 1 Or True Then
                        DefenderTroops = 0
                        Ratio = 1
                        ExtraRatio = 0
                        ' RiverFound here marks a hex that has victory points, has Location2 set
                        ' or joins four or more roads. Later it lets every adjacent enemy count,
                        ' whatever enemyMoveFrom says, and skips the EnemyMoveLimit cut.
                        Dim RiverFound As Boolean = False
                        If Diminish Then
                            ' Iy = -1 stands for the hex itself and 0 to 5 for its six neighbours.
                            ' Neigh is not refreshed for -1, so the Or test and the reset of x1
                            ' and y1 keep the previous neighbour from being used.
                            For Iy = -1 To 5
                                If Iy > -1 Then Neigh = ai.TempHexNeighbour(X, Y, Iy)
                                If (Neigh.onmap Or Iy = -1) Then
                                    x1 = Neigh.x
                                    y1 = Neigh.y
                                    If Iy = -1 Then
                                        x1 = X
                                        y1 = Y
                                    End If
                                    If x1 <= Width And x1 >= 0 And y1 <= Height And y1 >= 0 Then
                                        If tTroops.Value(x1, y1) > 0 Then
                                            ' ThisCounter is the ring distance, 0 for the hex and
                                            ' 1 for a neighbour, and it sets the weight of each
                                            ' stack.
                                            ThisCounter = 1
                                            If Iy = -1 Then ThisCounter = 0
                                            If ThisCounter <= RANGE Then
                                                If tOwner.Value(x1, y1) = 2 Then
                                                    ' Adjacent enemy strength goes into ExtraRatio, the
                                                    ' attacking side of the ratio.
                                                    ExtraRatio = ExtraRatio + CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE))
                                                Else
                                                    If tOwner.Value(x1, y1) = 1 Then
                                                        If ThisCounter = 0 Then
                                                            ' The hex's own troops count at full weight as
                                                            ' defenders.
                                                            DefenderTroops = DefenderTroops + CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE))
                                                        Else
                                                            ' Friendly neighbours count only in part, and the
                                                            ' share depends on the roads of the centre hex, not
                                                            ' of the neighbour. With RANGE 1, a neighbour of 120
                                                            ' adds 10 for three roads, 30 for one or two and 60
                                                            ' for none. A hex with victory points, with
                                                            ' Location2 set or with four or more roads gets no
                                                            ' neighbour support at all and is flagged instead.
                                                            whatNow = ai.game.HandyFunctionsObj.HexRoadCount(X + Left, Y + Top, 0)
                                                            If ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).VP > 0 Then
                                                                RiverFound = True
                                                            ElseIf ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).Location2 > -1 Then
                                                                RiverFound = True
                                                            ElseIf whatNow >= 4 Then
                                                                RiverFound = True
                                                            ElseIf whatNow = 3 Then
                                                                DefenderTroops = DefenderTroops + CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 12)))
                                                            ElseIf whatNow > 0 Then
                                                                DefenderTroops = DefenderTroops + CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 4)))
                                                            Else
                                                                DefenderTroops = DefenderTroops + CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 2)))
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Ratio is attack over defence, clamped to 0.3 to 1, and it later
                            ' scales each enemy contribution. 200 against 400 gives 0.5; 50
                            ' against 400 gives 0.125, which is raised to 0.3. With no defenders
                            ' Ratio stays 1.
                            If DefenderTroops > 0 Then
                                Ratio = ExtraRatio / DefenderTroops
                                If Ratio > 1 Then Ratio = 1
                                If Ratio < 0.3 Then Ratio = 0.3
                            End If
                        End If
                        If X = 13 And Y = 8 Then
                            x1 = x1
                        End If
                        ' When diminishing is on, a hex with no adjacent enemy gets no pressure.
                        ' When it is off, every hex goes on with Ratio 1.
                        If ExtraRatio > 0 Or Not Diminish Then

                            For Iy = -1 To 5
                                If Iy > -1 Then Neigh = ai.TempHexNeighbour(X, Y, Iy)
                                If (Neigh.onmap Or Iy = -1) Then
                                    x1 = Neigh.x
                                    y1 = Neigh.y
                                    If Iy = -1 Then
                                        x1 = X
                                        y1 = Y
                                    End If
                                    If x1 <= Width And x1 >= 0 And y1 <= Height And y1 >= 0 Then
                                        If tOwner.Value(x1, y1) = 2 Then
                                            ThisCounter = 1
                                            If Iy = -1 Then ThisCounter = 0
                                            If ThisCounter <= RANGE Then
                                                ' The facing, less one, indexes enemyMoveFrom and
                                                ' the centre hex's RiverType. A result below 0 skips
                                                ' those lookups and takes the Else branch.
                                                TempActVal = ai.game.HandyFunctionsObj.HexFacing(X, Y, 0, x1, y1, 0) - 1
                                                If TempActVal > -1 Then
                                                    ' An adjacent enemy stack counts only if the front
                                                    ' is defensive, enemyMoveFrom for that direction
                                                    ' marks the hex, the caller asked for no adjustment,
                                                    ' or the hex was flagged in the first scan.
                                                    If front.Stance = DC2Enumerations.FrontStance.Defensive Or enemyMoveFrom(TempActVal).Value(X, Y) > 0 Or notAdjustedForEnemyMoveMatrix Or RiverFound = True Then
                                                        ' DefenderTroops is reused here to hold the
                                                        ' attacker's contribution. Because it is an Integer,
                                                        ' each multiplication is rounded.
                                                        DefenderTroops = tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE)
                                                        DefenderTroops = DefenderTroops * Ratio
                                                        If x1 = 9 And y1 = 1 Then
                                                            x1 = x1
                                                        End If
                                                        If RiverFound = False Then
                                                            If EnemyUnitCounter > -1 And Not notAdjustedForEnemyMoveMatrix Then
                                                                ' EnemyMoveLimit acts as a percentage: the smaller
                                                                ' limit of the two hexes, raised by
                                                                ' (EnemyUnitCounter + 1) ^ 0.3 and clamped to 0 to
                                                                ' 100. Limits 40 and 60 with EnemyUnitCounter 9 give
                                                                ' 40 × 1.995, stored as 80 in the Integer, so 80% of
                                                                ' the contribution is kept.
                                                                whatNow = Math.Min(EnemyMoveLimit.Value(X, Y), EnemyMoveLimit.Value(x1, y1)) * ((EnemyUnitCounter + 1) ^ 0.3)
                                                                If whatNow < 0 Then whatNow = 0
                                                                If whatNow > 100 Then whatNow = 100
                                                                DefenderTroops = DefenderTroops * whatNow / 100
                                                            End If
                                                        Else
                                                            whatNow = whatNow
                                                        End If
                                                        If X = 9 And Y = 1 And DefenderTroops > 0 Then
                                                            X = X
                                                        End If
                                                        If Not skipRiverAndSuchChecks Then
                                                            ' The river is read on the centre hex's side that
                                                            ' faces the attacker, and it cuts the attack only
                                                            ' when the hex holds more than 4 troops. Tiers of
                                                            ' TempDefenseBonus keep 5% at 300 or more, 10% from
                                                            ' 225, 20% from 150, 33% from 100, 50% from 50, 66%
                                                            ' from 25 and 75% above 0. An attack of 200 across a
                                                            ' bonus of 120 drops to 66.
                                                            RiverLoc = ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).RiverType(TempActVal)
                                                            If RiverLoc > -1 AndAlso tTroops.Value(X, Y) > 4 Then
                                                                RiverBonus = ai.game.Data.RiverTypeObj(RiverLoc).TempDefenseBonus
                                                                If RiverBonus >= 300 Then
                                                                    DefenderTroops = DefenderTroops * 0.05
                                                                ElseIf RiverBonus >= 225 Then
                                                                    DefenderTroops = DefenderTroops * 0.1
                                                                ElseIf RiverBonus >= 150 Then
                                                                    DefenderTroops = DefenderTroops * 0.2
                                                                ElseIf RiverBonus >= 100 Then
                                                                    DefenderTroops = DefenderTroops * 0.33
                                                                ElseIf RiverBonus >= 50 Then
                                                                    DefenderTroops = DefenderTroops * 0.5
                                                                ElseIf RiverBonus >= 25 Then
                                                                    DefenderTroops = DefenderTroops * 0.66
                                                                ElseIf RiverBonus > 0 Then
                                                                    DefenderTroops = DefenderTroops * 0.75
                                                                End If
                                                            End If
                                                        End If
                                                        ' Contributions of all qualifying neighbours add up,
                                                        ' so a hex touching three enemy stacks faces their
                                                        ' sum.
                                                        EnemyMove(X, Y) += DefenderTroops
                                                    End If
                                                Else
                                                    If ThisCounter > 1 Then
                                                        DefenderTroops = tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE)
                                                        DefenderTroops = (DefenderTroops * Ratio)
                                                        EnemyMove(X, Y) += DefenderTroops
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Next
        X = X
        ' The second scan decides which side-1 hexes fall. It runs in X-then-Y order and changes
        ' tOwner and tTroops as it goes. Hexes scanned later therefore see the new owners and
        ' reduced enemy troops, but EnemyMove itself is not recomputed.
        For X = 0 To Width
            For Y = 0 To Height
                If X = 12 And Y = 15 Then
                    X = X
                End If
                If tOwner.Value(X, Y) = 1 And EnemyMove(X, Y) > 0 Then
                    ' Ratio now means the multiple of the defence value that the attack must
                    ' exceed, starting from RatioNeeded.
                    Ratio = RatioNeeded
                    Dim RiverFound As Boolean = False
                    ' RiverFound is reused as a road flag. It becomes True only here, when an
                    ' enemy-owned neighbour has a road, so with VAR_EMPHASIS_AGAINST_CONCENTRIC
                    ' off and onlyOverRoad on, no hex can fall.
                    If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then

                        NeighList = New Neighbours

                        For i = 0 To 5
                            Neigh1 = ai.TempHexNeighbour(X, Y, i)
                            If Neigh1.onmap And Neigh1.x <= Width And Neigh1.y <= Height Then
                                If tOwner.Value(Neigh1.x, Neigh1.y) = 2 Then
                                    NeighList.data(i) = 1
                                    If ai.game.HandyFunctionsObj.HasHexRoad(Neigh1.x + Left, Neigh1.y + Top, 0) Then RiverFound = True
                                End If
                            End If
                        Next
                        ' NeighList marks the enemy-owned directions. A bonus above 1 lowers the
                        ' needed multiple, so RatioNeeded 1.5 with a bonus of 1.5 needs only 1.0.
                        ConcentricBonus = ai.game.HandyFunctionsObj.GetConcentricBonus(NeighList, False, False)
                        If ConcentricBonus > 1 Then
                            If ConcentricBonus >= 1.5 Then ConcentricBonus = ConcentricBonus
                            Ratio = Ratio / ConcentricBonus
                        End If
                    End If
                    ' TempActVal becomes the hex's defence value: its troops plus the boosts that
                    ' follow, each computed from the value already built.
                    TempActVal = tTroops.Value(X, Y)
                    If TempActVal = 1136 Then TempActVal = TempActVal
                    If tTroops.Value(X, Y) > 0 And tOwner.Value(X, Y) = 1 Then
                        ' Small stacks get a flat boost measured in units of RuleVar(476). With
                        ' that rule at 10, 40 troops are under 50 and gain 22, giving 62. 250
                        ' troops are under 300 and gain 10, and 300 or more gain nothing.
                        If tTroops.Value(X, Y) < CInt(ai.game.Data.RuleVar(476) * 5) Then
                            TempActVal += CInt(ai.game.Data.RuleVar(476) * 2.2)
                        ElseIf tTroops.Value(X, Y) < CInt(ai.game.Data.RuleVar(476) * 10) Then
                            TempActVal += CInt(ai.game.Data.RuleVar(476) * 2)
                        ElseIf tTroops.Value(X, Y) < CInt(ai.game.Data.RuleVar(476) * 20) Then
                            TempActVal += CInt(ai.game.Data.RuleVar(476) * 1.66)
                        ElseIf tTroops.Value(X, Y) < CInt(ai.game.Data.RuleVar(476) * 30) Then
                            TempActVal += CInt(ai.game.Data.RuleVar(476))
                        End If
                    End If
                    ' When HelpLineValue exceeds TempActVal, the first addition equals TempActVal,
                    ' so the value at most doubles. Then 20% of HelpLineValue is added. With help
                    ' 300 and TempActVal 62: 62 + 62 + 60 = 184.
                    If ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter > -1 AndAlso (HelpLineValue > 0 And TempActVal > 0) Then
                        If HelpLineValue > TempActVal Then
                            TempActVal += CInt(HelpLineValue * (TempActVal / HelpLineValue))
                        Else
                            TempActVal += HelpLineValue
                        End If
                        TempActVal += CInt(HelpLineValue * 0.2)
                    End If
                    ' Entrenchment applies only where the class's own Owner matrix (not tOwner)
                    ' gives 1 and the first unit in the hex belongs to the side whose turn it is.
                    If Owner.Value(X, Y) = 1 Then
                        If ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter > -1 Then
                            If ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitList(0)).Regime = ai.game.Data.Turn Then

                                Entrenchment = ai.game.HandyFunctionsObj.HexAverageEntrenchment(X + Left, Y + Top)
                                ' Entrenchment adds its percentage of TempActVal, and defensive
                                ' fronts add more above 50. With 184 and entrenchment 80 the first
                                ' part is 147, the defensive part 30 / 60 × 184 = 92, so 239 is
                                ' added.
                                ExtraDefense = CInt(TempActVal * Entrenchment / 100)
                                If front.Stance = DC2Enumerations.FrontStance.Defensive And Entrenchment > 50 Then
                                    ExtraDefense += CInt((Entrenchment - 50) / 60 * TempActVal)
                                End If
                                ' Each planned move of a unit in this hex scales the bonus by
                                ' UnitCounter / (UnitCounter + 1), where UnitCounter is the last
                                ' index of the unit list. A lone unit that moves loses the whole
                                ' bonus; with three units, each moving one keeps two thirds.
                                For i = 0 To MoveList.Counter
                                    Move1 = MoveList.Move(i)
                                    For u = 0 To ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter
                                        If Move1.UnitAIid = ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitList(u)).AIid Then

                                            If ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter > 0 Then
                                                ExtraDefense = ExtraDefense * ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter / (ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).UnitCounter + 1)
                                            Else
                                                ExtraDefense = 0
                                            End If
                                        End If
                                    Next
                                Next

                                TempActVal += ExtraDefense
                            End If
                        End If
                    End If
                    If tTroops.Value(X, Y) > 0 Then
                        ' Landscape defence above 100 adds its excess as a percentage, so a bonus
                        ' of 150 on 200 adds 100. Defensive fronts with VAR_DC5_ALGO_ALLOWED below
                        ' 1 also add (bonus - 100) / 16 times the value, here 625, so such terrain
                        ' is rarely lost.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).LandscapeType).TempDefenseBonus > 0 Then
                            DefenseBonus = ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(X + Left, Y + Top).LandscapeType).TempDefenseBonus
                            ExtraDefense = 0
                            If DefenseBonus > 100 Then
                                ExtraDefense = CInt(TempActVal * (DefenseBonus - 100) / 100)
                            End If
                            If ai.VAR_DC5_ALGO_ALLOWED < 1 And front.Stance = DC2Enumerations.FrontStance.Defensive And DefenseBonus > 100 Then
                                ExtraDefense += CInt((DefenseBonus - 100) / 16 * TempActVal)
                            End If

                            TempActVal += ExtraDefense
                        End If
                    End If
                    ' The hex falls when the attack beats Ratio × defence; when onlyOverRoad is
                    ' set, the road flag must also be up. For example, an attack of 300 against
                    ' Ratio 1.0 and a defence value of 239 falls.
                    If EnemyMove(X, Y) > CInt(Ratio * TempActVal) And (Not onlyOverRoad Or RiverFound) Then
                        If X = 14 And Y = 9 Then
                            x1 = x1
                        End If
                        ' EnemyTroopsNearbyAdd sums enemy strength over the six neighbours and
                        ' each neighbour's own six, so a hex reached along several paths counts
                        ' each time. The centre hex is still owner 1 at this point and never
                        ' counts.
                        EnemyTroopsNearbyAdd = 0
                        enemyTroopsNearby = 0
                        EnemyAntiInfMod = 1
                        For i = 0 To 5
                            Neigh = ai.TempHexNeighbour(X, Y, i)
                            If Neigh.onmap And Neigh.x <= Width And Neigh.y <= Height Then
                                If tOwner.Value(Neigh.x, Neigh.y) = 1 Then
                                    ' Friendly neighbours of a falling hex are marked as front
                                    ' line in enemyDistance.
                                    enemyDistance.Value(Neigh.x, Neigh.y) = 1
                                Else
                                    If tOwner.Value(Neigh.x, Neigh.y) = 2 And tTroops.Value(Neigh.x, Neigh.y) > 0 Then
                                        EnemyTroopsNearbyAdd += tTroops.Value(Neigh.x, Neigh.y)
                                        enemyTroopsNearby += 1
                                    End If
                                End If
                                For u = 0 To 5
                                    Neigh1 = ai.TempHexNeighbour(Neigh.x, Neigh.y, u)
                                    If Neigh1.onmap And Neigh1.x <= Width And Neigh1.y <= Height Then
                                        If tOwner.Value(Neigh1.x, Neigh1.y) = 2 And tTroops.Value(Neigh1.x, Neigh1.y) > 0 Then
                                            EnemyTroopsNearbyAdd += tTroops.Value(Neigh1.x, Neigh1.y)
                                            enemyTroopsNearby += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next


                        ' EnemyAntiInfMod is the share of nearby enemy strength that survives the
                        ' attack: 300 drawn from 1200 nearby leaves 1 - 0.25 = 0.75.
                        EnemyAntiInfMod = EnemyMove(X, Y) / EnemyTroopsNearbyAdd
                        If EnemyAntiInfMod > 1 Then EnemyAntiInfMod = 1
                        EnemyAntiInfMod = 1 - EnemyAntiInfMod


                        ' The hex changes side, and half the attacking strength moves in. This is
                        ' scaled by mult1 when the old troops were below the defence value, and by
                        ' mult2 when the attack was smaller than the strength standing nearby.
                        MaxTroops = tTroops.Value(X, Y)
                        tOwner.Value(X, Y) = 2
                        tTroops.Value(X, Y) = EnemyMove(X, Y) / 2
                        DefenderTroops = EnemyMove(X, Y)
                        Dim mult1, mult2 As Single
                        mult1 = 1
                        If MaxTroops < TempActVal Then mult1 = MaxTroops / TempActVal
                        mult2 = 1
                        If DefenderTroops < EnemyTroopsNearbyAdd Then mult2 = DefenderTroops / EnemyTroopsNearbyAdd
                        tTroops.Value(X, Y) = tTroops.Value(X, Y) * mult1 * mult2
                        ' When either factor cut the new garrison, the survival share drops to
                        ' mult3 but never below the square of the winning margin. With 40 troops,
                        ' defence 200, attack 300 and 1200 nearby: mult1 0.2, mult2 0.25, garrison
                        ' 150 × 0.05 = 7.5, mult3 1 - 40 / 60 = 0.33, floor (1 - 40 / 300)^2 =
                        ' 0.75, so 0.75 is kept.
                        If mult1 < 1 Or mult2 < 1 Then
                            Dim mult3 As Single = MaxTroops / (EnemyTroopsNearbyAdd * mult1 * mult2)
                            If mult3 > 1 Then mult3 = 1
                            mult3 = 1 - mult3
                            EnemyAntiInfMod = Math.Min(EnemyAntiInfMod, mult3)
                            If mult3 < 0.3 Then TempActVal = TempActVal
                            MinEnemyMoveValue = MaxTroops / DefenderTroops
                            If MinEnemyMoveValue > 1 Then MinEnemyMoveValue = 1
                            MinEnemyMoveValue = 1 - MinEnemyMoveValue
                            MinEnemyMoveValue = MinEnemyMoveValue * MinEnemyMoveValue
                            If EnemyAntiInfMod < MinEnemyMoveValue Then
                                EnemyAntiInfMod = MinEnemyMoveValue
                            End If
                        End If


                        ' Enemy stacks within two rings, except the hex just taken, are multiplied
                        ' by the survival share. A hex reached along several paths is multiplied
                        ' once per path, so its loss compounds.
                        For i = 0 To 5
                            Neigh = ai.TempHexNeighbour(X, Y, i)
                            If Neigh.onmap And Neigh.x <= Width And Neigh.y <= Height Then
                                ' The position test leaves out the captured hex, which is now
                                ' owner 2 and holds the new garrison.
                                If tOwner.Value(Neigh.x, Neigh.y) = 2 AndAlso tTroops.Value(Neigh.x, Neigh.y) > 0 AndAlso Not (Neigh.x = X And Neigh.y = Y) Then
                                    tTroops.Value(Neigh.x, Neigh.y) = tTroops.Value(Neigh.x, Neigh.y) * EnemyAntiInfMod
                                End If
                                For u = 0 To 5
                                    Neigh1 = ai.TempHexNeighbour(Neigh.x, Neigh.y, u)
                                    If Neigh1.onmap And Neigh1.x <= Width And Neigh1.y <= Height Then
                                        If tOwner.Value(Neigh1.x, Neigh1.y) = 2 AndAlso tTroops.Value(Neigh1.x, Neigh1.y) > 0 AndAlso Not (Neigh1.x = X And Neigh1.y = Y) Then
                                            tTroops.Value(Neigh1.x, Neigh1.y) = tTroops.Value(Neigh1.x, Neigh1.y) * EnemyAntiInfMod
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' onlyUnrAiID picks the one unit whose planned move in MoveList is read; any other unit is
    ''' handled only when setCombat is set, and then at its current hex. SetMarch allows the planned
    ''' destination and entry into march mode; setCombat allows setting moveMode back to 0. Nothing
    ''' runs unless RuleVar(484) is positive.
    ''' </summary>
    Public Sub CheckMoveModes(ByVal onlyUnrAiID As Integer, ByVal SetMarch As Boolean, ByVal setCombat As Boolean)
        Dim i, u, X, Y, unr, EnemyDist, AllyDist, xx, yy As Integer
        Dim found As Boolean
        Dim EnemyGroundPower As Integer
        Dim loaded As Boolean
        If ai.game.Data.RuleVar(484) > 0 Then
            For i = 0 To front.units.counter
                unr = front.units.unr(i)
                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
                If unr > -1 Then
                    found = False
                    xx = -1
                    ' The last on-map move of the unit in MoveList wins. Its destination is turned
                    ' into theater coordinates by subtracting Left and Top.
                    For u = 0 To MoveList.Counter
                        If MoveList.Move(u).MoveTo.onmap AndAlso MoveList.Move(u).UnitAIid = ai.game.Data.UnitObj(unr).AIid And onlyUnrAiID = ai.game.Data.UnitObj(unr).AIid Then
                            found = True
                            xx = MoveList.Move(u).MoveTo.x - Me.Left
                            yy = MoveList.Move(u).MoveTo.y - Me.Top
                        End If
                    Next
                    If SetMarch = False Then xx = -1
                    Dim simulateCombatMoveOnly As Boolean = True
                    ' Without a planned move, setCombat makes the unit's own hex the destination.
                    ' simulateCombatMoveOnly False then turns off the reach penalty for the
                    ' current hex.
                    If found = False And setCombat Then
                        xx = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                        yy = ai.game.Data.UnitObj(unr).Y - Me.Top
                        simulateCombatMoveOnly = False
                        found = True
                    End If
                    ' Only units whose destination lies inside the theater are handled. GetMatrixX
                    ' maps the unit's map column into the theater, while the row is only shifted
                    ' by Top.
                    If found AndAlso yy >= 0 AndAlso yy <= Height AndAlso xx <= Width AndAlso xx >= 0 Then
                        X = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                        Y = ai.game.Data.UnitObj(unr).Y - Me.Top

                        If X >= 0 And Y >= 0 And X <= Width And Y <= Height Then

                            EnemyDist = 0
                            AllyDist = -1
                            If Not IsNothing(enemyDistance) Then

                                ' EnemyDist starts as the current hex's distance from enemy units,
                                ' and AllyDist as the destination's.
                                EnemyDist = enemyUnitDistance.Value(X, Y)
                                If xx > -1 Then
                                    AllyDist = enemyUnitDistance.Value(xx, yy)
                                End If
                            End If
                            ' Moving away raises the effective distance: a destination 4 or more
                            ' farther from the enemy adds 2, and one 2 or 3 farther adds 1.
                            If AllyDist >= EnemyDist + 4 Then
                                EnemyDist += 2
                            ElseIf AllyDist >= EnemyDist + 2 Then
                                EnemyDist += 1
                            End If
                            If Not IsNothing(TroopsReach) Then

                                ' TroopsReach below 1 adds 2 for the current hex and 2 for the
                                ' destination. Standing next to an enemy then overrides all of
                                ' this with 1.
                                If simulateCombatMoveOnly And TroopsReach.Value(X, Y) < 1 Then EnemyDist += 2
                                If xx > -1 AndAlso TroopsReach.Value(xx, yy) < 1 Then EnemyDist += 2
                            End If
                            If enemyUnitDistance.Value(X, Y) = 1 Then EnemyDist = 1
                            ' Strong offensive fronts in zone types 1 or 3 treat the unit as
                            ' farther from danger, so it marches more readily.
                            If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso (ai.VAR_ZONES_TYPE = 1 Or ai.VAR_ZONES_TYPE = 3) Then
                                If front.AverageStrength >= 4 Then
                                    EnemyGroundPower = ai.game.Data.UnitObj(unr).TempUnitPower
                                    ' Each top-unit flag under a top operation multiplies the
                                    ' unit's power by 1.5, so with both flags the factor is 2.25.
                                    If front.TopOperation AndAlso DrawMod.TGame.Data.UnitObj(unr).TempTopUnitAbsolute Then EnemyGroundPower = EnemyGroundPower * 1.5
                                    If front.TopOperation AndAlso DrawMod.TGame.Data.UnitObj(unr).TempTopUnit Then EnemyGroundPower = EnemyGroundPower * 1.5
                                    ' loaded stays True only when EnemyUnitCounter is 0 or more
                                    ' and EnemyPressure exists; otherwise the fixed table in the
                                    ' Else branch is used.
                                    loaded = True

                                    If EnemyUnitCounter < 0 Then
                                        loaded = False

                                    End If
                                    If IsNothing(EnemyPressure) And EnemyUnitCounter > -1 Then
                                        loaded = False

                                    End If
                                    If loaded Then
                                        ' A higher AverageStrength and a larger UnitCountRatio add
                                        ' more, and so does a lower EnemyPressure at the
                                        ' destination compared with the unit's power. At strength
                                        ' 4.66 and ratio 2, power 400 with pressure 80 is below
                                        ' 400 / 4 = 100 and adds 4.
                                        If front.AverageStrength >= 4.66 Then
                                            If front.UnitCountRatio >= 2 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 4
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 3
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 2 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 1 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 3
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 2 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 1 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 0.75 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 1
                                                End If
                                            End If
                                        ElseIf front.AverageStrength >= 4.33 Then
                                            If front.UnitCountRatio >= 2 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 6 Then
                                                    EnemyDist += 3
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 2 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 6 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 1
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 1 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 6 Then
                                                    EnemyDist += 1
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 1
                                                End If
                                            End If
                                        ElseIf front.AverageStrength >= 4.0 Then
                                            If front.UnitCountRatio >= 2 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 10 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 6 Then
                                                    EnemyDist += 2
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 1
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 3 Then
                                                    EnemyDist += 1
                                                End If
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                If EnemyPressure.Value(xx, yy) < EnemyGroundPower / 10 Then
                                                    EnemyDist += 1
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 6 Then
                                                    EnemyDist += 1
                                                ElseIf EnemyPressure.Value(xx, yy) < EnemyGroundPower / 4 Then
                                                    EnemyDist += 1
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Without pressure data, the same bands of strength and
                                        ' ratio add a fixed 1 to 4.
                                        If front.AverageStrength >= 4.66 Then
                                            If front.UnitCountRatio >= 2 Then
                                                EnemyDist += 4
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                EnemyDist += 3
                                            ElseIf front.UnitCountRatio >= 1 Then
                                                EnemyDist += 2
                                            ElseIf front.UnitCountRatio >= 0.75 Then
                                                EnemyDist += 1
                                            End If
                                        ElseIf front.AverageStrength >= 4.33 Then
                                            If front.UnitCountRatio >= 2 Then
                                                EnemyDist += 3
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                EnemyDist += 2
                                            ElseIf front.UnitCountRatio >= 1 Then
                                                EnemyDist += 1
                                            End If
                                        ElseIf front.AverageStrength >= 4.0 Then
                                            If front.UnitCountRatio >= 2 Then
                                                EnemyDist += 2
                                            ElseIf front.UnitCountRatio >= 1.5 Then
                                                EnemyDist += 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Units with TempCategory 2 have distances above 1 halved. The Integer
                            ' assignment rounds half to even, so 3 becomes 2 and 5 also becomes 2.
                            If ai.game.Data.UnitObj(unr).TempCategory = 2 AndAlso EnemyDist > 1 Then
                                EnemyDist = EnemyDist / 2
                            End If
                            ' A unit that has not moved goes to march mode when EnemyDist is over
                            ' 3, or when it is on a type-1 front with no enemy power.
                            If DrawMod.TGame.Data.UnitObj(unr).DidMove = False Then
                                If DrawMod.TGame.Data.UnitObj(unr).moveMode < 1 Then
                                    If ai.frontMatrix.Value(ai.game.Data.UnitObj(unr).X, ai.game.Data.UnitObj(unr).Y) <> front.FrontID OrElse EnemyDist < 1 OrElse EnemyDist > 3 OrElse (front.FrontType = 1 And front.enemyPower = 0) Then
                                        If EnemyDist > 3 OrElse (front.FrontType = 1 And front.enemyPower = 0) Then
                                            If SetMarch Then DrawMod.TGame.ProcessingObj.GoToMarchMode(unr)
                                        End If
                                    End If
                                ElseIf DrawMod.TGame.Data.UnitObj(unr).moveMode = 1 Then
                                    ' A unit in march mode (moveMode 1) returns to 0 when
                                    ' EnemyDist is below 4, or when both FrontArea and frontMatrix
                                    ' place it on this front. On a type-1 front with no enemy
                                    ' power it stays in march mode.
                                    If Not (front.FrontType = 1 And front.enemyPower = 0) Then
                                        If FrontArea.Value(X, Y) = front.FrontID And EnemyDist < 4 Then
                                            If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                        Else
                                            If FrontArea.Value(X, Y) = front.FrontID And ai.frontMatrix.Value(ai.game.Data.UnitObj(unr).X, ai.game.Data.UnitObj(unr).Y) = front.FrontID Then
                                                If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                            Else
                                                If EnemyDist < 4 Then
                                                    If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' After moving, the threshold for march mode rises to over 4, and
                                ' the type-1 exception no longer applies.
                                If DrawMod.TGame.Data.UnitObj(unr).moveMode < 1 Then
                                    If EnemyDist > 4 Then
                                        If SetMarch Then DrawMod.TGame.ProcessingObj.GoToMarchMode(unr)
                                    End If
                                ElseIf DrawMod.TGame.Data.UnitObj(unr).moveMode = 1 Then
                                    If Not (front.FrontType = 1 And front.enemyPower = 0) Then
                                        If FrontArea.Value(X, Y) = front.FrontID And EnemyDist < 4 Then
                                            If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                        Else
                                            If FrontArea.Value(X, Y) = front.FrontID And ai.frontMatrix.Value(ai.game.Data.UnitObj(unr).X, ai.game.Data.UnitObj(unr).Y) = front.FrontID Then
                                                If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                            Else
                                                If EnemyDist < 4 Then
                                                    If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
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
            ' Artillery follows the same steps, but with enemyDistance instead of
            ' enemyUnitDistance, no reach or offensive adjustments, and only for units of the side
            ' whose turn it is.
            For i = 0 To front.artUnits.counter
                unr = front.artUnits.unr(i)
                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i))
                If unr > -1 Then
                    found = False
                    xx = -1
                    For u = 0 To MoveList.Counter
                        If MoveList.Move(u).MoveTo.onmap AndAlso MoveList.Move(u).UnitAIid = ai.game.Data.UnitObj(unr).AIid And onlyUnrAiID = ai.game.Data.UnitObj(unr).AIid Then
                            found = True
                            xx = MoveList.Move(u).MoveTo.x - Me.Left
                            yy = MoveList.Move(u).MoveTo.y - Me.Top
                        End If
                    Next
                    If SetMarch = False Then xx = -1
                    If found = False And setCombat Then
                        xx = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                        yy = ai.game.Data.UnitObj(unr).Y - Me.Top
                        found = True
                    End If
                    If found AndAlso yy >= 0 AndAlso yy <= Height AndAlso xx <= Width AndAlso ai.game.Data.UnitObj(unr).Regime = ai.game.Data.Turn Then
                        X = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                        Y = ai.game.Data.UnitObj(unr).Y - Me.Top

                        If X >= 0 And Y >= 0 And X <= Width And Y <= Height Then

                            EnemyDist = 0
                            AllyDist = -1
                            If Not IsNothing(enemyDistance) Then

                                EnemyDist = enemyDistance.Value(X, Y)
                                If xx > -1 Then
                                    AllyDist = enemyDistance.Value(xx, yy)
                                End If
                            End If
                            ' The two checks run in order against the updated EnemyDist. From 2
                            ' with AllyDist 8, 8 > 4 gives 3, then 8 > 7 gives 4; with AllyDist 7
                            ' it stops at 3.
                            If AllyDist > EnemyDist + 2 Then
                                EnemyDist += 1
                            End If
                            If AllyDist > EnemyDist + 4 Then
                                EnemyDist += 1
                            End If
                            If enemyUnitDistance.Value(X, Y) = 1 Then EnemyDist = 1
                            ' On a type-1 front when marching is not allowed, artillery is treated
                            ' as adjacent to the enemy.
                            If front.FrontType = 1 And Not SetMarch Then EnemyDist = 1
                            If DrawMod.TGame.Data.UnitObj(unr).DidMove = False Then
                                ' Unmoved artillery still in mode 0 goes to march mode only when
                                ' EnemyDist is over 3.
                                If DrawMod.TGame.Data.UnitObj(unr).moveMode < 1 Then
                                    If ai.frontMatrix.Value(ai.game.Data.UnitObj(unr).X, ai.game.Data.UnitObj(unr).Y) <> front.FrontID OrElse EnemyDist < 1 OrElse EnemyDist > 3 Then
                                        If EnemyDist > 3 Then
                                            If SetMarch Then DrawMod.TGame.ProcessingObj.GoToMarchMode(unr)
                                        End If
                                    End If
                                ElseIf DrawMod.TGame.Data.UnitObj(unr).moveMode = 1 Then
                                    If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                End If
                            Else
                                ' Artillery that has moved never enters march mode, and artillery
                                ' in march mode returns to 0 whenever setCombat is set.
                                If DrawMod.TGame.Data.UnitObj(unr).moveMode = 1 Then
                                    If setCombat Then ai.game.Data.UnitObj(unr).moveMode = 0
                                End If

                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

End Class
