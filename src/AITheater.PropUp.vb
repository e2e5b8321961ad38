' Adds fictive strength to a troop matrix along the current front when own power well exceeds the
' enemy's, spreading it over a few road hexes. The method first checks the front's power ratios,
' then works out a unit count and a strength per unit. It builds a local map, subhex, that blocks
' hexes within two steps of hexes held by the regime whose turn it is. Nine placement passes
' follow, each with a lower reach threshold. Each placement writes into tTroops and raises
' EnemyMoveLimit and subhex around the chosen hex, so later passes skip or discount the hexes
' nearby.
Option Strict Off
Option Explicit On


Partial Public Class AITheater


    Public Sub propUpWithFantasticUnits(ByVal EnemyMoveLimit As AIMatrix, ByVal tTroops As AIMatrix, ByVal tOwner As AIMatrix)

        ' Own power under the front; the gates below and the average further down both use it.
        Dim fsum As Integer = front.GetPowerUnderFront(True)

        ' Any failed gate leaves every matrix untouched: too little fictive power, weak average
        ' strength, enemy power per front hex above a third of VAR_POWERPERENEMYHEX, or own power
        ' under six times the enemy's.
        If front.addedFictivePower <= front.enemyPower / 2 Then Exit Sub
        If front.AverageStrength < 4.3 Then Exit Sub 'Landsknecht
        If ai.VAR_POWERPERENEMYHEX / 3 < CInt(front.enemyPower / front.FrontHexes) Then Exit Sub
        If fsum / 6 < front.enemyPower Then Exit Sub

        'we have units already on front so fillup gaps only

        Dim unitCount As Integer = (front.units.counter + 1) / 3

        ' unitCount is (units+1)/3 rounded to the nearest integer, so 5 units give 1.67, which
        ' becomes 2, and a single unit gives 0. With 0, unitStrength stays 0 and no pass places
        ' anything.
        Dim unitStrength As Integer = 0
        If unitCount > 0 Then
            unitStrength = CInt(front.addedFictivePower / 2) / unitCount
        End If

        Dim AvaragePowerPerHex As Integer = 0

        If front.units.counter > -1 Then
            AvaragePowerPerHex = fsum / (front.units.counter + 1)
        End If

        ' Clamps the strength between a tenth and a third of fsum per front unit. For example,
        ' with fsum 900 and 3 units the average is 300, so the strength stays within 30..100.
        If unitStrength > AvaragePowerPerHex / 3 Then unitStrength = AvaragePowerPerHex / 3
        If unitStrength < AvaragePowerPerHex / 10 Then unitStrength = AvaragePowerPerHex / 10

        If unitCount > CInt(front.FrontHexes / 3) Then
            unitCount = front.FrontHexes / 3
        End If

        ' A single unit on a wide front is split into more, weaker units. On a front of 10 or more
        ' hexes, 1 unit becomes 3 with a ninth of the strength.
        If unitCount = 1 And front.FrontHexes >= 5 Then
            unitCount = 2
            unitStrength /= 3
        End If
        If unitCount = 2 And front.FrontHexes >= 10 Then
            unitCount = 3
            unitStrength /= 3
        End If


        ' subhex codes: 1 is blocked and 2 is adjacent, so both are excluded. Codes 3 and 4 divide
        ' a hex's value, and 0 leaves it unaffected.
        Dim subhex As New AIMatrix(ai, Width, Height, Top, Left)
        Dim moveLimit As Integer = 40

        Dim h, i As Integer

        For h = 0 To Width

            For i = 0 To Height

                ' Marks each hex of the current regime and its first ring as 1, and its second
                ' ring as 2. Only unset cells are filled, so the nearest mark wins.
                If ai.game.Data.MapObj(0).HexObj(h + Left, i + Top).Regime = ai.game.Data.Turn Then
                    subhex.Value(h, i) = 1 'High Priority Value
                    For d = 1 To 6
                        Dim nh As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(h, i, 0, d)
                        If nh.onmap And nh.x >= 0 And nh.y >= 0 And nh.x <= Width And nh.y <= Height Then
                            If subhex.Value(nh.x, nh.y) = 0 Then
                                subhex.Value(nh.x, nh.y) = 1

                                For d2 = 1 To 6
                                    Dim nh2 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(nh.x, nh.y, 0, d2)
                                    If nh2.onmap And nh2.x >= 0 And nh2.y >= 0 And nh2.x <= Width And nh2.y <= Height Then
                                        If subhex.Value(nh2.x, nh2.y) = 0 Then
                                            subhex.Value(nh2.x, nh2.y) = 2
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' i is reused as the pass counter. Each pass places at most one unit, so at most nine
        ' units are ever placed.
        For i = 1 To 9

            If unitCount > 0 Then
                Dim bestVal As Integer = 0
                Dim bestx, besty As Integer
                bestx = -1

                For h = 0 To Width

                    For i2 = 0 To Height

                        Dim val As Integer

                        ' The candidate must be in this front's attack or extra-defend area,
                        ' reachable within moveLimit, have tOwner 2, not be blocked by subhex, and
                        ' hold no troops yet.
                        If (FrontAreaForAttack.Value(h, i2) = front.FrontID Or frontAreaForExtraDefend.Value(h, i2) = front.FrontID) And TroopsReach.Value(h, i2) >= moveLimit And tOwner.Value(h, i2) = 2 And (subhex.Value(h, i2) = 0 Or subhex.Value(h, i2) > 2) Then

                            If ((vpMatrix.Value(h, i2) > 0 Or Advance.Value(h, i2) > 0) Or True) And (tTroops.Value(h, i2) < 1) Then

                                If ai.game.HandyFunctionsObj.HasHexRoad(h + Left, i2 + Top, 0) Then

                                    'available bottleneck priority: Dont change this first val assessment:
                                    val = Math.Max(Math.Max(0, schwerpunktMatrix.Value(h, i2)), Math.Max(Advance.Value(h, i2), vpMatrix.Value(h, i2))) * 100

                                    ' A hex three or four steps from an earlier placement keeps a
                                    ' third or a quarter of its value.
                                    If subhex.Value(h, i2) > 1 Then
                                        val = val / subhex.Value(h, i2)
                                    End If

                                    ' With enemy units present, hexes already marked above 20 in
                                    ' EnemyMoveLimit are rejected. This covers the placed hex and
                                    ' its first two rings.
                                    If EnemyUnitCounter > -1 Then
                                        If EnemyMoveLimit.Value(h, i2) > 20 Then
                                            val = -1
                                        End If

                                    End If

                                    ' Strict comparison, so on ties the first hex scanned (lowest
                                    ' column, then row) wins.
                                    If val > bestVal Then
                                        bestVal = val
                                        bestx = h
                                        besty = i2
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                ' Only a positive score places a unit, so hexes with every priority value at zero
                ' or below are never used.
                If bestVal > 0 And bestx > -1 Then
                    tTroops.Value(bestx, besty) += unitStrength
                    unitCount -= 1

                    subhex.Value(bestx, besty) = 1

                    If IsNothing(EnemyMoveLimit) = False Then
                        ' Each `+= x - value` raises the cell to exactly x: 50 at the hex, 40, 25
                        ' and 10 on rings one to three. Higher existing values are never lowered.
                        If 50 > EnemyMoveLimit.Value(bestx, besty) Then
                            EnemyMoveLimit.Value(bestx, besty) += 50 - EnemyMoveLimit.Value(bestx, besty)
                        End If
                        For d = 1 To 6
                            Dim nh As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(bestx, besty, 0, d)
                            If nh.onmap And nh.x >= 0 And nh.y >= 0 And nh.x <= Width And nh.y <= Height Then
                                If 40 > EnemyMoveLimit.Value(nh.x, nh.y) Then
                                    EnemyMoveLimit.Value(nh.x, nh.y) += 40 - EnemyMoveLimit.Value(nh.x, nh.y)
                                End If

                                ' The rings get subhex codes 2, 3 and 4, with a nearer, lower code
                                ' never overwritten. Ring one is therefore excluded, and rings two
                                ' and three are discounted by 3 and 4.
                                If subhex.Value(nh.x, nh.y) = 0 Or subhex.Value(nh.x, nh.y) > 2 Then
                                    subhex.Value(nh.x, nh.y) = 2
                                End If
                                For d2 = 1 To 6
                                    Dim nh2 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(nh.x, nh.y, 0, d2)
                                    If nh2.onmap And nh2.x >= 0 And nh2.y >= 0 And nh2.x <= Width And nh2.y <= Height Then
                                        If 25 > EnemyMoveLimit.Value(nh2.x, nh2.y) Then
                                            EnemyMoveLimit.Value(nh2.x, nh2.y) += 25 - EnemyMoveLimit.Value(nh2.x, nh2.y)
                                        End If


                                        If subhex.Value(nh2.x, nh2.y) = 0 Or subhex.Value(nh2.x, nh2.y) > 3 Then
                                            subhex.Value(nh2.x, nh2.y) = 3
                                        End If

                                        For d3 = 1 To 6
                                            Dim nh3 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(nh2.x, nh2.y, 0, d3)
                                            If nh3.onmap And nh3.x >= 0 And nh3.y >= 0 And nh3.x <= Width And nh3.y <= Height Then
                                                If 10 > EnemyMoveLimit.Value(nh3.x, nh3.y) Then
                                                    EnemyMoveLimit.Value(nh3.x, nh3.y) += 10 - EnemyMoveLimit.Value(nh3.x, nh3.y)
                                                End If
                                                If subhex.Value(nh3.x, nh3.y) = 0 Or subhex.Value(nh3.x, nh3.y) > 4 Then
                                                    subhex.Value(nh3.x, nh3.y) = 4
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If

                End If
            End If
            ' Integer rounding gives the reach thresholds 40, 30, 22, 16, 12, 9, 7, 5 and 4, so
            ' later passes accept hexes with less troop reach.
            moveLimit *= 3 / 4
        Next
    End Sub
End Class
