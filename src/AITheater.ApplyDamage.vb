Option Strict On

Partial Public Class AITheater

    ''' <summary>
    ''' One column of the first pass of GetEnemyMove (run by Parallel.For): fills damageMatrix(col, y)
    ''' with the owner-2 strength able to strike each active owner-1 hex of column col. It follows the
    ''' first pass of GetEnemyMove_backup and writes only its own column.
    ''' </summary>
    Private Sub ApplyDamage(ByVal col As Integer, ByVal damageMatrix(,) As Integer, ByVal moveActiveMask(,) As Boolean, ByVal tOwner As AIMatrix, ByVal tTroops As AIMatrix, ByVal DiminishForMultipleTarget As Boolean, ByVal RANGE As Integer, ByVal notAdjustedForEnemyMoveMatrix As Boolean, ByVal skipRiverAndSuchChecks As Boolean)
        ' X indexes the theater matrix while realX is the map column from GetRealX, and map rows
        ' are Y + Top. Only damageMatrix(X, ·) is written, so calls for different columns never
        ' touch the same cell.
        Dim X As Integer = col
        Dim realX As Integer = GetRealX(X)
        Dim x1, y1, ThisCounter, whatNow, TempActVal, RiverLoc, RiverBonus, DefenderTroops, ExtraRatio As Integer
        Dim Ratio As Single
        Dim Diminish, RiverFound As Boolean

        For Y As Integer = 0 To Height
            ' Inactive hexes and hexes not owned by side 1 are skipped, so their damage cell keeps
            ' whatever value it already had.
            If Not moveActiveMask(X, Y) OrElse tOwner.Value(X, Y) <> 1 Then Continue For
            ' Matrix coordinates of the six neighbours (-1 when outside the theater); index 6 is the hex itself.
            Dim nx(6), ny(6) As Integer
            ' Neighbours are found on the map and then converted back to matrix cells. Any
            ' neighbour off the map or outside 0..Width / 0..Height keeps nx = -1, and both passes
            ' below skip it.
            For Iy As Integer = 0 To 5
                Dim n As Coordinate = AIMatrix.MapNeighbour(ai, realX, Y + Top, Iy)
                nx(Iy) = -1
                If n.onmap Then
                    x1 = GetMatrixX(n.x)
                    y1 = n.y - Top
                    If x1 >= 0 And x1 <= Width And y1 >= 0 And y1 <= Height Then
                        nx(Iy) = x1
                        ny(Iy) = y1
                    End If
                End If
            Next
            nx(6) = X
            ny(6) = Y

            Diminish = DiminishForMultipleTarget
            ' A bottleneck of 66 or more turns diminishing off, so every attacking side counts fully.
            If FriendlyBottleneck.Value(X, Y) >= 66 Then Diminish = False
            DefenderTroops = 0
            Ratio = 1
            ExtraRatio = 0
            RiverFound = False
            ' ExtraRatio sums side-2 troops next to the hex. DefenderTroops sums the hex's own
            ' troops weighted by (RANGE+1)/RANGE, plus reduced support from side-1 neighbours.
            ' With RANGE 2, 10 troops in the hex add CInt(10 * 1.5) = 15.
            If Diminish Then
                For Iy As Integer = 0 To 6
                    If nx(Iy) = -1 Then Continue For
                    x1 = nx(Iy)
                    y1 = ny(Iy)
                    If tTroops.Value(x1, y1) <= 0 Then Continue For
                    ' ThisCounter is the distance from the hex: 0 for the hex itself and 1 for a
                    ' neighbour. A neighbour's weight (RANGE+1-1)/RANGE is therefore always 1.
                    ThisCounter = If(Iy = 6, 0, 1)
                    If ThisCounter > RANGE Then Continue For
                    If tOwner.Value(x1, y1) = 2 Then
                        ExtraRatio += CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE))
                    ElseIf tOwner.Value(x1, y1) = 1 Then
                        If ThisCounter = 0 Then
                            DefenderTroops += CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE))
                        Else
                            ' Neighbour support falls with the roads of the hex itself; a VP hex,
                            ' a Location2 or four roads set RiverFound instead.
                            whatNow = ai.game.HandyFunctionsObj.HexRoadCount(realX, Y + Top, 0)
                            If ai.game.Data.MapObj(0).HexObj(realX, Y + Top).VP > 0 Then
                                RiverFound = True
                            ElseIf ai.game.Data.MapObj(0).HexObj(realX, Y + Top).Location2 > -1 Then
                                RiverFound = True
                            ElseIf whatNow >= 4 Then
                                RiverFound = True
                            ElseIf whatNow = 3 Then
                                DefenderTroops += CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 12)))
                            ElseIf whatNow > 0 Then
                                DefenderTroops += CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 4)))
                            Else
                                DefenderTroops += CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / (RANGE * 2)))
                            End If
                        End If
                    End If
                Next
                ' Ratio is attacking strength over defending strength, clamped to 0.3..1.
                ' ExtraRatio 6 against DefenderTroops 20 gives 0.3. When DefenderTroops is 0,
                ' Ratio stays 1.
                If DefenderTroops > 0 Then
                    Ratio = CSng(ExtraRatio / DefenderTroops)
                    If Ratio > 1 Then Ratio = 1
                    If Ratio < 0.3 Then Ratio = 0.3F
                End If
            End If

            ' The hex itself faces no side, so only the six neighbours strike; each is one step away.
            If (ExtraRatio > 0 Or Not Diminish) And RANGE >= 1 Then
                For Iy As Integer = 0 To 5
                    If nx(Iy) = -1 Then Continue For
                    x1 = nx(Iy)
                    y1 = ny(Iy)
                    If tOwner.Value(x1, y1) <> 2 Then Continue For
                    ThisCounter = 1
                    TempActVal = Iy
                    ' A side-2 neighbour counts only if at least one holds: the front is
                    ' defensive, the enemy can come from that direction, the enemy-move adjustment
                    ' is off, or RiverFound was set.
                    If front.Stance = DC2Enumerations.FrontStance.Defensive OrElse enemyMoveFrom(TempActVal).Value(X, Y) > 0 OrElse notAdjustedForEnemyMoveMatrix OrElse RiverFound Then
                        ' Each product rounds to an Integer before the next step.
                        DefenderTroops = CInt(tTroops.Value(x1, y1) * ((RANGE + 1 - ThisCounter) / RANGE))
                        DefenderTroops = CInt(DefenderTroops * Ratio)
                        If Not RiverFound Then
                            If EnemyUnitCounter > -1 And Not notAdjustedForEnemyMoveMatrix Then
                                ' The lower EnemyMoveLimit of the two hexes is scaled by
                                ' (EnemyUnitCounter+1)^0.3 and used as a percent clamped to
                                ' 0..100. For example, a limit of 40 with 10 enemy units gives 40
                                ' * 1.995, about 80%.
                                whatNow = CInt(Math.Min(EnemyMoveLimit.Value(X, Y), EnemyMoveLimit.Value(x1, y1)) * ((EnemyUnitCounter + 1) ^ 0.3))
                                If whatNow < 0 Then whatNow = 0
                                If whatNow > 100 Then whatNow = 100
                                DefenderTroops = CInt(DefenderTroops * whatNow / 100)
                            End If
                        End If
                        If Not skipRiverAndSuchChecks Then
                            RiverLoc = ai.game.Data.MapObj(0).HexObj(realX, Y + Top).RiverType(TempActVal)
                            ' The river on the hexside facing this neighbour reduces its strike
                            ' only when the defended hex holds more than 4 troops. A bonus of 150
                            ' keeps 20%, so 50 troops become 10.
                            If RiverLoc > -1 AndAlso tTroops.Value(X, Y) > 4 Then
                                RiverBonus = ai.game.Data.RiverTypeObj(RiverLoc).TempDefenseBonus
                                If RiverBonus >= 300 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.05)
                                ElseIf RiverBonus >= 225 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.1)
                                ElseIf RiverBonus >= 150 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.2)
                                ElseIf RiverBonus >= 100 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.33)
                                ElseIf RiverBonus >= 50 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.5)
                                ElseIf RiverBonus >= 25 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.66)
                                ElseIf RiverBonus > 0 Then
                                    DefenderTroops = CInt(DefenderTroops * 0.75)
                                End If
                            End If
                        End If
                        ' Strikes from several neighbours add up in the same cell.
                        damageMatrix(X, Y) += DefenderTroops
                    End If
                Next
            End If
        Next
    End Sub
End Class
