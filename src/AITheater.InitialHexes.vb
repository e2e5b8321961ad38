' Scores a side's hexes and measures how much of its troop strength sits out of supply, for the
' front held in the class's front field. The two scoring functions walk every cell from 0 to Width
' and Height inclusive. They keep cells whose tOwner value equals USEOWNER and that pass the
' retreat and friendly-supply filters, and sum a per-hex value built from victory points, roads,
' bridges, retreat paths, bottlenecks and stance. The two ratio functions divide out-of-supply
' troops by all counted troops. All of them read class state (front, retreatBackup, the FrontArea
' matrices, Advance, Top, Left) that must be filled first, and EnsureSupplyMatrixFast rebuilds a
' supply matrix only when the owner matrix differs from the snapshot kept from its last rebuild.
Imports System.Math

Partial Public Class AITheater



    ''' <summary>
    ''' Returns a summed score over hexes where tOwner equals USEOWNER; tTroops supplies only the
    ''' loop bounds. Passing tSupply lets hexes beyond the 25 percent supply range count for less.
    ''' When it is Nothing, the victory point bonus further down treats supply as 0.
    ''' </summary>
    Public Function GetInitialFrontAreaHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, USEOWNER As Int32, Optional ByRef tSupply As AIMatrix = Nothing) As Int32
        Dim x, y, neighcount, ss, cc As Int32
        Dim c As Int32
        Dim c2 As Coordinate
        Dim count As Int32


        ' Bounds are inclusive, so Width and Height are the last valid indexes, and tOwner and
        ' every front matrix read here must be at least as large as tTroops.
        For x = 0 To tTroops.Width
            For y = 0 To tTroops.Height
                If tOwner.Value(x, y) = USEOWNER Then

                    ' Defensive fronts score every owned hex; other stances skip hexes whose
                    ' retreatBackup value is above 200.
                    If front.Stance = DC2Enumerations.FrontStance.Defensive Or retreatBackup.Value(x, y) <= 200 Then
                        'retreat value <= 200 is being implemented (or above 200 if defensive).
                        'retreat of 200 would be ideal but isn't.


                        'Front Area hexes need to be a bit connected to a source for us to want to take hexes that can be taken in a move by anyone connected.
                        If friendlySupplyIdeal.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then

                            ' Hexes in any of the three front areas of this front get the full
                            ' score, built up in c from a base of 3.
                            If FrontArea.Value(x, y) = front.FrontID Or FrontAreaForAttack.Value(x, y) = front.FrontID Or frontAreaForExtraDefend.Value(x, y) = front.FrontID Then
                                c = 3
                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then

                                    ' On an offensive front, each of the six neighbours that is on
                                    ' the map, inside the local matrix and outside every front
                                    ' area (FrontArea 0) is counted. The river on the side of this
                                    ' hex facing it adds 40 if bridged or 18 if not. Example: two
                                    ' such neighbours, one across a bridged river, give 3 + 40 + 6
                                    ' = 49.
                                    neighcount = 0
                                    ss = 1
                                    Do Until ss > 6
                                        c2 = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, ss)
                                        If c2.onmap Then
                                            ' Neighbours past Width or Height are skipped before
                                            ' FrontArea is read.
                                            If c2.x <= Width And c2.y <= Height Then
                                                If FrontArea.Value(c2.x, c2.y) = 0 Then
                                                    neighcount += 1
                                                    ' The river and bridge arrays are indexed by side,
                                                    ' so ss - 1 maps directions 1 to 6 onto sides 0 to 5
                                                    ' of this hex.
                                                    If ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).RiverType(ss - 1) > -1 Then
                                                        If ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Bridge(ss - 1) = True Then
                                                            c += 40
                                                        Else
                                                            c += 18
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If
                                        ss += 1
                                    Loop

                                    ' A flat 6 is added once if at least one neighbour lies
                                    ' outside the front areas, whatever its river.
                                    If neighcount > 0 Then
                                        c += 6
                                    End If


                                End If

                                ' Victory point weights depend on stance and origOwner. A hex on a
                                ' front that is neither defensive nor offensive, and whose
                                ' origOwner is not 1, falls to the small 3 + VP bonus further
                                ' down.
                                If front.Stance = DC2Enumerations.FrontStance.Defensive Or front.Stance = DC2Enumerations.FrontStance.Offensive Or origOwner.Value(x, y) = 1 Then

                                    'this shouldnt worry about supply. but frontsupply value will only include the connected area, so it is the same as the income calculator.

                                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                        ' The hex counts as this front's own when ai.frontMatrix
                                        ' assigns it to this front, or when its regime differs
                                        ' from the regime whose turn it is and it carries no
                                        ' frontline marker. Defensive weights run from 24 + 8 × VP
                                        ' here, through 24 + 7 × VP for extra-defend hexes, to 12
                                        ' + 5 × VP otherwise; VP 2 here gives 40.
                                        If ai.frontMatrix.Value(getrealx(x), y + Top) = front.FrontID Or (Not ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Regime) = ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.Turn) And ai.frontlinesMatrix.Value(getrealx(x), y + Top) = 0) Then
                                            If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 24
                                            If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 8 * ai.map.HexObj(getrealx(x), y + Top).VP
                                        Else
                                            If frontAreaForExtraDefend.Value(x, y) = front.FrontID Then
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 24
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 7 * ai.map.HexObj(getrealx(x), y + Top).VP
                                            Else
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 12
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 5 * ai.map.HexObj(getrealx(x), y + Top).VP
                                            End If
                                        End If
                                    Else
                                        ' Non-defensive weights fall with distance from the enemy:
                                        ' 18 + 6 × VP for the front's own hexes, 15 + 5 × VP for
                                        ' attack-area hexes at enemy distance 1, 12 + 4 × VP at
                                        ' distance 2, and 8 + 3 × VP otherwise.
                                        If ai.frontMatrix.Value(getrealx(x), y + Top) = front.FrontID Or (Not ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Regime) = ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.Turn) And ai.frontlinesMatrix.Value(getrealx(x), y + Top) = 0) Then
                                            If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 18
                                            If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 6 * ai.map.HexObj(getrealx(x), y + Top).VP
                                        Else
                                            If FrontAreaForAttack.Value(x, y) = front.FrontID And enemyDistance.Value(x, y) = 1 Then
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 15
                                                If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 5 * ai.map.HexObj(getrealx(x), y + Top).VP
                                            Else
                                                If FrontAreaForAttack.Value(x, y) = front.FrontID And enemyDistance.Value(x, y) = 2 Then
                                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 12
                                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 4 * ai.map.HexObj(getrealx(x), y + Top).VP
                                                Else
                                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 8
                                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 3 * ai.map.HexObj(getrealx(x), y + Top).VP
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Example: VP 4 adds 3 + 4 = 7.
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 3
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 1 * ai.map.HexObj(getrealx(x), y + Top).VP
                                End If


                                ' Retreat values from 1 to 99 scale c by 100 / retreat, rounded
                                ' back to an integer: retreat 50 doubles it, and 20 multiplies it
                                ' by five. Zero is excluded, so there is no division by zero, and
                                ' 100 or more leaves c unchanged. The step is skipped once
                                ' front.RealRetreat is set.
                                If front.RealRetreat = False And c > 0 And retreatBackup.Value(x, y) > 0 And retreatBackup.Value(x, y) < 100 Then
                                    'should only maybe do this for 'current' retreat values, but retreat isnt determined yet
                                    c = c * (100 / retreatBackup.Value(x, y))
                                End If

                                'bottlenecks less important here because the taking of 1 hex may make the final output much more than a bottleneck effect
                                If ai.game.HandyFunctionsObj.HasHexRoad(x + Left, y + Top, 0) Then


                                    ' Each bottleneck value above 10 adds c × value / 50, so a
                                    ' value of 30 on c = 60 adds 36. The second bonus is computed
                                    ' from the already raised c, so the two compound.
                                    If FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) > 10 Then
                                        c += CInt(c * FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) / 50)
                                    End If
                                    If EnemyBottleneckOwnFrontOnly.Value(x, y) > 10 Then
                                        c += CInt(c * EnemyBottleneckOwnFrontOnly.Value(x, y) / 50)
                                    End If
                                End If


                                ' Landscape types flagged FuzzyOwnerAssured add a flat 8.
                                If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).LandscapeType).FuzzyOwnerAssured Then
                                    c += 8
                                End If



                                ' ss and cc are reused here for the hex's road count and its
                                ' lowest move cost. Defensive fronts weigh both more: 5 roads at
                                ' cost 1 add 16 + 10 + 4 = 30, against 6 + 4 = 10 on other
                                ' stances.
                                ss = ai.game.HandyFunctionsObj.HexRoadCount(getrealx(x), y + Top, 0)
                                cc = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(getrealx(x), y + Top, 0)
                                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                    If ss >= 5 Then
                                        c += 16
                                        If cc = 1 Then c += 10
                                        If cc = 2 Then c += 5
                                    ElseIf ss >= 4 Then
                                        c += 12
                                        If cc = 1 Then c += 8
                                        If cc = 2 Then c += 4
                                    ElseIf ss >= 3 Then
                                        c += 6
                                    ElseIf ss > 0 Then
                                        c += 1
                                    End If
                                    ' These move-cost bonuses apply at any road count, including
                                    ' zero.
                                    If cc = 1 Then c += 4
                                    If cc = 2 Then c += 2

                                Else
                                    If ss >= 5 Then
                                        c += 6
                                    ElseIf ss >= 4 Then
                                        c += 4
                                    ElseIf ss >= 3 Then
                                        c += 2
                                    ElseIf ss > 0 Then
                                        c += 1
                                    End If
                                    If cc = 1 Then c += 4
                                    If cc = 2 Then c += 2
                                End If


                                ' A bridge adds 25. With retreatFullyConnectedToBridgeToRetHex the
                                ' sum is tripled here and doubled again below, so such a hex ends
                                ' at (c + 25) × 6.
                                If ai.game.HandyFunctionsObj.HasHexBridge(getrealx(x), y + Top, 0) = True Then
                                    c += 25
                                    If retreatBackup.Value(x, y) = DC2Enumerations.eRetreatValues.retreatFullyConnectedToBridgeToRetHex Then
                                        c *= 3
                                    End If
                                End If


                                If retreatBackup.Value(x, y) = DC2Enumerations.eRetreatValues.retreatFullyConnectedToBridgeToRetHex Then
                                    c *= 2
                                ElseIf retreatBackup.Value(x, y) >= DC2Enumerations.eRetreatValues.retreatNoConnection Then
                                    ' retreatNoConnection or higher discards everything gathered
                                    ' so far and sets c to 1, which the following × 10 turns into
                                    ' 10.
                                    c = 1
                                End If

                                'garrisoned hexes can be brought down to the next area of hexes 
                                c *= 10


                                ' Defensive fronts blend c with Advance as a percentage. With
                                ' sandUsage, 15 percent is kept and 85 percent scales with
                                ' Advance; otherwise 75 percent is kept and 25 percent scales.
                                ' Example: c = 200 and Advance 50 give 30 + 85 = 115 with
                                ' sandUsage, and 150 + 25 = 175 without.
                                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                    If front.sandUsage Then
                                        c = CInt(c * 0.15) + CInt(c * 0.85 * Advance.Value(x, y) / 100)
                                    Else
                                        c = CInt(c * 0.75) + CInt(c * 0.25 * Advance.Value(x, y) / 100)
                                    End If

                                End If


                                ' Only when tSupply is given: a hex whose supply value exceeds the
                                ' 25 percent range keeps a quarter of its score, rounded.
                                If Not IsNothing(tSupply) Then
                                    If tSupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        c /= 4
                                    End If
                                End If

                                count += c
                            Else
                                'its no problem that frontmatrix and frontarea can be different. a hex with vp in a neutral country is , for instance, still an extra value hex for both sides.
                                If Not front.sandUsage Then
                                    ' Owned hexes outside this front's areas add only 3 + 2 × VP,
                                    ' with no × 10 scaling, and nothing on a sandUsage front; VP 4
                                    ' adds 11.
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then count += 3
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then count += 2 * ai.map.HexObj(getrealx(x), y + Top).VP
                                End If
                            End If


                            ' This victory point bonus is added on top of the score above, whether
                            ' or not the hex lies in a front area, but it only reaches count
                            ' through FrontAreaForAttack or frontAreaForExtraDefend.
                            If ai.map.HexObj(x + Left, y + Top).VP > 0 Then
                                c = ai.map.HexObj(x + Left, y + Top).VP

                                ' Without tSupply, the hex's supply value is taken as 0.
                                If IsNothing(tSupply) Then
                                    ss = 0
                                Else
                                    ss = tSupply.Value(x, y)
                                End If

                                If ss < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    'hexes too inneffective, good for defense though
                                    c += 2
                                    ' c becomes (VP + 2) × min(10, VP + 2), growing quadratically
                                    ' until the factor caps at 10: VP 3 gives 25, and VP 10 gives
                                    ' 120.
                                    c *= Min(10, c)

                                    ' Offensive fronts double it only inside this front's
                                    ' FrontArea, and defensive fronts always double it; then it is
                                    ' multiplied by 250. Example: VP 3 on a defensive front gives
                                    ' 25 × 2 × 250 = 12500.
                                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                        If FrontArea.Value(x, y) = front.FrontID Then
                                            c *= 2
                                        End If
                                    ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                        c *= 2
                                    End If
                                    c *= 250
                                    ' Attack-area hexes count, divided by 3 on offensive fronts.
                                    ' Otherwise only extra-defend hexes count, and hexes in
                                    ' neither area add nothing here.
                                    If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                                        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                            c /= 3
                                        End If
                                        count += c
                                    Else
                                        If frontAreaForExtraDefend.Value(x, y) = front.FrontID Then

                                            count += c

                                        End If
                                    End If
                                End If

                            End If

                            'maybe extreme out of supply there would be end hexes away from real supply and the threat

                        ElseIf FrontArea.Value(x, y) = front.FrontID Then
                            ' Hexes at or beyond the 25 percent ideal supply range still score
                            ' inside FrontArea, but only when this front owns them by the same
                            ' test as above, and only from victory points and bridges. Stances
                            ' other than defensive and offensive add nothing.
                            If (ai.frontMatrix.Value(getrealx(x), y + Top) = front.FrontID Or (Not ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Regime) = ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.Turn) And ai.frontlinesMatrix.Value(getrealx(x), y + Top) = 0)) Then

                                If front.Stance = DC2Enumerations.FrontStance.Defensive Then

                                    ' Defensive: 4 + 6 × VP when VP > 0, plus 30 for a bridge,
                                    ' then × 10, the Advance blend and the supply quarter as in
                                    ' the main branch. Example: VP 1 with a bridge gives 40, then
                                    ' 400 before blending.
                                    c = 0
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 4
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 6 * ai.map.HexObj(getrealx(x), y + Top).VP
                                    If ai.game.HandyFunctionsObj.HasHexBridge(getrealx(x), y + Top, 0) = True Then
                                        c += 30
                                    End If

                                    'garrisoned hexes can be brought down to the next area of hexes 
                                    c *= 10
                                    If front.sandUsage Then
                                        c = CInt(c * 0.15) + CInt(c * 0.85 * Advance.Value(x, y) / 100)
                                    Else
                                        c = CInt(c * 0.75) + CInt(c * 0.25 * Advance.Value(x, y) / 100)
                                    End If


                                    If Not IsNothing(tSupply) Then
                                        If tSupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            c /= 4
                                        End If
                                    End If

                                    count += c
                                End If

                                If front.Stance = DC2Enumerations.FrontStance.Offensive Then

                                    ' Offensive uses smaller weights of 2 + 4 × VP and 20 for a
                                    ' bridge, then the same scaling steps.
                                    c = 0
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 2
                                    If ai.map.HexObj(getrealx(x), y + Top).VP > 0 Then c += 4 * ai.map.HexObj(getrealx(x), y + Top).VP
                                    If ai.game.HandyFunctionsObj.HasHexBridge(getrealx(x), y + Top, 0) = True Then
                                        c += 20
                                    End If

                                    'garrisoned hexes can be brought down to the next area of hexes 
                                    c *= 10
                                    If front.sandUsage Then
                                        c = CInt(c * 0.15) + CInt(c * 0.85 * Advance.Value(x, y) / 100)
                                    Else
                                        c = CInt(c * 0.75) + CInt(c * 0.25 * Advance.Value(x, y) / 100)
                                    End If

                                    If Not IsNothing(tSupply) Then
                                        If tSupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            c /= 4
                                        End If
                                    End If

                                    count += c
                                End If


                            End If

                        End If


                    End If

                End If

            Next
        Next


        ' Returns 0 when no owned hex passes the filters.
        Return count


    End Function

    ''' <summary>
    ''' Scores owned hexes like GetInitialFrontAreaHexes, but without front-area membership. Each
    ''' owned hex inside the 25 percent ideal supply range contributes, weighted by victory points
    ''' from both the map and the current regime's AIVP(0) layer, by supply-source locations and by
    ''' bottleneck multipliers. When tSupply is given, out-of-range hexes are cut to a twentieth.
    ''' </summary>
    Public Function GetInitialHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, USEOWNER As Int32, Optional ByRef tSupply As AIMatrix = Nothing) As Int32

        Dim x, y, t, c, ss, cc As Int32
        Dim count As Int32


        For x = 0 To tTroops.Width
            For y = 0 To tTroops.Height

                ' The stance and retreat filter is checked before ownership here, but the hexes
                ' that pass are the same.
                If (front.Stance = DC2Enumerations.FrontStance.Defensive) Or (retreatBackup.Value(x, y) <= 200) Then


                    ' Unlike GetInitialFrontAreaHexes, no branch scores owned hexes outside the 25
                    ' percent ideal supply range.
                    If tOwner.Value(x, y) = USEOWNER And friendlySupplyIdeal.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then




                        ' c starts at 3 plus map VP plus the regime's AIVP value. When above 0 it
                        ' is stretched by stance: defensive gives 24 + 8c, origOwner 1 gives 16 +
                        ' 6c, others 12 + 4c. With no VP on a defensive front, 3 becomes 48, then
                        ' 49 after the + 1.
                        c = 3

                        c += ai.map.HexObj(getrealx(x), y + Top).VP
                        c += ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(getrealx(x), y + Top)
                        If c > 0 And front.Stance = DC2Enumerations.FrontStance.Defensive Then
                            c = 24 + (c * 8)
                        ElseIf c > 0 And origOwner.Value(x, y) = 1 Then
                            c = 16 + (c * 6)
                        ElseIf c > 0 Then
                            c = 12 + (c * 4)
                        End If


                        c += 1


                        ' Same retreat scaling as in GetInitialFrontAreaHexes: 100 / retreat for
                        ' values 1 to 99.
                        If c > 0 And front.RealRetreat = False And retreatBackup.Value(x, y) > 0 And retreatBackup.Value(x, y) < 100 Then
                            c = c * (100 / retreatBackup.Value(x, y))
                        End If

                        'bottlenecks less important here because the taking of 1 hex may make the final output much more than a bottleneck effect
                        If ai.game.HandyFunctionsObj.HasHexRoad(x + Left, y + Top, 0) Then

                            ' Road hexes get a flat 5 on defensive fronts or 2 otherwise. Each of
                            ' the three bottleneck values above 10 then multiplies c by value /
                            ' 10; a value of 20 doubles it, and the three factors compound.
                            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                c += 5
                            Else
                                c += 2
                            End If


                            If FriendlyBottleneckIdeal.Value(x, y) > 10 Then
                                c = c * FriendlyBottleneckIdeal.Value(x, y) / 10
                            End If
                            If FriendlyBottleneck.Value(x, y) > 10 Then
                                c = c * FriendlyBottleneck.Value(x, y) / 10
                            End If
                            If EnemyBottleneck.Value(x, y) > 10 Then
                                c = c * EnemyBottleneck.Value(x, y) / 10
                            End If
                        End If

                        ' FuzzyOwnerAssured terrain adds 8 + 20 = 28.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).LandscapeType).FuzzyOwnerAssured Then
                            c += 8
                            c += 20
                        End If

                        ' A Location2 of -1 means no location. A location whose type is a supply
                        ' source quadruples c and adds 600, so c = 100 becomes 1000.
                        If ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Location2 > -1 Then
                            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).Location2).Type).isSupplySource Then
                                c *= 4
                                c += 600
                            End If
                        End If


                        ss = ai.game.HandyFunctionsObj.HexRoadCount(getrealx(x), y + Top, 0)
                        cc = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(getrealx(x), y + Top, 0)
                        ' Same tiered road and move-cost bonuses as the front-area scorer, but
                        ' defensive fronts also add 25 for cost 1 or 10 for cost 2. Five roads at
                        ' cost 1 add 16 + 10 + 4 + 25 = 55.
                        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                            If ss >= 5 Then
                                c += 16
                                If cc = 1 Then c += 10
                                If cc = 2 Then c += 5
                            ElseIf ss >= 4 Then
                                c += 12
                                If cc = 1 Then c += 8
                                If cc = 2 Then c += 4
                            ElseIf ss >= 3 Then
                                c += 6
                            ElseIf ss > 0 Then
                                c += 1
                            End If
                            If cc = 1 Then c += 4
                            If cc = 2 Then c += 2

                            If cc = 1 Then c += 25
                            If cc = 2 Then c += 10
                        Else
                            If ss >= 5 Then
                                c += 6
                            ElseIf ss >= 4 Then
                                c += 4
                            ElseIf ss >= 3 Then
                                c += 2
                            ElseIf ss > 0 Then
                                c += 1
                            End If
                            If cc = 1 Then c += 4
                            If cc = 2 Then c += 2
                        End If

                        ' A bridge adds 30 here. With retreatFullyConnectedToBridgeToRetHex, the
                        ' tripling below and the doubling after it combine to × 6.
                        If ai.game.HandyFunctionsObj.HasHexBridge(getrealx(x), y + Top, 0) = True Then
                            c += 30

                            If retreatBackup.Value(x, y) = DC2Enumerations.eRetreatValues.retreatFullyConnectedToBridgeToRetHex Then
                                c *= 3
                            End If
                        End If


                        If retreatBackup.Value(x, y) = DC2Enumerations.eRetreatValues.retreatFullyConnectedToBridgeToRetHex Then
                            c *= 2
                        ElseIf retreatBackup.Value(x, y) >= DC2Enumerations.eRetreatValues.retreatNoConnection Then
                            ' retreatNoConnection and higher reset c to 1 before the × 10, so only
                            ' the later bonuses can raise it.
                            c = 1
                        End If

                        c *= 10

                        ' Hexes this front holds in frontMatrixWellSpread gain a victory point
                        ' bonus. t is AIVP plus map VP, capped at 100, and c grows by c × √t times
                        ' a stance factor. Example: t = 16 on a defensive front makes c = 300 gain
                        ' 300 × 4 / 3 = 400.
                        If ai.frontMatrixWellSpread.Value(getrealx(x), y + Top) = front.FrontID Then
                            t = ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(getrealx(x), y + Top)
                            t += ai.game.Data.MapObj(0).HexObj(getrealx(x), y + Top).VP
                            If t > 100 Then t = 100
                            If t >= 1 Then
                                If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                    c += CInt(c * Sqrt(t) / 3)
                                ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive And origOwner.Value(x, y) = 1 Then
                                    c += CInt(c * Sqrt(t))
                                ElseIf front.Stance = DC2Enumerations.FrontStance.Sandbag And origOwner.Value(x, y) = 1 Then
                                    If enemyDistance.Value(x, y) >= 4 Then
                                        c += CInt(c * Sqrt(t) / 2)
                                    ElseIf enemyDistance.Value(x, y) >= 2 Then
                                        c += CInt(c * Sqrt(t) / 3)
                                    End If
                                End If
                            End If

                        End If

                        ' On sandUsage fronts, 5 percent of c is kept and 95 percent scales with
                        ' Advance, then the result is divided by 10. Example: c = 1000 and Advance
                        ' 40 give 50 + 380 = 430, then 43.
                        If front.sandUsage Then
                            c = CInt(c * 0.05) + CInt(c * 0.95 * Advance.Value(x, y) / 100)

                            c = c / 10
                        End If

                        ' When tSupply is given, out-of-range supply keeps a twentieth of the
                        ' score here, rather than the quarter used by GetInitialFrontAreaHexes.
                        If Not IsNothing(tSupply) Then
                            If tSupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                c /= 20
                            End If
                        End If

                        count += c

                    End If

                End If

            Next
        Next


        Return count


    End Function
    ''' <summary>
    ''' Returns the share of USEOWNER's troop value standing on hexes beyond
    ''' VAR_SUPPLY_MAXIMUM_RANGE. For owner 1 with the weighted calculation enabled, out-of-supply
    ''' troops are discounted according to a matrix grown from well-supplied hexes.
    ''' </summary>
    Public Function GetTroopsRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, USEOWNER As Int32) As Single
        Dim x, y, total, t As Int32
        Dim c As Int32

        Dim usetaiep As Boolean = False

        Dim mp As AIMatrix

        ' The weighted calculation is enabled when the current regime's ProdBonus is at least 100.
        ' It is switched off on maps of more than 10000 hexes unless ProdBonus reaches 250, so a
        ' 120 × 100 map needs 250 or more.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            usetaiep = True
            If map.MapWidth * map.MapHeight > 10000 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 250 Then
                usetaiep = False
            End If
        End If

        ' mp starts from the owner matrix and keeps its value only on cells owned by side 1 with
        ' supply below the 25 percent range; every other cell is zeroed, so the seeds hold 1.
        If usetaiep = True And USEOWNER = 1 Then
            mp = tOwner.Clone

            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tSupply.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE And tOwner.Value(x, y) = 1 Then
                    Else
                        mp.Value(x, y) = 0
                    End If
                Next
            Next

            ' ExpandAndAddValueForAnyRegime with 5 then grows mp outward from those seeds, and the
            ' resulting cell value picks the discount below.
            mp.ExpandAndAddValueForAnyRegime(5, True, 9999, False)

            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tOwner.Value(x, y) = USEOWNER Then
                        t = tTroops.Value(x, y)
                        total += t
                        ' Owned hexes beyond the maximum supply range count as out of supply.
                        ' Where mp is 1, 2, 3, 4, or 5 and more, their troops count at 25, 50, 66,
                        ' 75 or 85 percent, rounded; where mp is 0 they count in full. Example: 10
                        ' troops at mp 3 add 7.
                        If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then



                            'tries to simulate, whether the next supply transfer will help improve the value of these troops out of supply. This is harder to calculate but better to have a truer representation
                            If mp.Value(x, y) = 1 Then t = t * 0.25
                            If mp.Value(x, y) = 2 Then t = t * 0.5
                            If mp.Value(x, y) = 3 Then t = t * 0.66
                            If mp.Value(x, y) = 4 Then t = t * 0.75
                            If mp.Value(x, y) >= 5 Then t = t * 0.85
                            c += t
                        End If
                    End If
                Next
            Next

        Else
            ' Without the weighting, every out-of-supply troop counts in full.
            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tOwner.Value(x, y) = USEOWNER Then
                        t = tTroops.Value(x, y)
                        total += t
                        If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            c += t
                        End If
                    End If
                Next
            Next
        End If


        ' No owned troops gives 0 rather than a division by zero; otherwise the ratio is computed
        ' in floating point, so 30 out of 120 gives 0.25.
        If total <= 0 Then
            Return 0
        Else
            GetTroopsRatioOutOfSupply = c / total
        End If

    End Function

    ''' <summary>
    ''' Same ratio as GetTroopsRatioOutOfSupply, but restricted to this front's hexes. The plain
    ''' calculation uses FrontArea or FrontAreaForAttack; the weighted one uses FrontAreaForAttack,
    ''' or frontAreaForExtraDefend when that is Nothing.
    ''' </summary>
    Public Function GetTroopsFrontRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, USEOWNER As Int32) As Single
        Dim x, y, total, t As Int32
        Dim c As Int32

        Dim usetaiep As Boolean = False

        Dim mp As AIMatrix

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            usetaiep = True
            If map.MapWidth * map.MapHeight > 10000 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 250 Then
                usetaiep = False
            End If
        End If

        If usetaiep = True And USEOWNER = 1 Then
            mp = tOwner.Clone

            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tSupply.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE And tOwner.Value(x, y) = 1 Then
                    Else
                        mp.Value(x, y) = 0
                    End If
                Next
            Next

            ' Expansion depth is 4 here, against 5 in GetTroopsRatioOutOfSupply, and mp 1 gets no
            ' discount below, unlike the 25 percent used there.
            mp.ExpandAndAddValueForAnyRegime(4, True, 9999, False)

            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tOwner.Value(x, y) = USEOWNER Then
                        If USEOWNER = 1 Then
                            ' When FrontAreaForAttack has not been built, the extra-defend area
                            ' selects the front's hexes instead.
                            If IsNothing(FrontAreaForAttack) Then
                                If frontAreaForExtraDefend.Value(x, y) = front.FrontID Then
                                    t = tTroops.Value(x, y)
                                    total += t
                                    If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                        ' mp 2, 3, 4, or 5 and more keeps 33, 50, 66 or 85 percent
                                        ' of the troops, rounded; mp 0 or 1 counts them in full.
                                        If mp.Value(x, y) > 1 Then
                                            If mp.Value(x, y) = 2 Then t = t * 0.33
                                            If mp.Value(x, y) = 3 Then t = t * 0.5
                                            If mp.Value(x, y) = 4 Then t = t * 0.66
                                            If mp.Value(x, y) >= 5 Then t = t * 0.85
                                        End If
                                        c += t
                                    End If
                                End If
                            Else
                                If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                                    t = tTroops.Value(x, y)
                                    total += t
                                    If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                        If mp.Value(x, y) > 1 Then
                                            If mp.Value(x, y) = 2 Then t = t * 0.33
                                            If mp.Value(x, y) = 3 Then t = t * 0.5
                                            If mp.Value(x, y) = 4 Then t = t * 0.66
                                            If mp.Value(x, y) >= 5 Then t = t * 0.85
                                        End If
                                        c += t
                                    End If
                                End If
                            End If
                        Else
                            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                                t = tTroops.Value(x, y)
                                total += t
                                If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                    If mp.Value(x, y) > 1 Then
                                        If mp.Value(x, y) = 2 Then t = t * 0.33
                                        If mp.Value(x, y) = 3 Then t = t * 0.5
                                        If mp.Value(x, y) = 4 Then t = t * 0.66
                                        If mp.Value(x, y) >= 5 Then t = t * 0.85
                                    End If
                                    c += t
                                End If
                            End If
                        End If
                    End If

                Next
            Next

        Else
            For x = 0 To tSupply.Width
                For y = 0 To tSupply.Height
                    If tOwner.Value(x, y) = USEOWNER Then
                        ' In the plain calculation, side 1 is measured over FrontArea and any
                        ' other owner over FrontAreaForAttack.
                        If USEOWNER = 1 Then

                            If FrontArea.Value(x, y) = front.FrontID Then
                                t = tTroops.Value(x, y)
                                total += t
                                If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                    c += t
                                End If
                            End If
                        Else
                            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                                t = tTroops.Value(x, y)
                                total += t
                                If tSupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                    c += t
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If


        ' As in GetTroopsRatioOutOfSupply, an empty selection returns 0.
        If total <= 0 Then
            Return 0
        Else
            GetTroopsFrontRatioOutOfSupply = c / total
        End If

    End Function

    ''' <summary>
    ''' Compares two owner matrices cell by cell over inclusive bounds. Nothing on either side, or
    ''' differing dimensions, count as different, so a missing snapshot forces a rebuild.
    ''' </summary>
    Private Function OwnerMatricesIdentical(ByRef a As AIMatrix, ByRef b As AIMatrix) As Boolean
        Dim x As Int32
        Dim y As Int32

        If IsNothing(a) OrElse IsNothing(b) Then Return False
        If a.Width <> b.Width OrElse a.Height <> b.Height Then Return False

        For x = 0 To a.Width
            For y = 0 To a.Height
                If a.Value(x, y) <> b.Value(x, y) Then Return False
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds tSupply from tOwner for useOwner only when ownerSnapshot is Nothing or differs from
    ''' tOwner, then stores a clone of tOwner as the new snapshot. The caller must keep the same
    ''' tSupply paired with its snapshot between calls, since a match skips the rebuild and leaves
    ''' tSupply as it was.
    ''' </summary>
    Private Sub EnsureSupplyMatrixFast(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, useOwner As Int32, ByRef ownerSnapshot As AIMatrix)
        ' Fast-path: if supply was calculated for the same ownership state, avoid redoing the supply logic.
        If Not IsNothing(ownerSnapshot) AndAlso OwnerMatricesIdentical(ownerSnapshot, tOwner) Then Exit Sub

        ' The snapshot is taken after Setsupplymatrix, so if the build throws, the old snapshot
        ' stays and the next call rebuilds again.
        Setsupplymatrix(tSupply, tOwner, useOwner, False, 0, -1, True)
        ownerSnapshot = tOwner.Clone
    End Sub

End Class
