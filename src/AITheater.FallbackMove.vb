' Scores hexes and units for one front of a theater AI, and produces at most one fallback move per
' call. The functions read per-hex matrices such as Owner, troopsstrength, enemyPressureFull,
' enemyUnitDistance, BaseEnemyMoveLimit, the bottleneck matrices and the supply matrices. These
' matrices use theater-local coordinates: matrix x maps to map x through GetRealX or x + Left, and
' matrix y maps through y + Top. EvacuateHex feeds HexDefendImportance, and both read the shared
' front, so front and the matrices must describe the same front before any call. SetFallbackMove
' writes its result into the shared MoveList, Score, triedX and triedY.
Option Strict Off
Option Explicit On
Imports WindowsApplication1.AITheater
Partial Public Class AITheater

    ''' <summary>Checks if unit is only unit on hex, to exclude stacking penalty for rally</summary>
    ''' <param name="unr">The unit to check for</param>
    ''' <param name="front">The front to check units within</param>
    ''' <returns>True or false</returns>
    Public Function IsLastUnit(ByVal unr As Integer, ByVal front As AIFront) As Boolean
        ' d counts the front units that stand on the same hex as unr. When unr belongs to the
        ' front it is counted too, so a lone unit yields 1.
        Dim i, d, n As Integer
        Dim n1 As Integer
        ' front.units.counter is used as the last valid index, so the loop visits counter + 1
        ' entries.
        For i = 0 To front.units.counter 'Loop though all frontunits
            ' An AI id that resolves to -1 has no unit and is skipped.
            n1 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i)) 'Find unit that is present in front
            If n1 > -1 Then
                If ai.game.Data.UnitObj(n1).X = ai.game.Data.UnitObj(unr).X And ai.game.Data.UnitObj(n1).Y = ai.game.Data.UnitObj(unr).Y Then 'Is on same position
                    d += 1 'Increase counter
                End If
            End If
        Next i
        ' d is 0 when unr is not in the front and no front unit shares its hex, and that also
        ' returns True. Example: unr plus one other front unit on the hex gives d = 2 and False.
        If d <= 1 Then Return True Else Return False 'Return true if only one unit on hex
    End Function

    ''' <summary>Calculates the share of the unit's power that can fire at the given distance</summary>
    ''' <param name="unr">The unit to check for</param>
    ''' <param name="dist">The distance to check for</param>
    ''' <returns>Ratio between 0 and 1</returns>
    Public Function GetUnitDirectRangeModifier(ByVal unr As Integer, ByVal dist As Integer) As Single 'Only regards current situation
        ' Troops sums the power of subformations able to fire at dist, and TroopsBase sums the
        ' power of all of them. Both weight each subformation's quantity by its type's PowerPts.
        Dim i, j, d, Troops, TroopsBase As Integer
        Troops = 0
        TroopsBase = 0
        d = 0
        Dim n As Integer
        ' SFCount is used as the last index of SFList.
        For i = 0 To ai.game.Data.UnitObj(unr).SFCount 'Loop though all subformations of the unit
            j = ai.game.Data.UnitObj(unr).SFList(i) 'Find subformation of the unit
            n = ai.game.Data.SFObj(j).Type
            TroopsBase += ai.game.Data.SFObj(j).Qty * ai.game.Data.SFTypeObj(n).PowerPts
            ' A subformation counts if its direct range reaches dist. At distance 1, any type with
            ' an ArtRange of at least 1 also counts, so adjacent combat includes artillery.
            If ai.game.Data.SFTypeObj(n).directRange >= dist Or (dist = 1 And ai.game.Data.SFTypeObj(n).ArtRange >= 1) Then
                Troops += ai.game.Data.SFObj(j).Qty * ai.game.Data.SFTypeObj(n).PowerPts
            End If
        Next i
        ' The Troops > 0 test also guards the division, since Troops > 0 implies TroopsBase > 0.
        ' Example: 10 men of 2 points with direct range 1 and 5 men of 4 points with range 0 give
        ' 20 / 40 = 0.5 at distance 1, and 0 at distance 2.
        If Troops > 0 Then GetUnitDirectRangeModifier = Troops / TroopsBase Else GetUnitDirectRangeModifier = 0
        Return GetUnitDirectRangeModifier
    End Function

    ''' <summary>Checks if an own hex is so surrounded by enemy hexes that it should be evacuated</summary>
    ''' <param name="x">The x value of the hex within the front</param>
    ''' <param name="y">The y value of the hex within the front</param>
    ''' <returns>True if the hex should be evacuated</returns>
    Public Function EvacuateHex(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Owner value 1 marks an own hex and 2 an enemy hex; any other value counts as neither.
        Dim FriendlyHexCounter As Integer
        Dim EnemyHexCounter As Integer
        Dim EnemyHexBadCounter As Integer
        Dim FriendlyHexBadCounter As Integer
        Dim hex As Coordinate
        Dim hexnext As Coordinate
        Dim i, k As Integer
        EnemyHexCounter = 0
        FriendlyHexCounter = 0
        FriendlyHexBadCounter = 0
        ' A hex not owned by this side leaves every counter at 0, so none of the tests below can
        ' pass and False is returned.
        If Owner.Value(x, y) <> 1 Then 'Not evacuate if not own hex
            EnemyHexCounter = 0
        Else
            ' Neighbours beyond Width or Height are ignored, so hexes at the edge of the theater
            ' have fewer than six counted sides.
            For i = 0 To 5 'Check neighbour hex of hex in question
                hex = ai.TempHexNeighbour(x, y, i)
                If hex.onmap And hex.x <= Width And hex.y <= Height Then 'Is onmap
                    If Owner.Value(hex.x, hex.y) = 2 Then EnemyHexCounter = EnemyHexCounter + 1 'Is enemy hex
                    If Owner.Value(hex.x, hex.y) = 1 Then 'Is own hex
                        ' The second ring is weighed around each own neighbour, skipping only that
                        ' neighbour itself. The hex in question is part of this ring and counts as
                        ' own. An own hex adds 1 to FriendlyHexCounter and 2 to
                        ' FriendlyHexBadCounter, an enemy hex adds 2 to the bad counter only, and
                        ' any other hex adds 1.
                        For k = 0 To 5 'Add bonus for each neighbour hexes
                            hexnext = ai.TempHexNeighbour(hex.x, hex.y, k)
                            If hexnext.onmap And Not (hexnext.x = hex.x And hexnext.y = hex.y) And hexnext.x <= Width And hexnext.y <= Height Then 'Is onmap
                                If Owner.Value(hexnext.x, hexnext.y) = 2 Then
                                    FriendlyHexBadCounter += 2
                                ElseIf Owner.Value(hexnext.x, hexnext.y) = 1 Then
                                    FriendlyHexBadCounter += 2
                                    FriendlyHexCounter += 1
                                Else
                                    FriendlyHexBadCounter += 1
                                End If
                            End If
                        Next k
                    End If
                End If
            Next i
        End If
        ' The rules get stricter as fewer enemy sides surround the hex. Five enemy sides evacuate
        ' unless the front is offensive with UnitCountRatio of at least 0.9. Four sides need a
        ' ratio below 0.57, and three sides need one below 0.2.
        If EnemyHexCounter >= 5 And (front.Stance <> DC2Enumerations.FrontStance.Offensive Or front.UnitCountRatio < 0.9) Then
            Return True
        End If
        If EnemyHexCounter >= 4 And front.UnitCountRatio < 0.57 Then
            Return True
        End If
        If EnemyHexCounter >= 3 And front.UnitCountRatio < 0.2 Then
            Return True
        End If
        ' FriendlyHexCounter > 0 means at least one own second-ring hex also added 2 to
        ' FriendlyHexBadCounter, so the division below never divides by zero.
        If FriendlyHexCounter > 0 And EnemyHexCounter >= 3 Then
            Dim f As Single
            ' Example: a second ring of 2 own, 3 enemy and 1 neutral hex gives 2 / (4 + 6 + 1) ≈
            ' 0.18, so the hex is evacuated whatever the stance.
            f = FriendlyHexCounter / FriendlyHexBadCounter
            ' A ratio up to 0.25 evacuates in any stance. Up to 0.5 it evacuates only on
            ' non-offensive fronts. Up to 0.75 it evacuates only when the front is neither
            ' offensive nor defensive.
            If f <= 0.25 Then
                Return True
            Else
                If f <= 0.5 Then
                    If front.Stance <> DC2Enumerations.FrontStance.Offensive Then Return True
                ElseIf f <= 0.75 Then
                    If front.Stance <> DC2Enumerations.FrontStance.Offensive And front.Stance <> DC2Enumerations.FrontStance.Defensive Then Return True
                End If
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Rates how well the hex at matrix (x, y) is held. Own strength is divided by adjusted enemy
    ''' pressure and expressed as a percentage, then shaped by bottlenecks, distance to the enemy
    ''' and enemy move limits. withUnit adds a unit's TempUnitPower and withoutUnit removes 110% of
    ''' one. The other two arguments add or subtract raw strength, so a caller can rate a hex as if
    ''' a planned move had already happened.
    ''' </summary>
    Public Function HexDefendedScore(ByVal x As Integer, ByVal y As Integer, ByVal withUnit As Integer, ByVal withoutUnit As Integer, ByVal otherForcesMovedOut As Integer, ByVal otherForcesMovedIn As Integer, ByVal emphasisOnDistance As Boolean) As Integer
        'NOT X Y MATRIXES ():=HEX
        'WithUnit and withoutUnit is the unit to not count, protector or protected unit 
        'otherForcesMovedOut is soft units that have moved away these needs to be subtracted, for hard units withoutunit can be used instead
        'otherForcesMovedIn is soft units that have moved in these needs to be added, if withoutunit represents a hard unit that has been in the hex otherForcesMovedIn also represents that hard unit
        Dim movepoints As Integer
        Dim TroopsPer, EnemyPer, HexRating As Integer
        Dim result As Integer
        Dim myTroops(,), myEnemy(,), TempUnitNumeric As Integer
        Dim unitnr As Integer
        Dim i, j As Integer
        HexRating = 0
        If front.FrontID = 101 Then
            HexRating = HexRating
        End If
        If withUnit > -1 Or withoutUnit > -1 Or otherForcesMovedOut > 0 Or True Then
            ' myEnemy refers to the full enemy pressure matrix, and the hex's own pressure is the
            ' starting threat.
            myEnemy = enemyPressureFull.Value
            Dim myEnemyTransformed As Integer = myEnemy(x, y)
            Dim isOpenHex As Boolean = False
            ' A hex counts as open when it has VP, a landscape with FuzzyOwnerAssured, a bridge or
            ' at least three roads. An open hex has its enemy pressure counted twice below.
            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP > 0 Then isOpenHex = True Else If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then isOpenHex = True Else If ai.game.HandyFunctionsObj.HasHexBridge(x + Left, y + Top, 0) Then isOpenHex = True Else If ai.game.HandyFunctionsObj.HexRoadCount(x + Left, y + Top, 0) >= 3 Then isOpenHex = True
            ' A value of 2 in riverLineSegment cancels openness. A supply base or supply source
            ' location, checked next, makes the hex open again.
            If Not IsNothing(riverLineSegment) Then If riverLineSegment.Value(x, y) = 2 Then isOpenHex = False 'If Hex is owned and on the G-side adjecent to river then is does not count as an open hex
            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2 > -1 Then
                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2).Type).isSupplyBase Then isOpenHex = True
                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2).Type).isSupplySource Then isOpenHex = True
            End If
            If isOpenHex Then myEnemyTransformed += myEnemy(x, y)
            If EnemyUnitCounter > -1 Then
                ' Enemy pressure is scaled by the enemy move limit on the hex. A limit below 1
                ' removes the pressure, below 5 keeps limit/100 of it, below 10 keeps limit/40 and
                ' below 20 keeps limit/20; a limit of 20 or more leaves it whole. Example:
                ' pressure 60 on an open hex becomes 120, and a limit of 8 leaves 120 * 8 / 40 =
                ' 24.
                If BaseEnemyMoveLimit.Value(x, y) < 1 Then myEnemyTransformed = 0 Else If BaseEnemyMoveLimit.Value(x, y) < 5 Then myEnemyTransformed = myEnemyTransformed * BaseEnemyMoveLimit.Value(x, y) / 100 Else If BaseEnemyMoveLimit.Value(x, y) < 10 Then myEnemyTransformed = myEnemyTransformed * BaseEnemyMoveLimit.Value(x, y) / 40 Else If BaseEnemyMoveLimit.Value(x, y) < 20 Then myEnemyTransformed = myEnemyTransformed * BaseEnemyMoveLimit.Value(x, y) / 20
            End If
            myTroops = troopsstrength.Value
            result = myTroops(x, y)
            ' withUnit's power is counted as if that unit already stood in the hex.
            If withUnit > -1 Then result = result + ai.game.Data.UnitObj(withUnit).TempUnitPower 'Added own amy unit that may be able to move there in case of a battle
            ' Taking away 110% of the unit's power makes removing a unit cost slightly more than
            ' its raw strength. CInt rounds the result to whole points.
            If withoutUnit > -1 Then result = result - CInt(ai.game.Data.UnitObj(withoutUnit).TempUnitPower * 1.1)
            result = result - otherForcesMovedOut 'Prevents units hanging out on map
            result = result + otherForcesMovedIn

            ' Both sides are clamped at 0, so the ratios below never turn negative.
            If result < 0 Then result = 0
            If myEnemyTransformed < 0 Then myEnemyTransformed = 0
            ' Offensive fronts double their own strength. Hexes with 5 or more VP then get less
            ' credit for it (0.66, or 0.4 from 10 VP), so they need more troops to rate as well
            ' held.
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then result = result * 2
            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 10 Then result = result * 0.4 Else If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 5 Then result = result * 0.66
            movepoints = 999
            ' movepoints is own strength as a percentage of the threat, and it stays 999 when
            ' there is no threat. Example: result 50 against a threat of 24 gives about 208.
            If myEnemyTransformed > 0 Then movepoints = result / Math.Max(1, myEnemyTransformed) * 100

            TroopsPer = 999
            ' TroopsPer starts at 125 per hex of distance to the nearest enemy unit. It stays 999
            ' when that distance is 0 or negative.
            If enemyUnitDistance.Value(x, y) > 0 Then
                TroopsPer = 999
                TroopsPer = 125 * enemyUnitDistance.Value(x, y)
                Dim p, a, c, dist As Integer
                Dim hx As Coordinate
                c = 9999
                ' c becomes the weakest troops-to-pressure percentage among the adjacent hexes.
                ' Neighbours outside the troop matrix, or with no enemy pressure, are skipped.
                For p = 1 To 6 'Improve defense score based upon the hex the hex shares a side with where the enemy can attack
                    hx = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, p)
                    If hx.onmap And hx.x < troopsstrength.Width And hx.y < troopsstrength.Height Then
                        a = myTroops(hx.x, hx.y)
                        dist = enemyPressureFull.Value(hx.x, hx.y)
                        If dist > 0 Then
                            i = (a / Math.Max(1, dist)) * 100
                            If i < c Then c = i
                        End If
                    End If
                Next p
                ' A weaker neighbour pulls TroopsPer halfway toward its own value. Example:
                ' distance 2 gives 250, and a neighbour at 100 gives (100 + 250) / 2 = 175. An
                ' offensive front then gets 175 * 2 + 75 = 425.
                If c < TroopsPer Then TroopsPer = Math.Round((c + TroopsPer) / 2)
                If front.Stance = DC2Enumerations.FrontStance.Offensive Then TroopsPer = (TroopsPer * 2) + 75
            End If

            ' TroopsPer is capped at movepoints, the hex's own strength ratio.
            If TroopsPer > movepoints Then TroopsPer = movepoints

            ' With this option, every neighbour owned by another regime (and not -1) is flagged in
            ' counters. When GetConcentricBonus returns more than 1, it divides TroopsPer, so
            ' hexes with foreign neighbours rate lower.
            If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then
                Dim k As Integer
                Dim hexnext As Coordinate
                Dim counters As New Neighbours
                For k = 0 To 5
                    hexnext = ai.TempHexNeighbour(GetRealX(x), y + Top, k)
                    If hexnext.onmap Then
                        If ai.game.Data.MapObj(0).HexObj(hexnext.x, hexnext.y).Regime <> ai.game.Data.Turn Then
                            If ai.game.Data.MapObj(0).HexObj(hexnext.x, hexnext.y).Regime <> -1 Then counters.data(k) = 1
                        End If
                    End If
                Next k
                Dim Test As Single
                Test = ai.game.HandyFunctionsObj.GetConcentricBonus(counters, False, True)
                If Test > 1 Then
                    If Test >= 1.6 Then Test = Test
                    TroopsPer = TroopsPer / Test
                End If
            End If

            HexRating = HexRating + TroopsPer
            HexRating = HexRating + 100

            ' Only ratings below 800 are reduced by bottlenecks. EnemyPer is the largest
            ' percentage any one cut may remove. It is 50 by default and scales down linearly when
            ' enemy pressure is under 33; pressure 11 gives 50 * 11 / 33 ≈ 17.
            If HexRating < 800 Then
                EnemyPer = 50
                If enemyPressureFull.Value(x, y) < 33 Then EnemyPer = EnemyPer * enemyPressureFull.Value(x, y) / 33
                If Not IsNothing(BaseEnemyMoveLimit) And EnemyUnitCounter > -1 Then
                    ' Low enemy move limits shrink EnemyPer further. On an offensive front with a
                    ' limit below 5, it keeps 10% plus 90% scaled by limit/50. Otherwise, with a
                    ' limit below 20, it keeps 50% plus 50% scaled by limit/20. When TroopsPer is
                    ' below 2, EnemyPer is raised to the move limit on offensive fronts, or to 100
                    ' elsewhere if the enemy can reach the hex at all.
                    If BaseEnemyMoveLimit.Value(x, y) < 5 And front.Stance = DC2Enumerations.FrontStance.Offensive Then EnemyPer = CInt(EnemyPer * 0.9 * BaseEnemyMoveLimit.Value(x, y) / 50) + CInt(EnemyPer * 0.1) Else If BaseEnemyMoveLimit.Value(x, y) < 20 Then EnemyPer = CInt(EnemyPer * 0.5 * BaseEnemyMoveLimit.Value(x, y) / 20) + CInt(EnemyPer * 0.5)
                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        If TroopsPer < 2 And BaseEnemyMoveLimit.Value(x, y) > EnemyPer Then EnemyPer = BaseEnemyMoveLimit.Value(x, y)
                    ElseIf TroopsPer < 2 And BaseEnemyMoveLimit.Value(x, y) > 0 And EnemyPer < 100 Then
                        EnemyPer = 100
                    End If
                End If

                ' Each cut removes min(EnemyPer, bottleneck) percent of the current rating.
                ' Example: a rating of 300 with EnemyPer 50 and an own-front bottleneck of 20
                ' gives 240. A second bottleneck of 30 then gives 240 - 72 = 168.
                HexRating = HexRating - CInt(HexRating * Math.Min(EnemyPer, FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
                HexRating = HexRating - CInt(HexRating * Math.Min(EnemyPer, FriendlyBottleneck.Value(x, y)) / 100)
                ' Hexes with a location take three more cuts. Each cut is based on min(EnemyPer,
                ' HexRating) rather than the full rating, so with EnemyPer 50 each removes at most
                ' 25 points.
                If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location > -1 Then
                    HexRating = HexRating - CInt(Math.Min(EnemyPer, HexRating) * Math.Min(EnemyPer, FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
                    HexRating = HexRating - CInt(Math.Min(EnemyPer, HexRating) * Math.Min(EnemyPer, FriendlyBottleneck.Value(x, y)) / 100)
                    HexRating = HexRating - CInt(Math.Min(EnemyPer, HexRating) * Math.Min(EnemyPer, FriendlyBottleneck.Value(x, y)) / 100)
                End If
            End If

        Else 'Fallback hexes
            If FrontArea.Value(x, y) = front.FrontID Then
                If ForceRatio.Value(x, y) > 0 Then
                    HexRating += ForceRatio.Value(x, y)
                Else
                    If Owner.Value(x, y) = 2 Then
                        HexRating += 0
                    Else
                        HexRating += 999
                    End If
                End If

            Else
                HexRating = HexRating + 9999
            End If
        End If
        ' On offensive fronts, a third of the Advance value is subtracted.
        If front.Stance = DC2Enumerations.FrontStance.Offensive And Advance.Value(x, y) > 0 Then
            HexRating -= CInt(Advance.Value(x, y) / 3)
        End If
        ' Distance to the nearest enemy multiplies the rating, with the distance capped at 9. With
        ' emphasisOnDistance the factor is the distance itself, otherwise its square root.
        ' Example: distance 4 multiplies by 4, or by 2.
        If emphasisOnDistance And (enemyUnitDistance.Value(x, y) > 1) Then
            HexRating = HexRating * Math.Min(9, Math.Max(1, enemyUnitDistance.Value(x, y)))
        Else
            If enemyUnitDistance.Value(x, y) > 1 Then HexRating = HexRating * Math.Sqrt(Math.Min(9, Math.Max(1, enemyUnitDistance.Value(x, y))))
        End If
        ' When enemy units are known, a hex with a ratio above 1 is scaled by (200 - move limit) /
        ' 100. A limit of 0 doubles it, 100 keeps it, and higher limits shrink it. A weak hex is
        ' doubled only where the enemy cannot move at all.
        If EnemyUnitCounter > -1 Then
            If TroopsPer > 1 Then
                HexRating = HexRating * (200 - BaseEnemyMoveLimit.Value(x, y)) / 100
            Else
                If BaseEnemyMoveLimit.Value(x, y) < 1 Then
                    HexRating = HexRating * 2
                End If
            End If
        End If

        Return HexRating
    End Function

    ''' <summary>
    ''' Builds a priority for holding the hex from bottlenecks, evacuation risk, VP, rivers, retreat
    ''' distance, supply locations, roads and enemy distance. It then scales the sum by enemy
    ''' pressure and enemy reach; a larger value means the hex is more worth holding.
    ''' </summary>
    Public Function HexDefendImportance(ByVal x As Integer, ByVal y As Integer) As Integer 'Scoring of Hexes where to defend front % forces
        Dim HexValue, tempScore As Integer
        Dim WaterCount, RoadCount, lowestAPCost As Integer
        Dim BeachEdge, riverEdge As Boolean
        Dim i, j As Integer
        Dim shortest As Integer
        Dim close As Integer
        i = 0
        ' Both bottleneck terms follow the same steps: doubled, plus 15, clamped at 0, scaled by
        ' stance, then divided by enemy distance. Example: a bottleneck of 10 gives 35, a
        ' defensive front cuts it to 7, and distance 3 leaves 2 because HexValue is an Integer.
        HexValue = FriendlyBottleneck.Value(x, y) * 2 'How many units that can't be move out because of enemy presence
        HexValue = HexValue + 15 'Base value to make sure that VN hexes gets a positive value even if they are isolated
        If HexValue < 0 Then HexValue = 0
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then HexValue = HexValue * 0.1 'Lower weightage of holding hexes in offense
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then HexValue = HexValue * 0.2 'Lower weightage of holding hexes in offense
        HexValue = HexValue * 1 'Base defense importantance per hex
        If enemyUnitDistance.Value(x, y) >= 1 Then
            HexValue = HexValue / Math.Max(1, enemyUnitDistance.Value(x, y)) 'How far away hex is from enemy
        End If
        i += HexValue
        'Moving backwards
        HexValue = FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) * 2 'Same as enemy blocks hex, except this takes all units into account, including reinforcemenst, also gives a countereffect, important for rear units
        HexValue += 15 'Base value to make sure that VN hexes gets a positive value even if they are isolated
        If HexValue < 0 Then HexValue = 0
        HexValue = HexValue * 1 'Base defense importantance per hex
        If front.Stance = DC2Enumerations.FrontStance.Offensive Then HexValue = HexValue * 0.5
        ' When an enemy distance is known, this term is divided by at least 2, so even an adjacent
        ' hex gets at most half of it.
        If enemyUnitDistance.Value(x, y) >= 1 Then
            HexValue = HexValue / Math.Max(2, enemyUnitDistance.Value(x, y)) 'How far away hex is from enemy
        End If
        i += HexValue
        ' A hex that EvacuateHex flags loses 150 on offensive fronts and 250 otherwise.
        If EvacuateHex(x, y) Then If front.Stance = DC2Enumerations.FrontStance.Offensive Then i -= 150 Else i -= 250 'Hex is bad for movement
        ' A hex outside both this front's area and its attack area loses 200.
        If FrontArea.Value(x, y) <> front.FrontID And FrontAreaForAttack.Value(x, y) <> front.FrontID Then i -= 200 'Only for movement into enemy
        If 0 = 0 Then
            ' The VP matrix value, optionally scaled by custom rules, counts a quarter on
            ' offensive fronts and in full otherwise. The hex's own VP is weighted by 1 or 3, plus
            ' a tenth of the front's average VP score percent. Example: 4 VP with an average of 20
            ' adds 4 * 3 = 12 on offensive fronts and 4 * 5 = 20 otherwise.
            tempScore = vpMatrix.Value(x, y)
            If ai.CustomCalls.HasCustumCalls() Then
                tempScore = tempScore * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(GetRealX(x), y + Top)
            End If
            If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                tempScore = tempScore / 4
                i += tempScore
                i += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(1 + (front.vpScoreAveragePercent / 10)) 'Try to get units to go forward if there is something left to conquer Fallback VP is shown in vpscore
            Else
                i += tempScore
                i += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(3 + (front.vpScoreAveragePercent / 10)) 'Ratio between defending and fallback hexes is vp*3

            End If
            If front.Stance = DC2Enumerations.FrontStance.Defensive Then If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Then i += 50
        End If
        ' On defensive fronts, enemy distance is compared across each river side of the hex. If
        ' this hex is farther from the enemy than the neighbour, two thirds of the river's defense
        ' bonus is added; if it is nearer, one third is subtracted. A retreatBackup of 25 here
        ' against 999 or more across the river also earns the bonus, and equal distances change
        ' nothing.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then 'Common river defense, AVERAGES
            For j = 0 To 5
                If ai.map.HexObj(GetRealX(x), y + Top).RiverType(j) > -1 Then
                    Dim neighbor As Coordinate
                    ' HexNeighbour takes directions 1 to 6, while RiverType is indexed 0 to 5,
                    ' hence j + 1.
                    neighbor = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), y + Top, 0, j + 1)
                    If neighbor.onmap And neighbor.x >= 0 And neighbor.y >= 0 Then 'Is onmap
                        ' The neighbour must convert to matrix coordinates inside the theater, and
                        ' both enemy distances must be non-negative, before any river bonus
                        ' applies.
                        If GetMatrixX(neighbor.x) <= Width And neighbor.y - Top <= Height Then
                            If neighbor.y - Top > 0 And neighbor.x - Left > 0 Then
                                If enemyUnitDistance.Value(x, y) >= 0 And enemyUnitDistance.Value(GetMatrixX(neighbor.x), neighbor.y - Top) >= 0 Then
                                    If enemyUnitDistance.Value(x, y) > enemyUnitDistance.Value(GetMatrixX(neighbor.x), neighbor.y - Top) Or (retreatBackup.Value(x, y) = 25 And retreatBackup.Value(GetMatrixX(neighbor.x), neighbor.y - Top) >= 999) Then
                                        i += CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(j)).TempDefenseBonus / 1.5)
                                    Else
                                        If enemyUnitDistance.Value(x, y) < enemyUnitDistance.Value(GetMatrixX(neighbor.x), neighbor.y - Top) Then
                                            i -= CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(j)).TempDefenseBonus / 3)
                                        End If
                                    End If 'Add river defence on attacking side
                                End If
                            End If
                        End If
                    End If
                End If
            Next j
        End If

        ' Short retreat distances add 75, 50 or 25 (up to 25, 50 or 75). Long ones subtract 25, 50
        ' or 75 (from 200, 300 or 400). Values from 76 to 199 change nothing.
        If retreatBackup.Value(x, y) <= 25 Then i += 75 Else If retreatBackup.Value(x, y) <= 50 Then i += 50 Else If retreatBackup.Value(x, y) <= 75 Then i += 25 Else If retreatBackup.Value(x, y) >= 400 Then i -= 75 Else If retreatBackup.Value(x, y) >= 300 Then i -= 50 Else If retreatBackup.Value(x, y) >= 200 Then i -= 25

        If front.Stance = DC2Enumerations.FrontStance.Defensive Then i += Advance.Value(x, y) / 3
        Dim isSupplyBase As Boolean = False
        ' A supply base location adds 300 and a supply source adds 900. A location type with both
        ' flags gets both.
        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2 > -1 Then 'Supply bases
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2).Type).isSupplyBase Then i += 300 'Supply base may vanish or be isolated
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2).Type).isSupplySource Then i += 900
        End If
        Dim isRiverline As Boolean = False
        If Not IsNothing(riverLineSegment) Then If riverLineSegment.Value(x, y) = 2 Then isRiverline = True
        ' On hexes not marked 2 in riverLineSegment, only the first matching feature gives its
        ' bonus, in the order VP, FuzzyOwnerAssured, bridge, broken bridge, then road count. Some
        ' features add an extra for a lowest move cost of 1 or 2, and that move-cost extra is then
        ' added once more on its own.
        If isRiverline = False Then
            RoadCount = ai.game.HandyFunctionsObj.HexRoadCount(x + Left, y + Top, 0) 'within the theater
            lowestAPCost = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(x + Left, y + Top, 0)
            ' Move cost only counts on offensive fronts when VAR_ZONES_TYPE is 1; otherwise it is
            ' zeroed. Example: an offensive VP hex with lowest cost 1 gets 75 + 100 + 50 = 225.
            If front.Stance <> DC2Enumerations.FrontStance.Offensive Or ai.VAR_ZONES_TYPE <> 1 Then lowestAPCost = 0
            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP > 0 Then 'VP hex
                i += 75
                If lowestAPCost = 1 Then i += 100 'Road
                If lowestAPCost = 2 Then i += 50 'Low moveCost
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then
                i += 75
                If lowestAPCost = 1 Then i += 100
                If lowestAPCost = 2 Then i += 50
            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x + Left, y + Top, 0) Then
                i += 50
                If lowestAPCost = 1 Then i += 50
                If lowestAPCost = 2 Then i += 25
            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(x + Left, y + Top, 0) Then
                i += 25
                If lowestAPCost = 1 Then i += 25
                If lowestAPCost = 2 Then i += 15
            ElseIf RoadCount >= 5 Then
                i += 50
            ElseIf RoadCount >= 4 Then
                i += 25
            ElseIf RoadCount >= 3 Then
                i += 12
            End If
            If lowestAPCost = 1 Then
                i += 50
            ElseIf lowestAPCost = 2 Then
                i += 25
            End If
        End If
        ' Distance tiers add 40 or 20 close to the enemy and nothing at 3. They subtract 20, 40 or
        ' 80 farther away, and a negative distance costs 480.
        If enemyUnitDistance.Value(x, y) = 1 Then
            i += 40
        End If
        If enemyUnitDistance.Value(x, y) = 2 Then
            i += 20
        End If
        If enemyUnitDistance.Value(x, y) = 3 Then
            i += 0
        End If
        If enemyUnitDistance.Value(x, y) = 4 Then
            i -= 20
        End If
        If enemyUnitDistance.Value(x, y) = 5 Then
            i -= 40
        End If
        If enemyUnitDistance.Value(x, y) >= 6 Then
            i -= 80
        End If
        If enemyUnitDistance.Value(x, y) < 0 Then
            i -= 480
        End If

        Dim protect As Integer = 0
        ' An own VP hex whose loss would drop currentVP to or below VAR_VP_AT_DEFEAT gets 450 and
        ' is marked with protect, which exempts it from the crowding cuts at the end.
        If Owner.Value(x, y) = 1 And ai.map.HexObj(GetRealX(x), y + Top).VP > 0 Then
            If currentVP - ai.map.HexObj(GetRealX(x), y + Top).VP <= ai.VAR_VP_AT_DEFEAT And ai.VAR_VP_AT_DEFEAT > 0 Then i += 450 : protect = 1 'The hex should be protected above all other fallback hexes
        End If
        If 0 = 0 Then
            ' Low enemy pressure shrinks the whole score, from 10% below 1 up to 80% below 100.
            ' Then, when enemy units are known, 20% is kept and 80% is scaled by the move limit as
            ' a percentage. Example: 100 with a limit of 50 gives 20 + 40 = 60.
            If enemyPressureFull.Value(x, y) < 1 Then
                i = i * 0.1
            ElseIf enemyPressureFull.Value(x, y) < 5 Then
                i = i * 0.2
            ElseIf enemyPressureFull.Value(x, y) < 15 Then
                i = i * 0.3
            ElseIf enemyPressureFull.Value(x, y) < 50 Then
                i = i * 0.6
            ElseIf enemyPressureFull.Value(x, y) < 100 Then
                i = i * 0.8
            End If
            If EnemyUnitCounter > -1 Then i = CInt(i * 0.2) + CInt((i * 0.8) * BaseEnemyMoveLimit.Value(x, y) / 100)
        End If
        ' On defensive fronts of a regime with ProdBonus above 0, close counts adjacent hexes that
        ' hold units of another regime, plus 2 for each off-map side. shortest counts the off-map
        ' sides. Example: a score of 350 with close 4 becomes 100 after dividing by 3.5, then -10
        ' after the 110 penalty.
        If protect = 0 And front.Stance = DC2Enumerations.FrontStance.Defensive And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then 'Fewer units on front hexes if not all hexes can be covered or no point to cover
            close = 0
            shortest = 0
            For j = 1 To 6
                Dim hex As Coordinate
                hex = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), y + Top, 0, j)
                If hex.onmap Then
                    If ai.game.Data.MapObj(0).HexObj(hex.x, hex.y).Regime <> ai.game.Data.Turn Then
                        If ai.game.Data.MapObj(0).HexObj(hex.x, hex.y).UnitCounter > -1 Then
                            close += 1
                        End If
                    End If
                Else
                    close += 2
                    shortest += 1
                End If
            Next j
            If i > 50 Then
                If close = 3 Then
                    i = i / 2
                Else
                    If close = 4 Then
                        i = i / 3.5
                    Else
                        If close >= 5 Then i -= CInt(i / 6)
                    End If

                End If
            End If
            If close = 3 Then i = i - 50 Else If close = 4 Then i = i - 110 Else If close >= 5 Then i = i - 185
            ' Any off-map side costs another 100.
            If shortest > 0 Then i = i - 100
        End If
        Return i
    End Function

    ''' <summary>
    ''' Picks the strongest, most crowded hex of the front that no pass list has tagged 3. It then
    ''' tries to move one non-protector unit from that hex toward the cheapest own hex reachable
    ''' within its AP and within maxFallbackHex. The unit goes to the hex on the stored path whose
    ''' predecessor is the unit's own hex. On success one move sits in MoveList and Score holds its
    ''' value; otherwise the hex is tagged 3 in passList and Score is 0.
    ''' </summary>
    Public Sub SetFallbackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal maxFallbackHex As Integer)
        Dim i, j, u, h, x, y As Integer
        Dim x2, y2, x3, y3 As Integer
        Dim max As Integer
        Dim lowest, lowestX, lowestY As Integer
        Dim lowestX2, lowestY2 As Integer
        Dim ok1 As Integer
        Dim tr, predict, unr As Integer
        Dim foundhex As Boolean
        Dim foundhexcoord, nextfoundhexcoord As Coordinate
        Dim foundmovecount As Integer
        Dim move As AIMove
        ' MoveList is replaced on each call. triedX and triedY record the chosen hex, or stay -1
        ' when no hex qualified.
        MoveList = New AIMoveList
        max = 0
        triedX = -1
        triedY = -1
        If front.FrontID = 2981 Then
            x = x
        End If
        ' Pass 0 scans regular units and pass 1 artillery units. A candidate hex must be 1 or 3 in
        ' Owner and lie inside this front's area.
        For j = 0 To 1
            If j = 0 Then u = front.units.counter
            If j = 1 Then u = front.artUnits.counter
            For i = 0 To u
                If j = 0 Then predict = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
                If j = 1 Then predict = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i))
                If predict <> -1 Then
                    x = GetMatrixX(ai.game.Data.UnitObj(predict).X)
                    y = ai.game.Data.UnitObj(predict).Y - Top
                    If (Owner.Value(x, y) = 1 Or Owner.Value(x, y) = 3) And FrontArea.Value(x, y) = front.FrontID Then
                        ' Strength times (UnitCounter + 1) favours crowded hexes. Example:
                        ' strength 40 with UnitCounter 2 gives 120, which beats strength 100 with
                        ' UnitCounter 0.
                        tr = troopsstrength.Value(x, y) * (ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1)
                        ' Hexes tagged 3 in any of the three pass lists are skipped, and a tie
                        ' keeps the hex found first.
                        If tr > max And Not passList.Exists(x, y, 3) And Not tempPassList.Exists(x, y, 3) And Not tryPassList.Exists(x, y, 3) Then
                            max = tr
                            lowestX = x
                            lowestY = y
                        End If
                    End If
                End If
            Next i
        Next j
        If max > 0 Then
            triedX = lowestX
            triedY = lowestY
            For j = 0 To 1
                If j = 0 Then u = front.units.counter
                If j = 1 Then u = front.artUnits.counter
                For i = 0 To u
                    If j = 0 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
                    If j = 1 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i))
                    If unr <> -1 Then
                        ' Each non-protector unit in the chosen hex is tried in turn, regular
                        ' units before artillery, until one produces a move.
                        If ai.game.Data.UnitObj(unr).TempProtector = False Then
                            x = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                            y = ai.game.Data.UnitObj(unr).Y - Top
                            If x = lowestX And y = lowestY Then
                                max = 999999
                                lowestX2 = -1 : lowestY2 = -1
                                For x2 = 0 To Width
                                    For y2 = 0 To Height
                                        If Owner.Value(x2, y2) = 1 Then
                                            ok1 = 0
                                            If j = 0 Then
                                                ' MoveCostMove and MoveCostArtMove are indexed by
                                                ' the unit's position i in front.units or
                                                ' front.artUnits, so they must stay in step with
                                                ' those lists. A hex qualifies when its move cost is
                                                ' within GetLowestAp.
                                                If MoveCostMove(i).Value(x2, y2) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then ok1 = 1
                                            ElseIf j = 1 Then
                                                If MoveCostArtMove(i).Value(x2, y2) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then ok1 = 1
                                            End If
                                            If ok1 = 1 Then
                                                tr = 0
                                                'Supply value of hexes should already be accounted for in the matrix SupplybyEnemymovematrix
                                                If j = 0 Then tr = FriendlySupplyAfterEnemyMove.Value(x2, y2) + MoveCostMove(i).Value(x2, y2) + FriendlySupply.Value(x2, y2)
                                                If j = 1 Then tr = FriendlySupplyAfterEnemyMove.Value(x2, y2) + MoveCostArtMove(i).Value(x2, y2) + FriendlySupply.Value(x2, y2)
                                                predict = ai.game.Data.MapObj(0).HexObj(GetRealX(x2), y2 + Top).UnitCounter + 1
                                                If x2 = x And y2 = y Then predict -= 1
                                                ' A target's cost adds both supply values, the move
                                                ' cost and 20 times the square of its expected unit
                                                ' count. On the unit's current hex, the unit itself
                                                ' is not counted. Example: a hex with UnitCounter 1
                                                ' adds 20 * 2 * 2 = 80.
                                                tr = tr + (20 * predict * predict)
                                                If tr < max Then
                                                    ' Only hexes within maxFallbackHex by Distance are
                                                    ' kept. The strict less-than keeps the first hex of
                                                    ' equal cost.
                                                    If ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 19) <= maxFallbackHex Then
                                                        If j = 1 Then j = j
                                                        lowestX2 = x2
                                                        lowestY2 = y2
                                                        max = tr
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next y2
                                Next x2
                                ' Nothing moves when no hex qualified or when the best hex is the
                                ' unit's own hex.
                                If lowestX2 > -1 And Not (lowestX2 = x And lowestY2 = y) Then
                                    foundhexcoord = New Coordinate
                                    foundhexcoord.x = lowestX2
                                    foundhexcoord.y = lowestY2
                                    foundhexcoord.onmap = True
                                    foundhexcoord.map = 0
                                    foundmovecount = 0
                                    ' Walks the stored predecessor chain back from the target
                                    ' until it reaches a hex whose predecessor is the unit's hex.
                                    ' The walk also stops after 99 steps, or when a predecessor
                                    ' lies off the map or outside the matrix, and foundhexcoord
                                    ' then keeps the last hex reached.
                                    Do While foundhexcoord.onmap = True And foundmovecount < 99
                                        If j = 0 Then
                                            If MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y).x = x And MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y).y = y Then
                                                foundhexcoord.onmap = False
                                            Else
                                                If MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y).onmap And MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y).x <= Width And MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y).y <= Height Then
                                                    foundhexcoord = MoveFromMove(i).Value(foundhexcoord.x, foundhexcoord.y)
                                                Else
                                                    foundhexcoord.onmap = False
                                                End If
                                                foundmovecount = foundmovecount + 1
                                            End If
                                        ElseIf j = 1 Then
                                            If MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y).x = x And MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y).y = y Then
                                                foundhexcoord.onmap = False
                                            Else
                                                If MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y).onmap And MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y).x <= Width And MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y).y <= Height Then
                                                    foundhexcoord = MoveFromArtMove(i).Value(foundhexcoord.x, foundhexcoord.y)
                                                Else
                                                    foundhexcoord.onmap = False
                                                End If
                                                foundmovecount = foundmovecount + 1
                                            End If
                                        End If
                                    Loop
                                    ' No move is made if the walk ended on the unit's own hex.
                                    If Not (foundhexcoord.x = x And foundhexcoord.y = y) Then
                                        move = New AIMove
                                        move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                                        move.MoveTo.x = GetRealX(foundhexcoord.x)
                                        move.MoveTo.y = foundhexcoord.y + Top
                                        move.MoveTo.onmap = True
                                        If j = 0 Then
                                            ' Score is 120 minus the target's move cost, plus 50
                                            ' on defensive fronts and 100 for stance value 1, all
                                            ' divided by 5. Example: cost 20 on a defensive front
                                            ' gives (100 + 50) / 5 = 30.
                                            Score = 120 - MoveCostMove(i).Value(lowestX2, lowestY2)
                                        ElseIf j = 1 Then
                                            Score = 120 - MoveCostArtMove(i).Value(lowestX2, lowestY2)
                                        End If
                                        If front.Stance = DC2Enumerations.FrontStance.Defensive Then Score += 50
                                        If front.Stance = 1 Then Score += 100
                                        Score = Score / 5
                                        MoveList.AddMove(move)
                                        ' Exit Sub skips the reset below, so Score keeps the value
                                        ' of the move just added.
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next i
            Next j
            ' When no unit in the chosen hex could move, the hex is tagged 3, so the first pass of
            ' a later call skips it.
            passList.AddCoord(lowestX, lowestY, 3)
        End If
        Score = 0
    End Sub

End Class
