Option Explicit On
Imports System.Math

Partial Public Class AITheater




    Public Sub SetEnemyMoveCost(ByVal extraAP As Integer, ByVal maxAp As Integer)      'Matrix X is a number of max enemy APs required to reach that hex


        Dim ux As Integer
        Dim uy As Integer
        Dim c As Integer
        Dim d As Integer
        Dim i As Integer
        Dim u As Integer
        Dim apNeeded As Integer

        Dim lowestAP As Integer
        Dim v As Integer
        Dim ax As Integer
        Dim ay As Integer
        Dim changeY As Integer
        Dim e As Integer
        Dim hexType As Integer
        Dim facing As Integer
        Dim newX As Integer
        Dim newY As Integer
        Dim extraMult As Integer


        Dim i2 As Integer
        Dim u2 As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim x3 As Integer
        Dim y3 As Integer


        EnemyUnitCounter = -1
        enemyUnitsInFrontArea = 0

        ReDim EnemyUnitId(999)
        For u = 0 To Me.Width
            For v = 0 To Me.Height
                ux = GetRealX(u)
                uy = v + Top
                If Owner.Value(u, v) = 2 Then
                    For c = 0 To ai.game.Data.MapObj(0).HexObj(ux, uy).UnitCounter
                        d = ai.game.Data.MapObj(0).HexObj(ux, uy).UnitList(c)
                        ' Counts enemy units in this front's area whose friendlyDistance is 1 to
                        ' 4. This happens only for stance 3 fronts with an average strength of at
                        ' least 4.2.
                        If front.Stance = DC2Enumerations.FrontStance.Offensive And front.AverageStrength >= 4.2 Then
                            If Me.FrontArea.Value(GetMatrixX(ai.game.Data.UnitObj(d).X), ai.game.Data.UnitObj(d).Y - Me.Top) = front.FrontID Then
                                If ai.friendlyDistance.Value(ai.game.Data.UnitObj(d).X, ai.game.Data.UnitObj(d).Y) > 0 Then
                                    If ai.friendlyDistance.Value(ai.game.Data.UnitObj(d).X, ai.game.Data.UnitObj(d).Y) < 5 Then
                                        enemyUnitsInFrontArea = enemyUnitsInFrontArea + 1
                                    End If
                                End If
                            End If
                        End If

                        EnemyUnitCounter = EnemyUnitCounter + 1
                        EnemyUnitId(EnemyUnitCounter) = ai.game.Data.UnitObj(d).AIid
                        ' The cap keeps EnemyUnitId within its 1000 slots. Exit For leaves only
                        ' the innermost loop, so the same check is repeated for v and u.
                        If EnemyUnitCounter > 998 Then Exit For
                    Next c
                End If
                If EnemyUnitCounter > 998 Then Exit For
            Next v

            If EnemyUnitCounter > 998 Then Exit For
        Next u


        ' With no enemy units EnemyMoveCost is left as it was. The counter stays -1, so the loops
        ' below never touch it.
        If EnemyUnitCounter > -1 Then
            ReDim EnemyMoveCost(EnemyUnitCounter)
        End If


        ' enemyMoveFrom must already hold at least six elements, because it is not redimensioned
        ' here.
        For c = 0 To 5
            enemyMoveFrom(c) = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Next

        For c = 0 To EnemyUnitCounter
            EnemyMoveCost(c) = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
            d = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(c))
            If d > -1 Then
                ' The AP budget starts at the unit's lowest AP, is raised to the GetAverageRdn
                ' result plus 20 and is capped at maxAp. It is then cut for offensive stance.
                ' Example: lowest AP 30, GetAverageRdn 70 and maxAp 100 give 90. With zones type 1
                ' and strengthModifier 60 it becomes (90+54)/2 = 72, and an average strength of
                ' 4.2 then gives 36. Integer assignments of Double results round halves to even.
                apNeeded = ai.game.HandyFunctionsObj.GetLowestAp(d, False)
                lowestAP = apNeeded
                i = ai.game.HandyFunctionsObj.GetAverageRdn(d)
                i = i + 20
                If i > lowestAP Then lowestAP = i
                If maxAp < lowestAP Then lowestAP = maxAp

                If front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 And front.Stance = DC2Enumerations.FrontStance.Offensive Then
                    lowestAP = (lowestAP + CInt(front.strengthModifier / 100 * lowestAP)) / 2
                End If

                If ai.VAR_ZONES_TYPE = 1 And front.Stance = DC2Enumerations.FrontStance.Offensive Then

                    If front.AverageStrength >= 4.5 Then
                        lowestAP = lowestAP * 0.4
                    ElseIf front.AverageStrength >= 4 Then
                        lowestAP = lowestAP * 0.5
                    ElseIf front.AverageStrength >= 3.5 Then
                        lowestAP = lowestAP * 0.6
                    Else
                        lowestAP = lowestAP * 0.7
                    End If

                Else
                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        If front.AverageStrength >= 4.5 Then
                            lowestAP = lowestAP * 0.6
                        ElseIf front.AverageStrength >= 4 Then
                            lowestAP = lowestAP * 0.7
                        ElseIf front.AverageStrength >= 3.5 Then
                            lowestAP = lowestAP * 0.8
                        Else
                            lowestAP = lowestAP * 0.9
                        End If
                    End If
                End If

                ux = ai.game.Data.UnitObj(d).X
                uy = ai.game.Data.UnitObj(d).Y

                extraMult = 0
                e = 4
                Dim zocChance As Double = 4
                ' front.units.counter is the last index, so counter + 1 is the number of units in
                ' the front. Larger fronts raise the cap on counted allies.
                If front.units.counter + 1 >= 12 Then
                    zocChance = 3
                ElseIf front.units.counter + 1 >= 8 Then
                    zocChance = 2
                ElseIf front.units.counter + 1 >= 5 Then
                    zocChance = 1.6#
                ElseIf front.units.counter + 1 >= 3 Then
                    zocChance = 1.5
                ElseIf front.units.counter + 1 >= 2 Then
                    zocChance = 1.2
                Else
                    zocChance = 1
                End If

                Dim zoneOfControl As Double = 0

                Dim determinedRegime As Integer = ai.game.Data.UnitObj(d).Regime

                If zocChance > 1 Then
                    Dim nx3 As Integer
                    Dim cx2 As Integer
                    Dim multiplier2 As Double
                    ' Sums units allied with the enemy unit within 4 hexes that pass the HQ,
                    ' category and power checks, the unit itself included, and stops at zocChance.
                    For x3 = Max(0, ux - e) To Min(map.MapWidth, ux + e)
                        cx2 = Abs(x3 - ux)
                        If map.MapLoop Then cx2 = Min(cx2, map.MapWidth + 1 - cx2)
                        If cx2 <= e Then
                            For y3 = Max(0, uy - e) To Min(map.MapHeight, uy + e)
                                If ai.game.HandyFunctionsObj.Distance(ux, uy, 0, x3, y3, 0, 9999) <= e Then
                                    For i2 = 0 To map.HexObj(x3, y3).UnitCounter
                                        nx3 = map.HexObj(x3, y3).UnitList(i2)
                                        If Not ai.game.Data.UnitObj(nx3).IsHQ Then
                                            If ai.game.Data.UnitObj(nx3).TempCategory = 1 Then
                                                If ai.game.Data.UnitObj(nx3).TempCategory2 <> 14 Then
                                                    If ai.game.Data.UnitObj(nx3).TempUnitPower > 0 Then
                                                        If ai.game.HandyFunctionsObj.IsAlliedOrSelf(ai.game.Data.UnitObj(nx3).Regime, determinedRegime, False) Then
                                                            multiplier2 = 1
                                                            '//for TE purposes only, we need to moderate the zonemultiplier in making up for the number of defensive line units
                                                            If ai.game.Data.UnitObj(nx3).defLineModeHisID <> -1 Then
                                                                ' A unit on a defensive line counts only
                                                                ' 1/(Counter+1), using the Counter of the list from
                                                                ' GetDefensiveLineUnits.
                                                                multiplier2 = 1 / Max(1, ai.game.HandyFunctionsObj.GetDefensiveLineUnits(nx3).Counter + 1)
                                                            End If
                                                            zoneOfControl = zoneOfControl + multiplier2
                                                            ' The tolerance lets fractional weights such as
                                                            ' three thirds reach the cap despite rounding. Exit
                                                            ' For leaves only the unit list, so the checks after
                                                            ' the y3 and x3 loops carry the exit outward.
                                                            If zoneOfControl >= zocChance - 0.000001 Then
                                                                zoneOfControl = zocChance
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next i2
                                    If zoneOfControl >= zocChance Then Exit For
                                End If
                            Next y3
                            If zoneOfControl >= zocChance Then Exit For
                        End If
                    Next x3
                End If

                Dim extraMultExtra As Double
                ' This is the share of the zone-of-control cap that the unit's allies do not fill,
                ' from 0 to 1. Example: zocChance 2 with 1.5 found gives 0.5. With zocChance 1 the
                ' divisor is zero, the Double division gives infinity and Min clamps it to 1.
                extraMultExtra = Max(0, Min(1, (zocChance - zoneOfControl) / (zocChance - 1)))

                ' The loop below reads the prediction back from EditObj.TempValue(0) and
                ' TempCameFrom(0) in map coordinates, so nothing may run between this call and
                ' that loop.
                ai.game.HandyFunctionsObj.MakeMovePrediction3(d, ux, uy, 0, True, False, False, False, True, lowestAP, True, True, False, False, False, False, False, -1, 10, Nothing, 10, Nothing, Me)

                For u = 0 To Me.Width
                    For v = 0 To Me.Height
                        ax = GetRealX(u)
                        ay = Top + v
                        EnemyMoveCost(c).Value(u, v) = ai.game.EditObj.TempValue(0).Value(ax, ay)

                        If extraMultExtra > 0 AndAlso EnemyMoveCost(c).Value(u, v) < 999 Then
                            x2 = ax
                            y2 = ay

                            changeY = ai.game.HandyFunctionsObj.Distance(ux, uy, 0, x2, y2, 0, 9999)
                            If changeY > 2 Then
                                hexType = 25
                                If ai.game.HandyFunctionsObj.HasHexRoad(x2, y2, 0) Then hexType = 8
                                ' Beyond two hexes, each further hex adds 25, or 8 on a road,
                                ' scaled by extraMultExtra. Example: distance 5, no road and a
                                ' factor of 0.5 give CInt(0.5*3*25) = 38. Costs reaching 100 +
                                ' extraAP become 9999, which marks the hex unreachable.
                                EnemyMoveCost(c).Value(u, v) = EnemyMoveCost(c).Value(u, v) + CInt(extraMultExtra * (changeY - 2) * hexType)

                                If EnemyMoveCost(c).Value(u, v) >= 100 + extraAP Then
                                    EnemyMoveCost(c).Value(u, v) = 9999
                                End If
                            End If

                        End If

                        ' A cost of 999 or more means the hex is out of reach for this unit.
                        If EnemyMoveCost(c).Value(u, v) < 999 Then
                            If ai.game.EditObj.TempCameFrom(0).Value(ax, ay).onmap Then

                                newX = ai.game.EditObj.TempCameFrom(0).Value(ax, ay).x - Left
                                newY = ai.game.EditObj.TempCameFrom(0).Value(ax, ay).y - Top

                                ' Only paths whose previous hex lies inside the matrix are
                                ' counted.
                                If newX >= 0 And newY >= 0 And newX <= Me.Width And newY <= Me.Height Then
                                    ' HexFacing minus one indexes enemyMoveFrom(0 to 5). A result
                                    ' of -1 is skipped.
                                    facing = ai.game.HandyFunctionsObj.HexFacing(ax, ay, 0, newX + Left, newY + Top, 0) - 1
                                    If facing > -1 Then
                                        enemyMoveFrom(facing).Value(u, v) = enemyMoveFrom(facing).Value(u, v) + 1
                                    End If
                                End If
                            End If
                        End If

                    Next v
                Next u

            End If


        Next c


        BaseEnemyMoveLimit = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim sandUsage As Boolean
        Dim sandLimit As Integer
        If EnemyUnitCounter > -1 Then
            For c = 0 To EnemyUnitCounter
                d = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(c))
                ux = ai.game.Data.UnitObj(d).X
                uy = ai.game.Data.UnitObj(d).Y


                ' A limit of 999 admits every hex with a real cost and leaves out the 9999 marks.
                ' With sandUsage the limit lies halfway between 100 and GetAverageRdn, e.g. 80 for
                ' 60.
                sandLimit = 999
                sandUsage = front.sandUsage
                If sandUsage Then
                    sandLimit = (100 + ai.game.HandyFunctionsObj.GetAverageRdn(d)) / 2
                End If

                u2 = 1
                If u2 = 1 Then
                    For u = 0 To Me.Width
                        For v = 0 To Me.Height
                            If EnemyMoveCost(c).Value(u, v) <= sandLimit Then
                                ' Each hex within the limit adds 100 minus its cost, at least 10,
                                ' weighted by TempUnitPower. Example: cost 40 and power 50 add 30.
                                i2 = 100 - EnemyMoveCost(c).Value(u, v)
                                If i2 < 10 Then
                                    i2 = 10
                                End If
                                BaseEnemyMoveLimit.Value(u, v) = BaseEnemyMoveLimit.Value(u, v) + CInt(i2 * ai.game.Data.UnitObj(d).TempUnitPower / 100)
                            End If
                        Next v
                    Next u
                End If

            Next c
        End If

        BaseEnemyMoveLimit.Percentify()

    End Sub


    Public Sub SetMatrixDimensionsAir()

        Left = 0
        Top = 0
        Right = map.MapWidth
        Bottom = map.MapHeight
        Width = map.MapWidth
        Height = map.MapHeight

    End Sub

    Public Sub SetMatrixDimensions()

        If map.MapLoop Then SetMatrixDimensionsWithMapLoop() : Exit Sub

        ' Bounds start inverted so that the first point sets both sides. If nothing is found they
        ' stay inverted, and the fallback below then takes the whole map.
        Left = map.MapWidth         'set the left side to the right
        Top = map.MapHeight
        Right = 0
        Bottom = 0

        Dim c As Integer
        Dim d As Integer
        Dim t As Integer
        Dim ux As Integer
        Dim uy As Integer

        For c = 0 To front.units.counter
            d = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(c))
            If d > -1 Then
                If ai.game.Data.UnitObj(d).X > -1 Then
                    ux = ai.game.Data.UnitObj(d).X
                    uy = ai.game.Data.UnitObj(d).Y
                    If Left > ux Then Left = ux

                    If Right < ux Then Right = ux

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                End If
            End If

        Next

        If front.FrontType = FrontTypeEnum.ExploitAttack Then
            If front.coordCount > -1 Then
                For c = 0 To front.coordCount
                    ux = front.Coords(c).x
                    uy = front.Coords(c).y
                    If Left > ux Then Left = ux

                    If Right < ux Then Right = ux

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                Next
            End If
        End If

        If front.units.counter = -1 Or Left > Right Or Top > Bottom Then
            Left = 0
            Top = 0
            Right = map.MapWidth
            Bottom = map.MapHeight
        End If

        ' Units in artUnits still widen the box after the whole-map fallback.
        For c = 0 To front.artUnits.counter
            d = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(c))
            If d > -1 Then
                If ai.game.Data.UnitObj(d).X > -1 Then
                    ux = ai.game.Data.UnitObj(d).X
                    uy = ai.game.Data.UnitObj(d).Y
                    If Left > ux Then Left = ux

                    If Right < ux Then Right = ux

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                End If
            End If

        Next


        If Left < 0 Then Left = 0
        If Top < 0 Then Top = 0

        If Right > ai.map.MapWidth Then Right = ai.map.MapWidth
        If Bottom > ai.map.MapHeight Then Bottom = ai.map.MapHeight
        If Right < Left Then t = Left : Left = Right : Right = t
        If Bottom < Top Then t = Top : Top = Bottom : Bottom = t

        ' Hexes marked in frontMatrix with this front's ID, or with its target front's ID, widen
        ' the box.
        For ux = 0 To ai.map.MapWidth
            For uy = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                    If Left > ux Then Left = ux
                    If Right < ux Then Right = ux
                    If Top > uy Then Top = uy
                    If Bottom < uy Then Bottom = uy
                End If

                If front.TargetFrontID > 0 Then
                    If ai.frontMatrix.Value(ux, uy) = front.TargetFrontID Then
                        If Left > ux Then Left = ux
                        If Right < ux Then Right = ux
                        If Top > uy Then Top = uy
                        If Bottom < uy Then Bottom = uy
                    End If
                End If

            Next uy
        Next ux

        ' Example: range 10 with ProdBonus 0 gives 5, so each side grows by 7 including the fixed
        ' 2. FrontType 2 then adds another 5 and FrontType 12 adds CInt(2.5) = 2.
        Dim range As Integer
        range = ai.VAR_MOVE_MAXIMUM_RANGE
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus = 0 Then
            range = CInt(range * 0.5)
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus = 100 Then
            range = CInt(range * 0.75)
        End If

        Left = Left - range
        Right = Right + range
        Top = Top - range
        Bottom = Bottom + range

        Left = Left - 2
        Right = Right + 2
        Top = Top - 2
        Bottom = Bottom + 2

        If front.FrontType = 2 Then
            Left = Left - (1 * range)
            Right = Right + (1 * range)
            Top = Top - (1 * range)
            Bottom = Bottom + (1 * range)
        ElseIf front.FrontType = 12 Then
            Left = Left - (1 * CInt(range / 2))
            Right = Right + (1 * CInt(range / 2))
            Top = Top - (1 * CInt(range / 2))
            Bottom = Bottom + (1 * CInt(range / 2))
        End If

        ' A looped-map box touching or crossing a side edge cannot be clipped without losing its
        ' wrapped part, so the whole map is used instead.
        If map.MapLoop And (Left <= 0 Or Right > map.MapWidth) Then
            Left = 0
            Top = 0
            Right = map.MapWidth
            Bottom = map.MapHeight
            Width = map.MapWidth
            Height = map.MapHeight
        Else
            Left = Max(0, Left)
            Top = Max(0, Top)
            Right = Min(map.MapWidth, Right)
            Bottom = Min(map.MapHeight, Bottom)

            ' An even Left and Top keep matrix coordinates at the same odd/even parity as map
            ' coordinates. Neighbour lookups done in matrix coordinates, as in
            ' HexAttackOpportunity, rely on that. Left and Top are at least zero here, so an odd
            ' value can always drop by one.
            If (Left + 2) Mod 2 > 0 Then Left = Left - 1
            If (Top + 2) Mod 2 > 0 Then Top = Top - 1


            ' Width and Height are last indices, and matrices are iterated 0 To Width inclusive.
            Width = Right - Left
            Height = Bottom - Top
        End If

    End Sub

    Public Sub SetMatrixDimensionsWithMapLoop()

        Dim c As Integer
        Dim d As Integer
        Dim t As Integer
        Dim ux As Integer
        Dim uy As Integer

        Dim i As Integer
        Dim c2 As Integer
        Dim length As Integer
        Dim length2 As Integer
        Dim startIndex As Integer
        Dim xExists() As Boolean


        ReDim xExists(map.MapWidth)

        Left = map.MapWidth         'set the left side to the right
        Top = map.MapHeight
        Right = 0
        Bottom = 0

        For c = 0 To front.units.counter
            d = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(c))

            If d > -1 Then
                If ai.game.Data.UnitObj(d).X > -1 Then
                    ux = ai.game.Data.UnitObj(d).X
                    uy = ai.game.Data.UnitObj(d).Y

                    xExists(ux) = True

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                End If
            End If
        Next

        If front.FrontType = FrontTypeEnum.ExploitAttack Then
            If front.coordCount > -1 Then
                For c = 0 To front.coordCount
                    ux = front.Coords(c).x
                    uy = front.Coords(c).y

                    xExists(ux) = True

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                Next
            End If
        End If

        For c = 0 To front.artUnits.counter
            d = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(c))

            If d > -1 Then
                If ai.game.Data.UnitObj(d).X > -1 Then
                    ux = ai.game.Data.UnitObj(d).X
                    uy = ai.game.Data.UnitObj(d).Y

                    xExists(ux) = True

                    If Top > uy Then Top = uy

                    If Bottom < uy Then Bottom = uy
                End If
            End If
        Next


        ' Only the vertical bounds fall back here. The horizontal span comes from the column gap
        ' search below.
        If front.units.counter = -1 Or Top > Bottom Then
            Top = 0
            Bottom = map.MapHeight
        End If

        If Top < 0 Then Top = 0

        If Bottom > ai.map.MapHeight Then Bottom = ai.map.MapHeight

        If Bottom < Top Then t = Top : Top = Bottom : Bottom = t

        For ux = 0 To ai.map.MapWidth
            For uy = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                    xExists(ux) = True
                    If Top > uy Then Top = uy
                    If Bottom < uy Then Bottom = uy
                End If

                If front.TargetFrontID > 0 Then
                    If ai.frontMatrix.Value(ux, uy) = front.TargetFrontID Then
                        xExists(ux) = True
                        If Top > uy Then Top = uy
                        If Bottom < uy Then Bottom = uy
                    End If
                End If

            Next uy
        Next ux

        ' Unlike the unlooped version, this margin is the full VAR_MOVE_MAXIMUM_RANGE, without the
        ' ProdBonus cut or the extra 2 hexes.
        Top = Top - ai.VAR_MOVE_MAXIMUM_RANGE
        Bottom = Bottom + ai.VAR_MOVE_MAXIMUM_RANGE

        length = -1
        startIndex = 0
        For ux = 0 To map.MapWidth
            If xExists(ux) Then
                length2 = 0
                ' Walks right from each occupied column, wrapping past the map edge, and counts
                ' empty columns until the next occupied one. startIndex keeps the longest such gap
                ' and length keeps the occupied column that opens it.
                For c2 = (ux + 1) To (ux + map.MapWidth)
                    i = c2
                    If i > map.MapWidth Then i = i - (map.MapWidth + 1)
                    If xExists(i) Then
                        Exit For
                    Else
                        length2 = length2 + 1
                        If length2 > startIndex Then
                            startIndex = length2
                            length = ux
                        End If
                    End If
                Next
            End If
        Next

        ' The box covers everything outside the widest gap. Example with MapWidth 99 and only
        ' columns 10 to 20 occupied: the gap after column 20 is 89 columns, so Left = 20+89+1-100
        ' = 10 and Right = 10+(99-89) = 20, before the range margin. When the gap is not wider
        ' than twice the range, the whole width is used.
        If startIndex > (ai.VAR_MOVE_MAXIMUM_RANGE * 2) And length > -1 Then
            Me.Left = length + startIndex + 1
            If Me.Left > map.MapWidth Then Me.Left = Me.Left - (map.MapWidth + 1)
            Me.Right = Me.Left + (map.MapWidth - startIndex)

            Me.Left = Me.Left - ai.VAR_MOVE_MAXIMUM_RANGE
            ' When the margin pushes Left below zero, both edges move up by one map width, so
            ' Right can exceed MapWidth. GetRealX folds such columns back.
            If Me.Left < 0 Then Me.Left = (map.MapWidth + 1) + Me.Left : Me.Right = (map.MapWidth + 1) + Me.Right
            Me.Right = Me.Right + ai.VAR_MOVE_MAXIMUM_RANGE

        Else
            Me.Left = 0
            Me.Right = map.MapWidth
        End If

        Top = Max(0, Top)
        Bottom = Min(map.MapHeight, Bottom)

        If (Me.Left + 2) Mod 2 > 0 Then Me.Left = Me.Left - 1
        If (Me.Top + 2) Mod 2 > 0 Then Me.Top = Me.Top - 1

        Me.Width = Me.Right - Me.Left
        Me.Height = Me.Bottom - Me.Top
    End Sub

    Public Function GetRealX(ByVal tx As Integer) As Integer
        If Not map.MapLoop Then
            tx = tx + Left
        ElseIf map.MapLoop Then
            tx = tx + Left
            ' On looped maps Right may lie past MapWidth, so a matrix column can need folding back
            ' by one map width, and the second subtraction covers a column beyond two widths.
            ' Example with MapWidth 99 and Left 97: matrix column 5 is map column 2.
            If tx > map.MapWidth Then
                tx = tx - (map.MapWidth + 1)
                If tx > map.MapWidth Then tx = tx - (map.MapWidth + 1)
            End If
        End If
        Return tx
    End Function

    Public Function GetMatrixX(ByVal tx As Integer) As Integer
        If Not map.MapLoop Then
            tx = tx - Left
        ElseIf map.MapLoop Then
            ' Map columns left of Left belong to the wrapped part of the box, so they move one map
            ' width right first. This is the inverse of GetRealX.
            If tx < Left Then tx = tx + (map.MapWidth + 1)
            tx = tx - Left
        End If
        Return tx
    End Function

    Public Function HexAttackOpportunity(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim u As Integer
        Dim c As Integer
        Dim i As Integer
        Dim sp As Integer
        Dim e As Integer
        Dim HQCounter As Integer
        Dim a As Coordinate
        Dim adjacentEnemyCount As Integer
        u = 0

        u += TroopsReach.Value(x, y)
        u += CInt(Advance.Value(x, y) * 1.5)

        If front.Stance = DC2Enumerations.FrontStance.Offensive Then
            u += Advance.Value(x, y)
        End If

        If front.sandUsage Then
            ' Applied twice, so the factor is squared. Advance 50 leaves u unchanged, Advance 0
            ' quarters it and Advance 100 multiplies it by 2.25.
            u = CInt(u * (50 + Advance.Value(x, y)) / 100)
            u = CInt(u * (50 + Advance.Value(x, y)) / 100)
        End If

        For c = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitCounter
            i = ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitList(c)
            e = e + 1
            sp = sp + ai.game.Data.UnitObj(i).SupplyConsume
            If ai.game.Data.UnitObj(i).IsHQ Then HQCounter = HQCounter + 1
        Next c

        If front.FrontType <> 12 Then
            If HQCounter > 0 Then
                ' Example: u = 100 with one HQ becomes (100+100)*2 = 400.
                u = u + (100 * HQCounter)
                u = u * (HQCounter + 1)
            End If

            If e > 0 Then
                ' Lower average SupplyConsume gets larger multipliers. Averages from 67 to 75, and
                ' those above 75 outside the far enemy supply range, leave u unchanged.
                sp = CInt(sp / e)

                If sp <= 10 Then
                    u = u + 50
                    u = u * 20
                ElseIf sp <= 33 Then
                    u = u + 30
                    u = u * 10
                ElseIf sp <= 66 Then
                    u = u + 20
                    u = u * 3
                ElseIf sp > 75 And enemySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE And ai.VAR_HAMMER_OUT_POCKETS Then
                    u = u + 10
                    u = u * 2
                ElseIf sp > 75 And enemySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE And Not ai.VAR_HAMMER_OUT_POCKETS Then
                    u = CInt(u / 6)
                End If

            End If

        End If

        ' The VP triple applies only where troopsstrength is zero.
        If troopsstrength.Value(x, y) = 0 Then
            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Or ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(GetRealX(x), y + Top) > 0 Then     'make one for VP
                u = u * 3
            End If
        End If

        adjacentEnemyCount = 0
        For c = 0 To 5
            a = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, c + 1)
            If a.onmap Then
                If a.x <= Me.Width And a.y <= Me.Height Then
                    ' Counts neighbours with Owner value 1, plus empty neighbours that at least
                    ' one front unit can reach with MoveCostMove below 999. MoveCostMove needs an
                    ' entry for every index of front.units.
                    If Owner.Value(a.x, a.y) = 1 Then
                        adjacentEnemyCount = adjacentEnemyCount + 1
                    Else
                        If ai.game.Data.MapObj(0).HexObj(GetRealX(a.x), a.y + Top).UnitCounter = -1 Then
                            For i = 0 To front.units.counter
                                If MoveCostMove(i).Value(a.x, a.y) < 999 Then
                                    adjacentEnemyCount = adjacentEnemyCount + 1
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next c
        ' The count is at least 1, so the square root never lowers u. Example: four such
        ' neighbours double u.
        If adjacentEnemyCount = 0 Then adjacentEnemyCount = 1


        If troopsstrength.Value(x, y) > 0 Then
            u = CInt(u * Math.Sqrt(adjacentEnemyCount))
        End If

        Return u

    End Function

    ''' <summary>
    ''' The owner parameter hides the Owner field, since names ignore case, so all comparisons use
    ''' the matrix passed in. The result is the river type with the highest TempDefenseBonus on
    ''' sides where the neighbour's owner value differs, or -1 when none has a bonus above 0.
    ''' </summary>
    Public Function GetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal owner As AIMatrix) As Integer  'checks a hex for its best adjacent river type
        Const method As Integer = 2     '2 = default

        Dim i As Integer
        Dim temp As Integer
        Dim a As Coordinate
        Dim riverNum As Integer
        Dim tempRiverType As Integer
        Dim tempDefBonus As Integer

        tempDefBonus = 0
        tempRiverType = -1

        For i = 0 To 5

            ' The neighbour index i is also the side index into RiverType.
            a = ai.TempHexNeighbour(x, y, i)

            If a.onmap Then
                If a.x <= owner.Width And a.y <= owner.Height Then
                    If owner.Value(a.x, a.y) <> owner.Value(x, y) Then
                        riverNum = map.HexObj(GetRealX(x), y + owner.Top).RiverType(i)
                        If riverNum > -1 Then
                            temp = ai.game.Data.RiverTypeObj(riverNum).TempDefenseBonus
                            If method = 2 Then
                                If temp > tempDefBonus Then
                                    tempDefBonus = temp
                                    tempRiverType = riverNum
                                End If
                            End If
                        End If
                    End If
                End If
            End If


        Next i

        GetBestRiver = tempRiverType

    End Function

    Public Function HexAttackImportance(ByVal x As Integer, ByVal y As Integer, Optional ByVal recurseCount As Integer = 0) As Integer
        'hex attack importance based on
        'friendlyBottleneck
        'Enemy supply area
        'enemy troops
        'VP's
        'bridges and roads

        Dim ReturnValue As Integer
        Dim temp As Integer
        Dim i2 As Integer
        Dim tempVP As Integer


        ReturnValue = 0


        ' Bottleneck values count only above 5, or above 10 for the own-front-only matrices.
        temp = (FriendlyBottleneckIdeal.Value(x, y) - 5)
        If temp > 0 Then
            ReturnValue += temp
        End If

        temp = (FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) - 10)
        If temp > 0 Then
            ReturnValue += temp
        End If

        temp = (EnemyBottleneck.Value(x, y) - 5)
        If temp > 0 Then
            ReturnValue += temp
        End If

        temp = (EnemyBottleneckOwnFrontOnly.Value(x, y) - 10)
        If temp > 0 Then
            ReturnValue += temp
        End If

        ' Hexes beyond maximum supply range that hold troops score 300 times their share of
        ' front.enemyPower. Example: 50 of 200 adds 75.
        If enemySupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE AndAlso (allTroops.Value(x, y) > 0 And front.enemyPower > 0) Then
            temp = CInt(300 * (allTroops.Value(x, y) / front.enemyPower))
            ReturnValue += temp
        End If

        tempVP = vpMatrix.Value(x, y)
        If ai.CustomCalls.HasCustumCalls() Then
            tempVP = CInt(tempVP * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y))
        End If
        ' The VP matrix adds half its value, after any custom-call modifier.
        tempVP = CInt(tempVP / 2)
        ReturnValue += tempVP

        If front.Stance = DC2Enumerations.FrontStance.Offensive AndAlso FrontAreaForAttack.Value(x, y) = front.FrontID Then
            If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
                ReturnValue += CInt(Advance.Value(x, y) * 1.5)
                If origAdvance.Value(x, y) >= 100 Then
                    ReturnValue = ReturnValue + 300
                ElseIf origAdvance.Value(x, y) >= 85 Then
                    ReturnValue = ReturnValue + 200
                ElseIf origAdvance.Value(x, y) >= 70 Then
                    ReturnValue = ReturnValue + 150
                ElseIf origAdvance.Value(x, y) >= 55 Then
                    ReturnValue = ReturnValue + 100
                ElseIf origAdvance.Value(x, y) >= 40 Then
                    ReturnValue = ReturnValue + 65
                ElseIf origAdvance.Value(x, y) >= 25 Then
                    ReturnValue = ReturnValue + 25
                End If
            ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
                ReturnValue += CInt(Advance.Value(x, y) / 2)
            End If

            If front.sandUsage Then
                If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE < 1 Then
                    If origAdvance.Value(x, y) >= 100 Then
                        ReturnValue = ReturnValue + 250
                    ElseIf origAdvance.Value(x, y) >= 85 Then
                        ReturnValue = ReturnValue + 150
                    ElseIf origAdvance.Value(x, y) >= 70 Then
                        ReturnValue = ReturnValue + 100
                    ElseIf origAdvance.Value(x, y) >= 55 Then
                        ReturnValue = ReturnValue + 60
                    ElseIf origAdvance.Value(x, y) >= 40 Then
                        ReturnValue = ReturnValue + 32
                    ElseIf origAdvance.Value(x, y) >= 25 Then
                        ReturnValue = ReturnValue + 15
                    End If
                End If
                ' The double scaling acts on the whole score so far, bottleneck and VP parts
                ' included. Advance 50 keeps it and Advance 0 quarters it.
                ReturnValue = CInt(ReturnValue * (50 + Advance.Value(x, y)) / 100)
                ReturnValue = CInt(ReturnValue * (50 + Advance.Value(x, y)) / 100)
            End If

        End If

        ' Roads only score from 3 per hex upward.
        i2 = ai.game.HandyFunctionsObj.HexRoadCount(x + Left, y + Top, 0)

        If front.Stance <> DC2Enumerations.FrontStance.Offensive Then
            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(x + Left, y + Top) > 0 Then
                ' Example: 10 VP gives Ceiling(Sqrt(10)) = 4, so 120 here and 240 in offensive
                ' stance. Outside offensive stance, VP, FuzzyOwnerAssured, bridges and roads form
                ' one chain, so only the first match scores.
                ReturnValue += 30 * CInt(Math.Ceiling(Math.Sqrt(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(x + Left, y + Top))))
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then
                ReturnValue += 30
            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x + Left, y + Top, 0) Then
                ReturnValue += 35
            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(x + Left, y + Top, 0) Then
                ReturnValue += 20
            ElseIf i2 >= 5 Then
                ReturnValue = ReturnValue + 15
            ElseIf i2 >= 4 Then
                ReturnValue = ReturnValue + 10
            ElseIf i2 >= 3 Then
                ReturnValue += 5
            End If

        Else
            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(x + Left, y + Top) > 0 Then
                ReturnValue += 60 * CInt(Math.Ceiling(Math.Sqrt(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).VP + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(x + Left, y + Top))))
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then
                ReturnValue += 30
            End If

            ' In offensive stance bridges and roads score in their own chain, on top of any VP
            ' bonus.
            If ai.game.HandyFunctionsObj.HasHexBridge(x + Left, y + Top, 0) Then
                ReturnValue += 100
            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(x + Left, y + Top, 0) Then
                ReturnValue += 60
            ElseIf i2 >= 5 Then
                ReturnValue = ReturnValue + 40
            ElseIf i2 >= 4 Then
                ReturnValue = ReturnValue + 30
            ElseIf i2 >= 3 Then
                ReturnValue += 20
            End If

        End If

        Return ReturnValue

    End Function

End Class
