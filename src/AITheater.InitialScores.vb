' Builds this theater's schwerpunkt matrix and records its starting troop, supply and enemy-unit
' scores. MakeSchwerpunktMatrix starts from a clone of Advance and picks a defensive best hex and,
' when allowed, an offensive one. It moves each pick onto a frontline hex and seeds and spreads a
' fresh matrix from them. It traces a path from each seed through falling enemy supply and then
' weights the result by troop reach and front strength. It reads Advance, Owner, FriendlySupply,
' enemyDistance, BaseEnemyMoveLimit, EnemyBottleneckOwnFrontOnly, FrontArea and origAllTroops, so
' those must be filled first. GetInitialScores and getInitialScores2 fill the init* fields through
' the ratio and troop-count helpers, and GetInitialScores works on clones of Owner and allTroops.
Partial Public Class AITheater

    ''' <summary>
    ''' The result lives only in schwerpunktMatrix. The first scan zeroes every hex after reading
    ''' it, so if no hex gets a defensive score above 0 the matrix is left all zero and every later
    ''' step is skipped.
    ''' </summary>
    Public Sub MakeSchwerpunktMatrix()
        'v4 This makes the schwerpunkt matrix.
        Dim hex As Coordinate
        Dim hex2 As Coordinate
        Dim hex3 As Coordinate

        Dim AddSchwerpunkt As Boolean = False
        Dim AddDefaultSchwerpunkt As Boolean = False
        Dim defaultSchwerpunkt As Boolean = False
        Dim AddEnemyBottleneckToSchwerpunkt As Boolean = False

        ' Strength tiers set which score parts are used. For example, AverageStrength 4.5 with
        ' UnitCountRatio 0.45 takes the second tier: the bottleneck part is on, the default part
        ' only when VAR_ZONES_TYPE is 2, and 0.45 >= 0.4 turns on both the offensive pick and the
        ' Advance base value. With strength 3.0 the offensive pick needs a ratio of at least 1.
        If front.AverageStrength >= 4.8 Then
            AddEnemyBottleneckToSchwerpunkt = True

            If front.UnitCountRatio >= 0.33 Then
                AddSchwerpunkt = True
                AddDefaultSchwerpunkt = True
            End If
        ElseIf front.AverageStrength >= 4.3 Then
            AddEnemyBottleneckToSchwerpunkt = True
            defaultSchwerpunkt = False
            If ai.VAR_ZONES_TYPE = 2 Then defaultSchwerpunkt = True
            If front.UnitCountRatio >= 0.4 Then
                AddSchwerpunkt = True
                AddDefaultSchwerpunkt = True
            End If
        ElseIf front.AverageStrength >= 4.0 Then
            AddDefaultSchwerpunkt = True
            AddEnemyBottleneckToSchwerpunkt = True
            If ai.VAR_ZONES_TYPE = 2 Then defaultSchwerpunkt = True
            If front.UnitCountRatio >= 0.5 Then
                AddSchwerpunkt = True
            End If
        Else
            AddDefaultSchwerpunkt = True
            defaultSchwerpunkt = True
            If front.UnitCountRatio >= 1 Then
                AddSchwerpunkt = True
            End If
        End If

        ' Each hex's Advance value is read before that same hex is zeroed, and a hex's score reads
        ' no other hex of this matrix, so zeroing during the scan does not change later scores.
        schwerpunktMatrix = Advance.Clone()
        ' When no own-front enemy supply matrix is set, the path trace further down reads the
        ' general enemySupply instead.
        If IsNothing(enemySupplyOwnFront) Then enemySupplyOwnFront = enemySupply

        Dim m As Integer
        Dim n As Integer
        Dim hexnbr As Integer
        Dim hexnbr2 As Integer
        Dim hexnbr3 As Integer
        Dim front5 As Integer
        Dim y3 As Integer

        ' possibleFrontlineHexes marks owner 2 hexes that touch an owner 1 hex at enemy distance
        ' 1. supply keeps, for each marked hex, the lowest FriendlySupply of such a neighbour that
        ' reaches it by road.
        Dim possibleFrontlineHexes As Integer(,) = New Integer(Width, Height) {}
        Dim supply As Integer(,) = New Integer(Width, Height) {}
        'setting the supply values to 999
        For m = 0 To Width
            For n = 0 To Height
                supply(m, n) = 999
            Next
        Next
        Dim onlyFront As Boolean = False
        ' In delegation mode the Location and road requirement for candidates is dropped and
        ' scores get the extra weighting below.
        If ai.doingDelegationAI Then onlyFront = True

        Dim maxVal As Integer = 0
        Dim maxschwerpunkt As Integer = -1

        Dim maxValAgg As Integer = 0
        Dim maxAggSchwerpunkt As Integer = -1
        For m = 0 To Me.Width
            For n = 0 To Me.Height
                If Me.enemyDistance.Value(m, n) = 1 Then
                    If Me.Owner.Value(m, n) = 1 Then
                        hexnbr = 1
                        Do
                            ' Neighbour numbers 1 to 6 map to side indexes 0 to 5 in RoadType,
                            ' RiverType and Bridge. The bounds test keeps indexes inside this
                            ' theater's 0..Width by 0..Height arrays.
                            hex = ai.game.HandyFunctionsObj.HexNeighbour(m, n, 0, hexnbr)
                            If hex.onmap = True And hex.x >= 0 And hex.y >= 0 And hex.x <= Me.Width And hex.y <= Me.Height Then
                                If Me.Owner.Value(hex.x, hex.y) = 2 Then
                                    possibleFrontlineHexes(hex.x, hex.y) = 1
                                    'at least one nbr of the hex that is not mine: so a possible frontline hex
                                    If supply(hex.x, hex.y) > Me.FriendlySupply.Value(m, n) Then
                                        ' Local m and n become map coordinates by adding Left and
                                        ' Top. Example: own supply 5 over a road gives the
                                        ' neighbour 5, or 10 if that side has a river without a
                                        ' bridge.
                                        If ai.game.Data.MapObj(0).HexObj(m + Left, n + Top).RoadType(hexnbr - 1) > -1 Then
                                            supply(hex.x, hex.y) = Me.FriendlySupply.Value(m, n)
                                            If ai.game.Data.MapObj(0).HexObj(m + Left, n + Top).RiverType(hexnbr - 1) > -1 AndAlso ai.game.Data.MapObj(0).HexObj(m + Left, n + Top).Bridge(hexnbr - 1) = False Then supply(hex.x, hex.y) = Me.FriendlySupply.Value(m, n) * 2
                                        End If
                                    End If
                                End If
                            End If
                            hexnbr += 1
                        Loop While hexnbr <= 6
                    End If
                End If
                ' Candidates need a Location and a road unless onlyFront is set. All other hexes
                ' go to the final Else and are zeroed.
                If ((ai.game.Data.MapObj(0).HexObj(m + Left, n + Top).Location > -1 Or onlyFront) And (onlyFront = True Or ai.game.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0))) Then
                    Dim DefensesSchwerpunkt As Integer = 0
                    Dim offensiveSchwerpunkt As Integer = 0
                    ' Example with every part on: Advance value 40, BaseEnemyMoveLimit 70 and
                    ' bottleneck 25 give defensive 40 + 10 + 10 = 60 and offensive 30 + 20 = 50.
                    ' The move-limit and bottleneck parts count only where the Advance value is
                    ' above 0.
                    If AddDefaultSchwerpunkt = True Then DefensesSchwerpunkt += Me.schwerpunktMatrix.Value(m, n)
                    If defaultSchwerpunkt = True And Me.schwerpunktMatrix.Value(m, n) > 0 Then
                        DefensesSchwerpunkt += CInt((100 - BaseEnemyMoveLimit.Value(m, n)) / 3)
                        offensiveSchwerpunkt += 100 - BaseEnemyMoveLimit.Value(m, n)
                    End If
                    If AddEnemyBottleneckToSchwerpunkt = True And Me.schwerpunktMatrix.Value(m, n) > 0 Then
                        DefensesSchwerpunkt += CInt(Math.Sqrt(EnemyBottleneckOwnFrontOnly.Value(m, n)) * 2)
                        offensiveSchwerpunkt += CInt(Math.Sqrt(EnemyBottleneckOwnFrontOnly.Value(m, n)) * 4)
                    End If
                    ' In delegation mode a road and a Location each triple the defensive score, so
                    ' 60 becomes 540. Own hexes are then cut to a thirtieth, and other hexes with
                    ' friendly distance above 1 are multiplied by its square root.
                    ' friendlyDistance is an ai-level matrix, so it takes map coordinates.
                    If onlyFront = True Then
                        If ai.game.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0) Then DefensesSchwerpunkt *= 3
                        If ai.game.Data.MapObj(0).HexObj(m + Left, n + Top).Location > -1 Then DefensesSchwerpunkt *= 3
                        If AddDefaultSchwerpunkt = True Then
                            If Me.Owner.Value(m, n) = 1 Then
                                DefensesSchwerpunkt = CInt(DefensesSchwerpunkt / 30)
                            ElseIf ai.friendlyDistance.Value(m + Left, n + Top) > 1 Then
                                DefensesSchwerpunkt = CInt(DefensesSchwerpunkt * Math.Sqrt(ai.friendlyDistance.Value(m + Left, n + Top)))
                            End If
                        End If
                    End If
                    ' Strict greater-than keeps the first hex found on ties. A hex that sets a new
                    ' defensive maximum is not tried as the offensive pick in the same pass, and
                    ' the offensive pick is tried only when AddSchwerpunkt is set.
                    If DefensesSchwerpunkt > maxVal Then
                        maxVal = DefensesSchwerpunkt
                        maxschwerpunkt = m
                        front5 = n
                        schwerpunktMatrix.Value(m, n) = 0
                    ElseIf offensiveSchwerpunkt > maxValAgg And AddSchwerpunkt Then
                        maxAggSchwerpunkt = m
                        y3 = n
                        maxValAgg = offensiveSchwerpunkt
                        schwerpunktMatrix.Value(m, n) = 0
                    Else
                        schwerpunktMatrix.Value(m, n) = 0
                    End If
                Else
                    schwerpunktMatrix.Value(m, n) = 0
                End If
            Next
        Next
        If maxschwerpunkt > -1 Then
            ' Both picks are seeded at 1000 on the now all-zero matrix before it is spread, so the
            ' values read in the next scan come from these seeds.
            schwerpunktMatrix.Value(maxschwerpunkt, front5) = 1000
            If maxAggSchwerpunkt > -1 Then schwerpunktMatrix.Value(maxAggSchwerpunkt, y3) = 1000
            If onlyFront = True Then
                Me.schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, Nothing, 1, True)
            Else
                Me.schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, Nothing, 1, False)
            End If
            ' The picks are reset so that the second scan can only choose possible frontline
            ' hexes.
            maxschwerpunkt = -1
            maxVal = 0
            maxAggSchwerpunkt = -1
            maxValAgg = 0
            For m = 0 To Me.Width
                For n = 0 To Me.Height
                    If possibleFrontlineHexes(m, n) = 1 Then
                        ' A defensive pick must be a frontline hex of this front whose road-supply
                        ' value is under VAR_SUPPLY_25PERCENT_RANGE, with a road unless onlyFront
                        ' is set. In delegation mode a front hex that fails the supply test can
                        ' still win at a quarter of its value.
                        If Me.FrontArea.Value(m, n) = front.FrontID And supply(m, n) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If Me.schwerpunktMatrix.Value(m, n) > maxVal Then
                                If ai.game.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0) Or onlyFront = True Then
                                    maxVal = Me.schwerpunktMatrix.Value(m, n)
                                    maxschwerpunkt = m
                                    front5 = n
                                End If
                            End If
                        ElseIf Me.FrontArea.Value(m, n) = front.FrontID And onlyFront = True And CInt(Me.schwerpunktMatrix.Value(m, n) / 4) > maxVal Then
                            If ai.game.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0) Or onlyFront = True Then
                                maxVal = CInt(Me.schwerpunktMatrix.Value(m, n) / 4)
                                maxschwerpunkt = m
                                front5 = n
                            End If
                        End If
                    End If
                Next
            Next
            ' Before the offensive pick is made, the defensive hex and everything within two steps
            ' of it are zeroed. Hexes three steps out are halved once for each path that reaches
            ' them. This pushes the offensive pick away from the defensive one.
            If AddSchwerpunkt = True And maxschwerpunkt > -1 Then
                schwerpunktMatrix.Value(maxschwerpunkt, front5) = 0
                For hexnbr = 1 To 6
                    hex = ai.game.HandyFunctionsObj.HexNeighbour(maxschwerpunkt, front5, 0, hexnbr)
                    If hex.onmap And hex.x >= 0 And hex.y >= 0 And hex.x <= Me.Width And hex.y <= Me.Height Then
                        schwerpunktMatrix.Value(hex.x, hex.y) = 0
                        For hexnbr2 = 1 To 6
                            hex2 = ai.game.HandyFunctionsObj.HexNeighbour(hex.x, hex.y, 0, hexnbr2)
                            If hex2.onmap And hex2.x >= 0 And hex2.y >= 0 And hex2.x <= Me.Width And hex2.y <= Me.Height Then
                                schwerpunktMatrix.Value(hex2.x, hex2.y) = 0
                                For hexnbr3 = 1 To 6
                                    hex3 = ai.game.HandyFunctionsObj.HexNeighbour(hex2.x, hex2.y, 0, hexnbr3)
                                    If hex3.onmap And hex3.x >= 0 And hex3.y >= 0 And hex3.x <= Me.Width And hex3.y <= Me.Height Then
                                        schwerpunktMatrix.Value(hex3.x, hex3.y) = CInt(schwerpunktMatrix.Value(hex3.x, hex3.y) / 2)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next hexnbr
                ' The offensive pick uses the same frontline, front and supply tests, and
                ' maxValAgg starts again at 0. If all remaining values are 0, no offensive hex is
                ' chosen.
                For m = 0 To Me.Width
                    For n = 0 To Me.Height
                        If possibleFrontlineHexes(m, n) = 1 Then
                            If Me.FrontArea.Value(m, n) = front.FrontID And supply(m, n) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                If Me.schwerpunktMatrix.Value(m, n) > maxValAgg Then
                                    If ai.game.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0) Or onlyFront = True Then
                                        maxValAgg = Me.schwerpunktMatrix.Value(m, n)
                                        maxAggSchwerpunkt = m
                                        y3 = n
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' The matrix is rebuilt from only the final picks, each seeded at 100 and spread with
            ' BaseEnemyMoveLimit passed in. If the second scan found no defensive hex, it stays
            ' all zero.
            schwerpunktMatrix.SetAllValuesTo(0)
            If maxschwerpunkt > -1 Then
                schwerpunktMatrix.Value(maxschwerpunkt, front5) = 100
                If maxAggSchwerpunkt > -1 Then schwerpunktMatrix.Value(maxAggSchwerpunkt, y3) = 100
                schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, BaseEnemyMoveLimit, 1, onlyFront)
                Dim maxx As Integer = 1
                If maxAggSchwerpunkt > -1 Then maxx = 2
                ' explored is shared by both traces, so a hex the first path marked counts as a
                ' revisit for the second.
                Dim explored As Boolean(,) = New Boolean(Me.Width, Me.Height) {}
                Dim v2 As Integer

                ' Each trace steps to the in-bounds neighbour with the smallest drop in
                ' enemySupplyOwnFront. If no neighbour is lower, it steps to the one with the
                ' smallest rise in friendlySupplyIdeal, scaled by 10. If neither exists, it stays
                ' in place.
                For v2 = 1 To maxx
                    Dim cleft As Integer = 0
                    Dim cright As Integer = 0
                    Dim maxMovePrioHex As Coordinate
                    If v2 = 1 Then
                        maxMovePrioHex.x = maxschwerpunkt
                        maxMovePrioHex.y = front5
                    Else
                        maxMovePrioHex.x = maxAggSchwerpunkt
                        maxMovePrioHex.y = y3
                    End If
                    maxMovePrioHex.onmap = True
                    While cleft = 0 And maxMovePrioHex.onmap = True
                        cright += 1
                        Dim cmin As Integer = 9999
                        Dim hexnbr7 As Integer = 0
                        For hexnbr = 1 To 6
                            hex3 = ai.game.HandyFunctionsObj.HexNeighbour(maxMovePrioHex.x, maxMovePrioHex.y, 0, hexnbr)
                            If hex3.onmap = True And hex3.x >= 0 And hex3.y >= 0 And hex3.x <= Me.Width And hex3.y <= Me.Height Then
                                If enemySupplyOwnFront.Value(hex3.x, hex3.y) < enemySupplyOwnFront.Value(maxMovePrioHex.x, maxMovePrioHex.y) Then
                                    If cmin > enemySupplyOwnFront.Value(maxMovePrioHex.x, maxMovePrioHex.y) - enemySupplyOwnFront.Value(hex3.x, hex3.y) Then
                                        cmin = enemySupplyOwnFront.Value(maxMovePrioHex.x, maxMovePrioHex.y) - enemySupplyOwnFront.Value(hex3.x, hex3.y)
                                        hexnbr7 = hexnbr
                                    End If
                                End If
                            End If
                        Next
                        If hexnbr7 = 0 Then
                            For hexnbr = 1 To 6
                                hex3 = ai.game.HandyFunctionsObj.HexNeighbour(maxMovePrioHex.x, maxMovePrioHex.y, 0, hexnbr)
                                If hex3.onmap = True And hex3.x >= 0 And hex3.y >= 0 And hex3.x <= Me.Width And hex3.y <= Me.Height Then
                                    If friendlySupplyIdeal.Value(hex3.x, hex3.y) > friendlySupplyIdeal.Value(maxMovePrioHex.x, maxMovePrioHex.y) Then
                                        If cmin > 10 * (friendlySupplyIdeal.Value(hex3.x, hex3.y) - friendlySupplyIdeal.Value(maxMovePrioHex.x, maxMovePrioHex.y)) Then
                                            cmin = 10 * (friendlySupplyIdeal.Value(hex3.x, hex3.y) - friendlySupplyIdeal.Value(maxMovePrioHex.x, maxMovePrioHex.y))
                                            hexnbr7 = hexnbr
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If hexnbr7 > 0 Then
                            maxMovePrioHex = ai.game.HandyFunctionsObj.HexNeighbour(maxMovePrioHex.x, maxMovePrioHex.y, 0, hexnbr7)
                            ' Only hexes the spread reached are changed. A first visit sets 200
                            ' minus the value, so 70 becomes 130, and later visits add 10.
                            If schwerpunktMatrix.Value(maxMovePrioHex.x, maxMovePrioHex.y) > 0 Then
                                If explored(maxMovePrioHex.x, maxMovePrioHex.y) = False Then

                                    schwerpunktMatrix.Value(maxMovePrioHex.x, maxMovePrioHex.y) = 200 - schwerpunktMatrix.Value(maxMovePrioHex.x, maxMovePrioHex.y)

                                    explored(maxMovePrioHex.x, maxMovePrioHex.y) = True
                                Else
                                    schwerpunktMatrix.Value(maxMovePrioHex.x, maxMovePrioHex.y) = schwerpunktMatrix.Value(maxMovePrioHex.x, maxMovePrioHex.y) + 10
                                End If
                            End If
                        End If
                        ' Steps go only to neighbours that passed the onmap test, so this counter
                        ' ends each trace after Width + Height + 1 passes.
                        If cright > Width + Height Then cleft = 1 'failsafe
                    End While
                Next

                For m = 0 To Me.Width
                    For n = 0 To Me.Height
                        ' Hexes outside this front are zeroed. Own hexes are divided by 1 plus
                        ' enemy distance, so 130 at distance 2 becomes CInt(130 / 3) = 43.
                        If Me.FrontArea.Value(m, n) = front.FrontID Then

                            If Me.Owner.Value(m, n) = 1 And enemyDistance.Value(m, n) > 0 Then
                                Me.schwerpunktMatrix.Value(m, n) = CInt(Me.schwerpunktMatrix.Value(m, n) / (1 + enemyDistance.Value(m, n)))
                            End If
                        Else
                            schwerpunktMatrix.Value(m, n) = 0
                        End If
                    Next
                Next

                Dim maskX As Integer
                Dim maskY As Integer

                ' TroopMaskpaths starts from the troop matrix. Non-owner-2 hexes with troops get
                ' 9999, owner 2 hexes with troops get 1, and Mask is set to 1 on empty non-owner-2
                ' hexes and on all owner 2 hexes. Three expand rounds then follow with values 1, 2
                ' and 3.
                Dim TroopMaskpaths As AIMatrix = Me.origAllTroops.Clone()
                Dim Mask As New AIMatrix(ai, Width, Height, Top, Left)
                For maskX = 0 To Me.Width
                    For maskY = 0 To Height
                        If Not Me.Owner.Value(maskX, maskY) = 2 Then
                            If TroopMaskpaths.Value(maskX, maskY) > 0 Then
                                TroopMaskpaths.Value(maskX, maskY) = 9999
                            Else : Mask.Value(maskX, maskY) = 1
                            End If
                        Else : If TroopMaskpaths.Value(maskX, maskY) > 0 Then TroopMaskpaths.Value(maskX, maskY) = 1
                            Mask.Value(maskX, maskY) = 1
                        End If
                    Next
                Next
                TroopMaskpaths.ExpandAndAddValueForAnyRegimeMask(1, Mask, True, 9999, False)

                TroopMaskpaths.ExpandAllNonZeroValuesForAnyRegime(1)
                TroopMaskpaths.SetValueXToValueY(10000, 9999)
                Mask.SetAllValuesToWithMask(0, TroopMaskpaths, 9999)
                TroopMaskpaths.ExpandAndAddValueForAnyRegimeMask(2, Mask, True, 9999, False)

                TroopMaskpaths.ExpandAllNonZeroValuesForAnyRegime(1)
                TroopMaskpaths.SetValueXToValueY(10000, 9999)
                Mask.SetAllValuesToWithMask(0, TroopMaskpaths, 9999)

                TroopMaskpaths.ExpandAndAddValueForAnyRegimeMask(3, Mask, True, 9999, False)
                Dim frontmovepoints As Integer = 0
                For m = 0 To Me.Width
                    For n = 0 To Height
                        ' Front membership here comes from the ai-wide FrontMatrix at real
                        ' coordinates, not from FrontArea.
                        If Me.ai.FrontMatrix.Value(Me.GetRealX(m), Me.Top + n) = Me.front.FrontID Then
                            ' frontmovepoints becomes the largest TroopMaskpaths value below 999
                            ' found next to an own hex of this front that holds troops.
                            If Me.origAllTroops.Value(m, n) > 0 And Me.Owner.Value(m, n) = 1 Then
                                For hexnbr = 1 To 6
                                    hex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(m, n, 0, hexnbr)
                                    If hex.onmap = True AndAlso hex.x <= Me.Width And hex.y <= Me.Height Then
                                        maskY = TroopMaskpaths.Value(hex.x, hex.y)
                                        If maskY < 999 And maskY > frontmovepoints Then
                                            frontmovepoints = maskY
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next

                If 0 > frontmovepoints Then frontmovepoints = 0


                ' Example: AverageStrength 4 gives maxValDist 2 and maxValDist2 about 1.414. A
                ' strength below 1 gives 1 for both, so the scaling below changes nothing.
                Dim maxValDist As Single = Math.Sqrt(Math.Max(1.0F, Me.front.AverageStrength * 1.0F))
                Dim maxValDist2 As Single = Math.Sqrt(maxValDist)
                Dim maxdist2 As Integer
                ' Mapping examples: 1 gives 1, 2 and 3 give 2, and 5 gives CInt(2.5) = 2 under VB
                ' banker's rounding. 0 or 6 give 1 and 3.
                If frontmovepoints = 1 Then
                    maxdist2 = 1
                ElseIf frontmovepoints = 2 Then
                    maxdist2 = 2
                ElseIf frontmovepoints = 3 Then
                    maxdist2 = 2
                Else : maxdist2 = Math.Max(1, CInt(frontmovepoints * 0.5))
                End If
                ' The averaged matrix replaces the field before the final weighting, so the
                ' weights apply to averaged values.
                Me.schwerpunktMatrix = Me.schwerpunktMatrix.AverageValuesForAnyRegime(1, False, False)


                For m = 0 To Me.Width
                    For n = 0 To Me.Height
                        If Me.FrontArea.Value(m, n) = front.FrontID Then
                            Dim dampHex As Boolean = False
                            ' dampHex marks hexes to damp: own hexes beyond maxdist2, or enemy and
                            ' nearby hexes whose enemy supply is at or above the 25 percent
                            ' range.
                            If Me.Owner.Value(m, n) = 1 And TroopMaskpaths.Value(m, n) > maxdist2 Then
                                dampHex = True
                            End If
                            ' This test uses strict less-than maxdist2 while the own-hex test uses
                            ' greater-than, so a hex whose value equals maxdist2 is damped only
                            ' through the owner 2 case.
                            If (Me.Owner.Value(m, n) = 2 Or
                                (TroopMaskpaths.Value(m, n) > 0 And TroopMaskpaths.Value(m, n) < maxdist2)) AndAlso Me.enemySupply.Value(m, n) >= Me.ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                dampHex = True
                            End If
                            ' Road hexes gain more or lose less than other hexes. With strength 4
                            ' and value 50: road 100, damped road 35, off road 71, damped off road
                            ' 25.
                            If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(m + Left, n + Top, 0) Then
                                If dampHex = True Then
                                    Me.schwerpunktMatrix.Value(m, n) = CInt(Me.schwerpunktMatrix.Value(m, n) / maxValDist2)
                                Else
                                    Me.schwerpunktMatrix.Value(m, n) = CInt(Me.schwerpunktMatrix.Value(m, n) * maxValDist)
                                End If
                            Else
                                If dampHex = True Then
                                    Me.schwerpunktMatrix.Value(m, n) = CInt(Me.schwerpunktMatrix.Value(m, n) / maxValDist)
                                Else
                                    Me.schwerpunktMatrix.Value(m, n) = CInt(Me.schwerpunktMatrix.Value(m, n) * maxValDist2)
                                End If
                            End If

                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The two front-area and total hex scores use owner 1 with allTroops and FriendlySupply, and
    ''' the two enemy ratios use owner 2 with troopsstrength and enemySupply.
    ''' </summary>
    Public Sub getInitialScores2()
        Me.InitHexes = GetInitialFrontAreaHexes(Me.allTroops, Me.Owner, 1, Me.FriendlySupply)
        Me.initHexesTot = GetInitialHexes(Me.allTroops, Me.Owner, 1, Me.FriendlySupply)
        Me.initEncRatio3 = GetTroopsRatioOutOfSupply(Me.enemySupply, Me.troopsstrength, Me.Owner, 2)
        Me.initEncRatio4 = GetTroopsFrontRatioOutOfSupply(Me.enemySupply, Me.troopsstrength, Me.Owner, 2)
    End Sub

    Public Sub GetInitialScores()
        ' FriendlySupplyAfterEnemyMove must be created before Setsupplymatrix fills it from
        ' ownerCopy. Ratios 5 and 6 use the current friendly supply, and ratios 1 and 2 use the
        ' recomputed one with the same cloned troops and owners.
        Me.FriendlySupplyAfterEnemyMove = New AIMatrix(ai, Width, Height, Top, Left)
        Me.initEncRatio5 = GetTroopsRatioOutOfSupply(Me.FriendlySupply, Me.allTroops, Me.Owner, 1)
        Me.initEncRatio6 = GetTroopsFrontRatioOutOfSupply(Me.FriendlySupply, Me.allTroops, Me.Owner, 1)

        Dim ownerCopy As AIMatrix = Me.Owner.Clone()
        Dim allTroopsCopy As AIMatrix = Me.allTroops.Clone()
        Me.InitTotalTroops = GetInitialTotalTroops(allTroopsCopy, ownerCopy, 1)
        Me.initFrontTroops = GetInitialFrontTroops(allTroopsCopy, ownerCopy, 1)

        Setsupplymatrix(Me.FriendlySupplyAfterEnemyMove, ownerCopy, 1, False, 0, -1, False)

        Me.initEncRatio1 = GetTroopsRatioOutOfSupply(Me.FriendlySupplyAfterEnemyMove, allTroopsCopy, ownerCopy, 1)
        Me.initEncRatio2 = GetTroopsFrontRatioOutOfSupply(Me.FriendlySupplyAfterEnemyMove, allTroopsCopy, ownerCopy, 1)
        ' UnitCounter -1 means no units, so each enemy hex of this front adds UnitCounter + 1. A
        ' counter of 2 adds 3.
        Me.initOrigEnemyUnits = 0
        Dim m As Integer
        Dim n As Integer
        For m = 0 To Me.Width
            For n = 0 To Me.Height
                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(m), Me.Top + n).UnitCounter > -1 Then
                    If Me.FrontArea.Value(m, n) = Me.front.FrontID And Me.Owner.Value(m, n) = 2 Then
                        Me.initOrigEnemyUnits += (Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(m), Me.Top + n).UnitCounter + 1)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sums tTroops over hexes where tOwner equals USEOWNER. The bounds come from tTroops, so
    ''' tOwner must be at least that large. Both matrices are only read, despite being passed ByRef.
    ''' </summary>
    Public Function GetInitialTotalTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim troops As Integer
        Dim total As Integer
        For x = 0 To tTroops.Width
            For y = 0 To tTroops.Height
                If tOwner.Value(x, y) = USEOWNER Then
                    troops = tTroops.Value(x, y)
                    total += troops
                End If
            Next
        Next
        Return total
    End Function

    ''' <summary>
    ''' Same sum, limited to hexes in this front's FrontArea, which is indexed with the tTroops
    ''' bounds.
    ''' </summary>
    Public Function GetInitialFrontTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim troops As Integer
        Dim total As Integer
        For x = 0 To tTroops.Width
            For y = 0 To tTroops.Height
                If tOwner.Value(x, y) = USEOWNER And Me.FrontArea.Value(x, y) = Me.front.FrontID Then
                    troops = tTroops.Value(x, y)
                    total += troops
                End If
            Next
        Next
        Return total
    End Function
End Class
