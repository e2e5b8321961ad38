' Picks a distance band behind this front to fall back to, writes retreat priorities into
' retreatBackup, and then measures how much friendly power sits on the near side of that line. A
' scratch matrix is seeded with friendly supply costs on front hexes that border friendly ground
' outside the front or lie on the theater edge, optionally trimmed around the best encirclement
' hex, expanded by ExpandAsSimplifiedSupplyRouteMatrix, and then read as bands of 1000. Per-band
' hex counts from Owner, ai.probableOwner and an expanded copy of Owner feed a score that is
' compared with front.AverageStrength. The chosen band fills riverLineSegment with sides 1 and 2
' and sets riverLineSegmentForce. When that force is 0, bridged river contacts with enemy hexes
' are marked instead.
Partial Public Class AITheater

    Sub ModifyRetreatBackup()
        Dim AreaSeaRailNetwork As AIMatrix
        Dim v, w As Integer
        Dim i As Integer
        Dim friendlysupplyretreat As AIMatrix
        ' smalltheater uses the theater's own size and offset, so it shares local indices with
        ' FrontArea, FriendlySupply and Owner, while absolute map lookups add Left and Top. A
        ' value of 9000 means unseeded and 9999 means outside this front.
        Dim smalltheater As New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        ' Starts at -1 so that the first encirclement score of 0 or more is recorded, which gives
        ' bestspotx and bestspoty a value whenever any front hex passes the supply test.
        Dim maxencirclevalue As Integer = -1
        Dim bestspotx As Integer
        Dim bestspoty As Integer
        Dim n, cell As Coordinate
        Dim bestoption As Integer
        Dim friendlyUnits() As Integer
        Dim enemyUnits() As Integer
        Dim AreaUs() As Integer
        Dim AreaEnemy() As Integer
        Dim considerEnemyDistance() As Boolean
        Dim considerFriendlyDistance() As Boolean
        Dim bestfriendlyVP() As Integer
        Dim currentValue As Integer
        Dim FoundEnemy As Boolean
        Dim unr As Integer
        Dim totalEDifference As Single
        Dim totalFDifference As Single
        Dim distancetranslate As Integer
        Dim needsreset As Boolean
        Dim areatotal As Integer
        Dim totalUs As Integer
        Dim totalEnemy As Integer
        Dim totalThisDistanceAreUs As Integer
        Dim totalThisDistanceAreEnemy As Integer
        Dim totalThisDistanceAreUsunsealed As Integer
        Dim totalThisDistanceAreEnemyunsealed As Integer
        Dim back As Integer
        Dim bestfront As Integer
        Dim currentbestvalue As Single
        Dim defnotfound As Boolean
        Dim threatmult As Single
        Dim eneunitfront2 As Integer
        Dim enear As Integer
        Dim forfront As Integer
        Dim hasfound As Boolean

        ' Both loops run from 0 to Width and from 0 to Height inclusive, as every scan in this
        ' method does. Each pass clears riverLineSegment, so segments from an earlier call do not
        ' survive when no band is chosen later.
        For v = 0 To Me.Width
            For w = 0 To Me.Height
                riverLineSegment.Value(v, w) = 0
                smalltheater.Value(v, w) = 9000
                If FrontArea.Value(v, w) = front.FrontID Then
                    'base score on supply lines
                    currentValue = Me.FriendlySupply.Value(v, w)
                    ' Only hexes within the 25 percent supply range can become seeds or candidates
                    ' for the encirclement spot.
                    If currentValue <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        'exclude all hexes that have full supply but are not connected to the front
                        FoundEnemy = False
                        ' A seed must border a friendly-owned hex (Owner 1) that lies outside this
                        ' front's area. HexNeighbour is called with directions 1 to 6 here, while
                        ' TempHexNeighbour later uses 0 to 5.
                        For i = 1 To 6
                            n = ai.game.HandyFunctionsObj.HexNeighbour(v, w, 0, i)
                            If n.onmap And n.x <= Me.Width And n.y <= Me.Height AndAlso FrontArea.Value(n.x, n.y) <> front.FrontID AndAlso Me.Owner.Value(n.x, n.y) = 1 Then
                                FoundEnemy = True
                            End If
                        Next
                        ' A hex with no such neighbour still counts when it sits on a theater
                        ' border and the map continues past that border, since the bordering
                        ' ground then lies outside the theater.
                        If Not FoundEnemy Then
                            If v = 0 And Me.Left > 0 Then
                                FoundEnemy = True
                            End If
                            If v = Me.Width And Me.Left + v < ai.game.Data.MapObj(0).MapWidth Then
                                FoundEnemy = True
                            End If
                            If w = 0 And Me.Top > 0 Then
                                FoundEnemy = True
                            End If
                            If w = Me.Height And Me.Top + w < ai.game.Data.MapObj(0).MapHeight Then
                                FoundEnemy = True
                            End If
                        End If
                        ' A hex with a supply value of 0 is always a seed, whatever its neighbours
                        ' are.
                        If Me.FriendlySupply.Value(v, w) = 0 Then
                            FoundEnemy = True
                        End If
                        ' The seed keeps its supply cost as its starting value, and that value
                        ' lies below 9000.
                        If FoundEnemy Then
                            smalltheater.Value(v, w) = Me.FriendlySupply.Value(v, w)
                        End If

                        currentValue = Me.Advance.Value(v, w)
                        'adjust current value for enemy distance
                        Dim tmpenemydistance As Integer
                        Dim temp As Integer
                        tmpenemydistance = Me.enemyDistance.Value(v, w)
                        ' The encirclement score is Advance times the enemy distance (at least 1),
                        ' damped sharply beyond distance 2. For example, Advance 10 gives 30 / 5 =
                        ' 6 at distance 3, 40 / 20 = 2 at distance 4, and 50 / 80 = 0.625, stored
                        ' as 1, at distance 5; from distance 6 on the score is 0.
                        temp = currentValue * Math.Max(1, tmpenemydistance)
                        If tmpenemydistance = 3 Then
                            temp = temp / 5
                        End If
                        If tmpenemydistance = 4 Then
                            temp = temp / 20
                        End If
                        If tmpenemydistance = 5 Then
                            temp = temp / 80
                        End If
                        If tmpenemydistance >= 6 Then
                            temp = 0
                        End If
                        ' The strict greater-than keeps the first hex scanned on ties, that is,
                        ' the lowest v and then the lowest w.
                        If temp > maxencirclevalue Then
                            maxencirclevalue = temp
                            bestspotx = v
                            bestspoty = w
                        End If
                    End If

                    If Not IsNothing(ai.probableOwner) Then
                        'if hexes are marked 2 (deep holds)
                        If ai.probableOwner.Value(v + Me.Left, w + Me.Top) = 2 Then
                            smalltheater.Value(v, w) = 9000
                        End If
                    End If

                Else
                    ' Hexes outside this front get 9999, which keeps them out of every band and
                    ' out of segment 2 later.
                    smalltheater.Value(v, w) = 9999
                End If
            Next
        Next

        'remove all supply hexes behind enemy lines back to the hex that contributed most to encirclement
        If maxencirclevalue > 0 And ai.VAR_DC5_ALGO_ALLOWED > 0 Then
            ' This step runs only when some hex scored above 0 and ai.VAR_DC5_ALGO_ALLOWED is
            ' above 0. It drops every seed whose supply cost is lower than that of the best
            ' encirclement hex. For example, if that hex has supply 12, a seed with 8 is reset to
            ' 9000 and a seed with 15 stays.
            For v = 0 To Me.Width
                For w = 0 To Me.Height
                    If smalltheater.Value(v, w) < 9000 AndAlso Me.FriendlySupply.Value(v, w) < Me.FriendlySupply.Value(bestspotx, bestspoty) Then
                        smalltheater.Value(v, w) = 9000
                    End If
                Next
            Next
        End If

        ' From here on smalltheater is read only as bands. Band k holds values strictly between
        ' k*1000 and (k+1)*1000, so a value that is an exact multiple of 1000 falls in no band.
        smalltheater.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Me.Owner, 1, True, True, False, 0, False, 1, 1000, Nothing, -1, -1, -1, -1)
        ' A value of 2 in AreaSeaRailNetwork later makes a hex count as enemy area in the
        ' probable-owner tallies, whatever ai.probableOwner says.
        AreaSeaRailNetwork = Me.Owner.Clone
        AreaSeaRailNetwork.SetAllValuesNotValueXTo(0, 2)
        ' friendlysupplyretreat is derived from FrontArea and this front's ID, and it serves only
        ' as the mask for expanding AreaSeaRailNetwork.
        friendlysupplyretreat = Me.FrontArea.Clone
        friendlysupplyretreat.ExpandValueForAnyRegime(1, -1, False)
        friendlysupplyretreat.SetAllValuesNotValueXTo(0, front.FrontID)
        AreaSeaRailNetwork.ExpandValueForSameRegimeWithinMaskWithExtraRiverCost(friendlysupplyretreat, 2, True)

        ' These are per-band tables indexed by band number. Their 100 slots leave room for the
        ' reads at back + 1 and bestoption + 1 past the last band filled, and unfilled slots stay
        ' 0 or False.
        ReDim considerEnemyDistance(99)
        ReDim friendlyUnits(99)
        ReDim AreaEnemy(99)
        ReDim enemyUnits(99)
        ReDim AreaUs(99)
        ReDim considerFriendlyDistance(99)
        ReDim bestfriendlyVP(99)

        ' needsreset also acts as a continue flag: band k is scanned only if band k - 1 held at
        ' least one hex. The first empty band therefore ends the tallying, and all later bands
        ' keep zeros.
        needsreset = True
        areatotal = 0
        totalUs = 0
        totalEnemy = 0

        'for each distance band
        For distancetranslate = 0 To 8
            If needsreset Then
                needsreset = False
                totalThisDistanceAreUsunsealed = 0
                totalThisDistanceAreEnemyunsealed = 0
                totalThisDistanceAreUs = 0
                totalThisDistanceAreEnemy = 0

                For v = 0 To Me.Width
                    For w = 0 To Me.Height
                        If FrontArea.Value(v, w) = front.FrontID Then
                            ' areatotal is counted once, in the band-0 pass, as every front hex
                            ' with a value below 9000 after expansion. It scales the enemy
                            ' tolerance below.
                            If distancetranslate = 0 And smalltheater.Value(v, w) < 9000 Then
                                areatotal = areatotal + 1
                            End If
                            If smalltheater.Value(v, w) > distancetranslate * 1000 And smalltheater.Value(v, w) < (distancetranslate + 1) * 1000 Then
                                needsreset = True
                                ' The unsealed tallies follow the Owner matrix (1 ours, 2 enemy)
                                ' and also add to totalUs and totalEnemy, which run across all
                                ' bands.
                                If Owner.Value(v, w) = 1 Then
                                    totalThisDistanceAreUsunsealed = totalThisDistanceAreUsunsealed + 1
                                    totalUs = totalUs + 1
                                ElseIf Owner.Value(v, w) = 2 Then
                                    totalThisDistanceAreEnemyunsealed = totalThisDistanceAreEnemyunsealed + 1
                                    totalEnemy = totalEnemy + 1
                                End If
                                ' The probable-owner tallies and each band's best VP are taken
                                ' only when ai.probableOwner exists. Otherwise AreaUs, AreaEnemy
                                ' and bestfriendlyVP stay 0 for every band.
                                If Not IsNothing(ai.probableOwner) Then
                                    If ai.probableOwner.Value(v + Left, w + Top) = 1 And Not AreaSeaRailNetwork.Value(v, w) = 2 Then
                                        totalThisDistanceAreUs = totalThisDistanceAreUs + 1
                                        If ai.game.Data.MapObj(0).HexObj(v + Left, w + Top).VP > bestfriendlyVP(distancetranslate) Then
                                            bestfriendlyVP(distancetranslate) = ai.game.Data.MapObj(0).HexObj(v + Left, w + Top).VP
                                        End If
                                    ElseIf ai.probableOwner.Value(v + Left, w + Top) = 2 Or AreaSeaRailNetwork.Value(v, w) = 2 Then
                                        totalThisDistanceAreEnemy = totalThisDistanceAreEnemy + 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' friendlyUnits and enemyUnits store counts of hexes by Owner, while AreaUs and
                ' AreaEnemy store the probable-owner hex counts.
                enemyUnits(distancetranslate) = totalThisDistanceAreEnemyunsealed
                friendlyUnits(distancetranslate) = totalThisDistanceAreUsunsealed
                AreaEnemy(distancetranslate) = totalThisDistanceAreEnemy
                AreaUs(distancetranslate) = totalThisDistanceAreUs

                ' A band is tolerable on the enemy side when it holds friendly hexes and its enemy
                ' hexes number at most CInt(areatotal / 15). With areatotal 45, the limit is 3
                ' enemy hexes.
                If totalThisDistanceAreUsunsealed > 0 And totalThisDistanceAreEnemyunsealed <= CInt(areatotal / 15) Then
                    considerEnemyDistance(distancetranslate) = True
                End If
                If totalThisDistanceAreUs > 0 And totalThisDistanceAreEnemy <= CInt(areatotal / 15) Then
                    considerFriendlyDistance(distancetranslate) = True
                End If
            End If
        Next

        back = -1
        bestfront = -1
        currentbestvalue = 1
        bestoption = -1
        defnotfound = False
        For distancetranslate = 0 To 9
            ' A band qualifies when it holds more than a tenth of all enemy hexes or more than a
            ' fifth of all friendly hexes. For example, with totalUs 50 it needs 11 friendly
            ' hexes.
            If enemyUnits(distancetranslate) > totalEnemy / 10 Or friendlyUnits(distancetranslate) > totalUs / 5 Then
                ' back becomes the highest qualifying band reached before the first qualifying
                ' band that fails considerEnemyDistance. After that failure, defnotfound freezes
                ' back.
                If considerEnemyDistance(distancetranslate) And Not defnotfound Then
                    back = distancetranslate
                End If
                If Not considerEnemyDistance(distancetranslate) Then
                    defnotfound = True
                End If
                ' The second test holds for any count of zero or more, so bestfront ends as the
                ' highest qualifying band.
                If friendlyUnits(distancetranslate) > 0 Or enemyUnits(distancetranslate) >= 0 Then
                    bestfront = distancetranslate
                End If
            End If
        Next

        ' Whenever back is set, bestfront is at least back, because both are set on the same
        ' qualifying band.
        If back > -1 And bestfront >= back Then
            ' Scoring starts at 1, and a fall-back band whose probable-owner counts are not
            ' tolerable adds 0.5.
            If Not considerFriendlyDistance(back) Then
                currentbestvalue = currentbestvalue + 0.5F
            End If
            ' Adds up to 0.5 when many of the next band's Owner-friendly hexes are not probably
            ' friendly. For example, AreaUs 15 against friendlyUnits 40 gives 1 - 0.375 = 0.625,
            ' which is over 0.5 with more than 10 hexes, so the score gains 0.5. Larger bands need
            ' only smaller gaps.
            If friendlyUnits(back + 1) > 0 And AreaUs(back + 1) > 0 And AreaUs(back + 1) < friendlyUnits(back + 1) Then
                totalEDifference = (AreaUs(back + 1) / friendlyUnits(back + 1))
                totalEDifference = 1 - totalEDifference
                If totalEDifference > 0.5 And AreaUs(back + 1) > 10 Then
                    currentbestvalue = currentbestvalue + 0.5F
                ElseIf totalEDifference > 0.25 And AreaUs(back + 1) > 20 Then
                    currentbestvalue = currentbestvalue + 0.4F
                ElseIf totalEDifference > 0.1 And AreaUs(back + 1) > 40 Then
                    currentbestvalue = currentbestvalue + 0.3F
                ElseIf totalEDifference > 0.05 And AreaUs(back + 1) > 80 Then
                    currentbestvalue = currentbestvalue + 0.2F
                End If
            End If
            ' Adds 0.5 when the best VP in this band is at least that of the band beyond it.
            ' Without probableOwner both values are 0, so the bonus is then always given.
            If bestfriendlyVP(back) >= bestfriendlyVP(back + 1) Then
                currentbestvalue = currentbestvalue + 0.5F
            End If
            ' Scales the score by how far this band's friendly hex count exceeds the next band's
            ' probable-friendly count. For example, 30 against 10 misses 80 and 40 but meets
            ' CInt(25) = 25, giving a factor of 1.3; below parity the score shrinks by a factor of
            ' 0.8.
            If friendlyUnits(back) >= AreaUs(back + 1) * 8 Then
                currentbestvalue = currentbestvalue * 1.5F
            ElseIf friendlyUnits(back) >= AreaUs(back + 1) * 4 Then
                currentbestvalue = currentbestvalue * 1.4F
            ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 2.5) Then
                currentbestvalue = currentbestvalue * 1.3F
            ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 1.7) Then
                currentbestvalue = currentbestvalue * 1.2F
            ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 1.33) Then
                currentbestvalue = currentbestvalue * 1.1F
            ElseIf friendlyUnits(back) >= AreaUs(back + 1) * 1 Then
                currentbestvalue = currentbestvalue * 1
            Else
                currentbestvalue = currentbestvalue * 0.8F
            End If
            ' Only when ai.VAR_ZONES_TYPE is 2 does a low front.UnitCountRatio add up to 1.5,
            ' which raises the chance that this band is chosen.
            If Me.ai.VAR_ZONES_TYPE = 2 Then
                If front.UnitCountRatio < 0.1 Then
                    currentbestvalue = currentbestvalue + 1.5F
                ElseIf front.UnitCountRatio < 0.2 Then
                    currentbestvalue = currentbestvalue + 1
                ElseIf front.UnitCountRatio < 0.33 Then
                    currentbestvalue = currentbestvalue + 0.5F
                ElseIf front.UnitCountRatio < 0.5 Then
                    currentbestvalue = currentbestvalue + 0.35F
                ElseIf front.UnitCountRatio < 0.66 Then
                    currentbestvalue = currentbestvalue + 0.2F
                End If
            End If
            currentbestvalue = currentbestvalue + 0.4F
            ' Worked example: 1 + 0.5 + 0.5 + 0.5 = 2.5, times 1.3 = 3.25, plus 0.4 = 3.65. Band
            ' back is therefore chosen when front.AverageStrength is 3.65 or less.
            If currentbestvalue >= front.AverageStrength Then
                bestoption = back
            Else
                'if the above failed, try the next band
                back = back + 1

                ' The retry scores band back + 1 the same way, but without the zones-type bonus or
                ' the final 0.4, and only if bestfront reaches the band after it. If this also
                ' fails, bestoption stays -1 and no retreat values are written.
                currentbestvalue = 1
                If bestfront >= back + 1 Then
                    If Not considerFriendlyDistance(back) Then
                        currentbestvalue = currentbestvalue + 0.5F
                    End If
                    If friendlyUnits(back + 1) > 0 And AreaUs(back + 1) > 0 And AreaUs(back + 1) < friendlyUnits(back + 1) Then
                        totalFDifference = (AreaUs(back + 1) / friendlyUnits(back + 1))
                        totalFDifference = 1 - totalFDifference
                        If totalFDifference > 0.5 And AreaUs(back + 1) > 10 Then
                            currentbestvalue = currentbestvalue + 0.5F
                        ElseIf totalFDifference > 0.25 And AreaUs(back + 1) > 20 Then
                            currentbestvalue = currentbestvalue + 0.4F
                        ElseIf totalFDifference > 0.1 And AreaUs(back + 1) > 40 Then
                            currentbestvalue = currentbestvalue + 0.3F
                        ElseIf totalFDifference > 0.05 And AreaUs(back + 1) > 80 Then
                            currentbestvalue = currentbestvalue + 0.2F
                        End If
                    End If
                    If bestfriendlyVP(back) >= bestfriendlyVP(back + 1) Then
                        currentbestvalue = currentbestvalue + 0.5F
                    End If
                    If friendlyUnits(back) >= AreaUs(back + 1) * 8 Then
                        currentbestvalue = currentbestvalue * 1.5F
                    ElseIf friendlyUnits(back) >= AreaUs(back + 1) * 4 Then
                        currentbestvalue = currentbestvalue * 1.4F
                    ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 2.5) Then
                        currentbestvalue = currentbestvalue * 1.3F
                    ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 1.7) Then
                        currentbestvalue = currentbestvalue * 1.2F
                    ElseIf friendlyUnits(back) >= CInt(AreaUs(back + 1) * 1.33) Then
                        currentbestvalue = currentbestvalue * 1.1F
                    ElseIf friendlyUnits(back) >= AreaUs(back + 1) * 1 Then
                        currentbestvalue = currentbestvalue * 1
                    Else
                        currentbestvalue = currentbestvalue * 0.8F
                    End If
                    If currentbestvalue >= front.AverageStrength Then
                        bestoption = back
                    End If
                End If
            End If
        End If

        ' Everything below needs a chosen band. Otherwise riverLineSegment stays as cleared above,
        ' and riverLineSegmentForce keeps whatever value it had on entry.
        If bestoption > -1 Then
            'threat of being encircled
            threatmult = 1
            ' threatmult falls as the chosen band's probable-friendly area dwarfs that of the next
            ' band. For example, AreaUs 50 against 5 fails the test against 100 but beats 45, so
            ' threatmult is 0.15; it scales the strength test for hexes beyond the band.
            If AreaUs(bestoption) > AreaUs(bestoption + 1) * 20 Then
                threatmult = 0.08
            ElseIf AreaUs(bestoption) > AreaUs(bestoption + 1) * 9 Then
                threatmult = 0.15
            ElseIf AreaUs(bestoption) > AreaUs(bestoption + 1) * 6 Then
                threatmult = 0.25
            ElseIf AreaUs(bestoption) > AreaUs(bestoption + 1) * 4 Then
                threatmult = 0.4
            ElseIf AreaUs(bestoption) > AreaUs(bestoption + 1) * 2 Then
                threatmult = 0.7
            End If

            For v = 0 To Me.Width
                For w = 0 To Me.Height
                    ' Only front hexes closer than 8 to the enemy are marked.
                    If FrontArea.Value(v, w) = front.FrontID And enemyDistance.Value(v, w) < 8 Then
                        ' A hex inside the chosen band that touches a hex of the next band gets
                        ' 25, unless it already holds more than 100.
                        If smalltheater.Value(v, w) > bestoption * 1000 And smalltheater.Value(v, w) < (bestoption + 1) * 1000 Then
                            'if a neighbour lies in the next band, this hex is a second choice
                            currentValue = 0
                            For i = 0 To 5
                                cell = ai.TempHexNeighbour(v, w, i)

                                If cell.onmap And cell.x <= Me.Width And cell.y <= Me.Height AndAlso smalltheater.Value(cell.x, cell.y) > (bestoption + 1) * 1000 And smalltheater.Value(cell.x, cell.y) < (bestoption + 2) * 1000 Then
                                    currentValue = 1
                                    Exit For
                                End If
                            Next
                            If currentValue = 1 Then
                                If retreatBackup.Value(v, w) <= 100 Then
                                    retreatBackup.Value(v, w) = 25
                                End If
                            End If
                        ElseIf smalltheater.Value(v, w) > (bestoption + 1) * 1000 AndAlso (retreatBackup.Value(v, w) = 0 Or retreatBackup.Value(v, w) = 100) Then
                            ' Front hexes beyond the chosen band, which can include unseeded 9000
                            ' hexes, get a value only when retreatBackup is 0 or 100. Stance 1
                            ' forces 999; otherwise, for example, AverageStrength 2,
                            ' UnitCountRatio 0.5 and threatmult 0.7 give 0.7, which is below 1, so
                            ' the hex also gets 999.
                            If front.Stance = 1 Then
                                'mandatory retreat
                                retreatBackup.Value(v, w) = 999
                            ElseIf front.AverageStrength * front.UnitCountRatio * threatmult < 1 Then
                                retreatBackup.Value(v, w) = 999
                            ElseIf front.AverageStrength < 2.2 Or front.UnitCountRatio < 0.66 Then
                                retreatBackup.Value(v, w) = 500
                            ElseIf front.AverageStrength < 3 Or front.UnitCountRatio < 0.75 Then
                                retreatBackup.Value(v, w) = 250
                            ElseIf front.AverageStrength >= 3 Then
                                retreatBackup.Value(v, w) = 100
                            Else
                                retreatBackup.Value(v, w) = 200
                            End If
                        End If
                    End If
                Next
            Next

            ' forfront starts at 1, which keeps the divisor below at least 1 when unit powers are
            ' non-negative.
            eneunitfront2 = 0
            enear = 0
            forfront = 1

            ' Segment 1 covers the chosen band and everything nearer, including 0 and exact
            ' multiples of 1000 below it. Segment 2 covers the rest below 9999, so 9999 hexes stay
            ' 0.
            For v = 0 To Me.Width
                For w = 0 To Me.Height
                    If smalltheater.Value(v, w) < 1000 * (bestoption + 1) Then
                        'segment 1
                        riverLineSegment.Value(v, w) = 1
                    ElseIf smalltheater.Value(v, w) < 9999 Then
                        'segment 2
                        riverLineSegment.Value(v, w) = 2
                    End If
                Next
            Next
            ' Unit positions become theater indices by subtracting Left and Top, and only units
            ' within the 75 percent supply range count. Power on segment 1 goes to eneunitfront2,
            ' power on segment 2 within enemy distance 1 to 5 goes to enear, and all other counted
            ' power goes to forfront.
            For i = 0 To front.units.counter
                unr = front.units.unr(i)
                If FriendlySupply.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) = 1 Then
                        eneunitfront2 = eneunitfront2 + ai.game.Data.UnitObj(unr).TempUnitPower
                    ElseIf riverLineSegment.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) = 2 Then
                        If enemyDistance.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) < 6 And enemyDistance.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) > 0 Then
                            enear = enear + ai.game.Data.UnitObj(unr).TempUnitPower
                        Else
                            forfront = forfront + ai.game.Data.UnitObj(unr).TempUnitPower
                        End If
                    Else
                        forfront = forfront + ai.game.Data.UnitObj(unr).TempUnitPower
                    End If
                End If
            Next

            ' front.artUnits is tallied with the same rules as front.units.
            For i = 0 To front.artUnits.counter
                unr = front.artUnits.unr(i)
                If FriendlySupply.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) = 1 Then
                        eneunitfront2 = eneunitfront2 + ai.game.Data.UnitObj(unr).TempUnitPower
                    ElseIf riverLineSegment.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) = 2 Then
                        If enemyDistance.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) < 6 And enemyDistance.Value(ai.game.Data.UnitObj(unr).X - Left, ai.game.Data.UnitObj(unr).Y - Top) > 0 Then
                            enear = enear + ai.game.Data.UnitObj(unr).TempUnitPower
                        Else
                            forfront = forfront + ai.game.Data.UnitObj(unr).TempUnitPower
                        End If
                    Else
                        forfront = forfront + ai.game.Data.UnitObj(unr).TempUnitPower
                    End If
                End If
            Next
            ' The force is the percentage of counted power that is not near the enemy beyond the
            ' line. For example, eneunitfront2 30, forfront 10 and enear 60 give 100 * 40 / 100 =
            ' 40.
            riverLineSegmentForce = 100 * (eneunitfront2 + forfront) / (enear + eneunitfront2 + forfront)

        End If
        ' When riverLineSegmentForce is 0, riverLineSegment is rebuilt from direct contacts: our
        ' front hexes within 3 of enemy units that border enemy-owned hexes.
        If riverLineSegmentForce = 0 Then
            hasfound = False
            riverLineSegment.SetAllValuesTo(0)

            For v = 0 To Me.Width
                For w = 0 To Me.Height
                    If Owner.Value(v, w) = 1 AndAlso FrontArea.Value(v, w) = front.FrontID AndAlso enemyUnitDistance.Value(v, w) <= 3 Then
                        For i = 0 To 5
                            n = ai.TempHexNeighbour(v, w, i)
                            ' The same direction index i also picks the hex side read from
                            ' RiverType and Bridge on our hex.
                            If n.onmap AndAlso n.x >= 0 AndAlso n.y >= 0 AndAlso n.x <= Width AndAlso n.y <= Height AndAlso Owner.Value(n.x, n.y) = 2 Then
                                'look whether there is a bridged river between them
                                If map.HexObj(GetRealX(v), w + Top).RiverType(i) > -1 AndAlso map.HexObj(GetRealX(v), w + Top).Bridge(i) Then
                                    ' Our hex becomes side 1 and the enemy neighbour becomes side
                                    ' 2, and several contacts can be marked in one pass.
                                    riverLineSegment.Value(v, w) = 1
                                    riverLineSegment.Value(n.x, n.y) = 2
                                    hasfound = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' Any bridged contact sets the force to 100. With none found, the force stays 0 and
            ' riverLineSegment stays all 0.
            If hasfound Then
                'the enemy is directly adjacent to the current front via a bridge
                riverLineSegmentForce = 100
            End If
        End If
    End Sub

End Class
