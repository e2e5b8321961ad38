' Builds local supply-distance matrices for the theater window and simulates where enemy attacks
' would break into friendly hexes. Window coordinates x, y map to the whole map through
' GetRealX(x) or x + Left, and Top + y. Setsupplymatrix and SetsupplymatrixIdeal first reset a
' matrix to 9999, meaning unreached. They then seed start values from the AI's map-wide supply and
' came-from matrices and hand the matrix to an expansion routine. GetEnemyMove uses
' BuildEnemyMoveActiveMask to pick which hexes to test and ApplyDamage to fill a damage matrix one
' column at a time. It then weighs damage against a defense figure and rewrites tOwner and tTroops
' in place wherever the damage wins.
Option Strict On
Imports System.Web.Script.Serialization
Imports PdfSharp.Drawing
Imports SharpDX.Direct2D1
Imports Newtonsoft.Json
Imports SharpDX
Imports System.Threading.Tasks

Partial Public Class AITheater

    ''' <summary>
    ''' USEOWNER 1 reads the friendly global matrices and any other value reads the enemy ones. An
    ''' onlyForFrontID other than -1 limits seeding to that front's area. The order of the steps
    ''' matters: reset, best-VP seed, edge seeds, origin filtering, then the zero-supply seed,
    ''' because each later step can overwrite an earlier one. enterEnemy picks the expansion call
    ''' made with True as its fourth argument. useFastVersion takes effect only when
    ''' VAR_DC5_ALGO_ALLOWED is 1.
    ''' </summary>
    Public Sub Setsupplymatrix(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, Optional enterEnemy As Boolean = False, Optional riverExtraAP As Integer = 0, Optional onlyForFrontID As Integer = -1, Optional useFastVersion As Boolean = False)

        ' bestEnX holds the highest VP found among owned hexes whose global supply is 0. Starting
        ' at -999 means any such hex qualifies, even one with zero or negative VP, and bestEn
        ' records that one was found.
        Dim bestEnX As Integer = -999
        Dim bestEn As Boolean
        Dim BestVP As Integer
        ' BestVPx stays -1 unless an ExploitAttack front finds an owned hex with VP above BestVP.
        ' BestVP starts at 0, so hexes worth 0 VP never qualify.
        Dim BestVPx As Integer = -1
        Dim BestVPy As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim c As Coordinate
        Dim x, y As Integer
        Dim tempOwner As AIMatrix = Nothing

        'for DC4, find best hex, which will be source of supply
        Dim lowestSupply As Integer = 9999
        For x = 0 To Width
            For y = 0 To Height
                If x = 16 And y = 1 Then
                    x = x
                End If
                ' A hex counts when USEOWNER owns it and either no front filter is set or its
                ' FrontArea value equals the requested front ID.
                If (FrontArea.Value(x, y) = onlyForFrontID Or onlyForFrontID = -1) AndAlso tOwner.Value(x, y) = USEOWNER Then

                    If USEOWNER = 1 Then
                        ' The global matrices use map coordinates. The strict comparison means
                        ' that on equal VP the first hex in scan order wins, and the scan runs
                        ' over x first, then y.
                        If ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) = 0 And bestEnX < ai.map.HexObj(GetRealX(x), y + Top).VP Then
                            '4.5 DC4
                            bestX = x
                            bestY = y

                            bestEn = True
                            bestEnX = ai.map.HexObj(GetRealX(x), y + Top).VP
                        End If
                    Else
                        If ai.enemySupplyMatrix.Value(GetRealX(x), Top + y) = 0 And bestEnX < ai.map.HexObj(GetRealX(x), y + Top).VP Then
                            bestX = x
                            bestY = y
                            bestEn = True
                            bestEnX = ai.map.HexObj(GetRealX(x), y + Top).VP
                        End If
                    End If

                    'set vp to best friendly locations
                    If front.FrontType = FrontTypeEnum.ExploitAttack Then
                        If ai.map.HexObj(GetRealX(x), y + Top).VP > BestVP Then
                            BestVP = ai.map.HexObj(GetRealX(x), y + Top).VP
                            BestVPx = x
                            BestVPy = y
                        End If
                    End If


                    ' lowestSupply is the smallest friendly global supply value among qualifying
                    ' hexes. It is only tracked for owner 1 and is used below to thin out edge
                    ' seeds.
                    If USEOWNER = 1 AndAlso ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) < lowestSupply Then
                        lowestSupply = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                    End If
                End If
            Next
        Next


        If front.FrontID = 1 Then front = front

        ' From here on, every seed only lowers values from 9999.
        tSupply.SetAllValuesTo(9999)

        ' On an ExploitAttack front the most valuable friendly hex becomes a distance-0 source. If
        ' that hex lies on the window edge, the edge seeding below can overwrite it.
        If BestVPx > -1 And USEOWNER = 1 Then
            tSupply.Value(BestVPx, BestVPy) = 0
        End If

        'prepare supply matrix for all edge hexes
        Dim foundfriend As Boolean = False
        For x = 0 To Width
            For y = 0 To Height
                ' Owned hexes on the window border copy their global supply value, so supply that
                ' arrives from outside the window enters at the border.
                If ((x = 0 Or y = 0 Or x = Width Or y = Height) AndAlso (FrontArea.Value(x, y) = onlyForFrontID Or onlyForFrontID = -1) AndAlso tOwner.Value(x, y) = USEOWNER) Then

                    foundfriend = True
                    If USEOWNER = 1 Then
                        tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                        c = ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Top + y)
                        ' A friendly edge hex whose came-from hex lies inside the window is fed
                        ' through the window itself. Such a hex keeps its value only if that value
                        ' is not above lowestSupply. Example: with lowestSupply 2, an edge value
                        ' of 5 becomes 9999, while a value of 2 is kept.
                        If c.onmap And tSupply.Value(x, y) < 9999 Then
                            If c.x - Left < 0 Or c.y - Top < 0 Or c.x - Left > Width Or c.y - Top > Height Then
                                x = x
                            Else
                                If lowestSupply < tSupply.Value(x, y) Then
                                    tSupply.Value(x, y) = 9999
                                End If
                            End If
                        End If
                    Else
                        tSupply.Value(x, y) = ai.enemySupplyMatrix.Value(GetRealX(x), Top + y)
                    End If


                End If

            Next y
        Next x
        ' This is the fallback for when the front filter found no owned edge hex. It repeats the
        ' edge seeding without FrontArea, so the front still gets border seeds. In this pass,
        ' friendly edge hexes fed from inside the window are cleared unconditionally.
        If onlyForFrontID > -1 And foundfriend = False Then
            For x = 0 To Width
                For y = 0 To Height
                    If ((x = 0 Or y = 0 Or x = Width Or y = Height) AndAlso tOwner.Value(x, y) = USEOWNER) Then

                        foundfriend = True
                        If USEOWNER = 1 Then
                            tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                            c = ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Top + y)
                            If c.onmap And tSupply.Value(x, y) < 9999 Then
                                If c.x - Left < 0 Or c.y - Top < 0 Or c.x - Left > Width Or c.y - Top > Height Then
                                Else
                                    tSupply.Value(x, y) = 9999
                                End If
                            End If
                        Else
                            tSupply.Value(x, y) = ai.enemySupplyMatrix.Value(GetRealX(x), Top + y)
                        End If

                    End If

                Next y
            Next x
        End If

        'set supply origin
        For x = 0 To Width
            For y = 0 To Height
                ' An edge seed that is still below 9999 is kept only if it is a real entry point.
                ' It is cleared when its came-from hex lies inside the window. When it has no
                ' on-map came-from, which marks the start of a global route, it must hold a
                ' Location or Location2 whose type is a supply source. When the came-from lies
                ' outside the window, the seed stays.
                If (((x = 0 Or y = 0 Or x = Width Or y = Height) AndAlso tSupply.Value(x, y) < 9999)) Then

                    If USEOWNER = 1 Then

                        If ai.friendlySupplyMatrixCameFrom.Value(x + Left, y + Top).onmap Then
                            ' GetMatrixX and subtracting Top convert the came-from map position
                            ' into window coordinates. Any value outside 0..Width or 0..Height
                            ' means the route comes from beyond the window.
                            Dim newX = GetMatrixX(ai.friendlySupplyMatrixCameFrom.Value(x + Left, y + Top).x)
                            Dim newY = ai.friendlySupplyMatrixCameFrom.Value(x + Left, y + Top).y - Top

                            If newX < 0 Or newY < 0 Or newX > Width Or newY > Height Then
                                newX = newX
                            Else
                                tSupply.Value(x, y) = 9999
                            End If
                        Else
                            Dim foundfriendlysource As Boolean = False
                            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location).Type).isSupplySource Then
                                foundfriendlysource = True
                            End If
                            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2 > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2).Type).isSupplySource Then
                                foundfriendlysource = True
                            End If
                            If foundfriendlysource = False Then
                                tSupply.Value(x, y) = 9999

                            End If

                        End If
                    Else
                        If ai.enemySupplyMatrixCameFrom.Value(x + Left, y + Top).onmap Then
                            Dim newX = GetMatrixX(ai.enemySupplyMatrixCameFrom.Value(x + Left, y + Top).x)
                            Dim newY = ai.enemySupplyMatrixCameFrom.Value(x + Left, y + Top).y - Top

                            If newX < 0 Or newY < 0 Or newX > Width Or newY > Height Then
                                newX = newX
                            Else
                                tSupply.Value(x, y) = 9999
                            End If

                        Else
                            Dim foundfriendlysource As Boolean = False
                            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location).Type).isSupplySource Then
                                foundfriendlysource = True
                            End If
                            If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2 > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).Location2).Type).isSupplySource Then
                                foundfriendlysource = True
                            End If
                            If foundfriendlysource = False Then
                                tSupply.Value(x, y) = 9999
                            End If

                        End If

                    End If
                End If

            Next
        Next

        ' The zero-supply best hex is seeded after the origin filtering, so that filtering cannot
        ' clear it.
        If bestEn Then
            tSupply.Value(bestX, bestY) = 0
        End If
        ' For a single-front run, hexes of other fronts (FrontArea above 0 and a different ID) are
        ' handed to the opposite side so the expansion cannot route supply through them. A clone
        ' of the ownership is taken first.
        If onlyForFrontID > -1 Then
            tempOwner = tOwner.Clone
            For x = 0 To Width
                For y = 0 To Height
                    If (FrontArea.Value(x, y) > 0 AndAlso FrontArea.Value(x, y) <> onlyForFrontID) Then
                        If USEOWNER = 1 Then
                            tOwner.Value(x, y) = 2
                        Else
                            tOwner.Value(x, y) = 1
                        End If
                    End If
                Next
            Next
        End If
        ' Both expansion branches pass the same arguments except the fourth, which is True here
        ' and False in the default path below.
        If enterEnemy Then
            If USEOWNER = 1 Then
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, True, False, True, 0, False, 1.0F, riverExtraAP, Nothing, -1, -1, -1, -1) '1.17 added  riverextrae
            Else
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, True, False, True, 0, False, 1.0F, riverExtraAP, Nothing, -1, -1, -1, -1)

            End If
        Else

            ' The fast variant takes only the move type, the ownership matrix and the side number.
            If useFastVersion And ai.VAR_DC5_ALGO_ALLOWED = 1 Then
                If USEOWNER = 1 Then
                    tSupply.ExpandAsSimplifiedSupplyRouteMatrixFAST_aiWritten(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1)
                Else
                    tSupply.ExpandAsSimplifiedSupplyRouteMatrixFAST_aiWritten(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2)
                End If
            Else
                If USEOWNER = 1 Then
                    tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, False, False, True, 0, False, 1.0F, riverExtraAP, Nothing, -1, -1, -1, -1)
                Else
                    tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, False, False, True, 0, False, 1.0F, riverExtraAP, Nothing, -1, -1, -1, -1)
                End If
            End If

        End If
        ' tOwner is ByRef, so this points the caller's variable at the clone taken before the
        ' other-front hexes were flipped. The caller therefore sees the original ownership, while
        ' the flipped object is left behind.
        If onlyForFrontID > -1 Then tOwner = tempOwner

    End Sub

    ''' <summary>
    ''' Seeds owned hexes whose friendly global supply is 0, plus every owned window-edge hex with
    ''' its friendly global value. It then expands using both the friendly and enemy move types, the
    ''' enemy supply matrix and the troop matrix. USEOWNER only decides which hexes are seeded. The
    ''' values read and the side passed to the expansion are the friendly ones either way.
    ''' </summary>
    Public Sub SetsupplymatrixIdeal(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, ByRef tenemysupply As AIMatrix, ByRef ttroops As AIMatrix, Optional blockSea As Boolean = False)
        Dim x, y As Integer
        tSupply.SetAllValuesTo(9999)

        For x = 0 To Width
            For y = 0 To Height
                If ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) = 0 AndAlso tOwner.Value(x, y) = USEOWNER Then
                    tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                End If

                If (x = 0 Or y = 0 Or x = Width Or y = Height) AndAlso tOwner.Value(x, y) = USEOWNER Then
                    tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                End If

            Next
        Next
        tSupply.ExpandAsSupplyIdealRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 1, tenemysupply, ttroops, blockSea)
        ' With blockSea, every hex whose owner is 0 is reset to 9999 after the expansion, so such
        ' hexes never keep a supply distance.
        If blockSea Then
            For x = 0 To Width
                For y = 0 To Height
                    If tOwner.Value(x, y) = 0 Then tSupply.Value(x, y) = 9999
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the set of friendly hexes that GetEnemyMove will test. With range other than 1,
    ''' every owner-1 hex is active. With range 1, only owner-1 hexes with at least one adjacent
    ''' owner-2 hex holding troops are active.
    ''' </summary>
    Private Function BuildEnemyMoveActiveMask(ByRef tOwner As AIMatrix, ByRef tTroops As AIMatrix, range As Integer) As Boolean(,)
        ' VB array bounds are inclusive, so the mask is Width+1 by Height+1, matching the 0..Width
        ' and 0..Height loops.
        Dim mask(Width, Height) As Boolean

        If range <> 1 Then
            For x As Integer = 0 To Width
                For y As Integer = 0 To Height
                    If tOwner.Value(x, y) = 1 Then mask(x, y) = True
                Next
            Next
            Return mask
        End If

        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If tOwner.Value(x, y) <> 1 Then Continue For
                For i As Integer = 0 To 5
                    Dim n = ai.TempHexNeighbour(x, y, i)
                    ' Neighbours that are off the map or outside the window are ignored. Exit For
                    ' stops at the first qualifying neighbour, since one is enough.
                    If n.onmap AndAlso n.x >= 0 AndAlso n.y >= 0 AndAlso n.x <= Width AndAlso n.y <= Height AndAlso tOwner.Value(n.x, n.y) = 2 AndAlso tTroops.Value(n.x, n.y) > 0 Then
                        mask(x, y) = True
                        Exit For
                    End If
                Next
            Next
        Next

        Return mask
    End Function

    ''' <summary>
    ''' RatioNeeded is how many times the defense the damage must exceed. DiminishForMultipleTarget,
    ''' RANGE, notAdjustedForEnemyMoveMatrix and skipRiverAndSuchChecks go straight to ApplyDamage.
    ''' onlyOverRoad additionally requires an enemy neighbour with a road, and HelpLineBuildingMod
    ''' scales the front help bonus. The results are written into tOwner, tTroops and enemyDistance.
    ''' </summary>
    Public Sub GetEnemyMove(ByVal RatioNeeded As Single, ByVal DiminishForMultipleTarget As Boolean, ByRef tOwner As AIMatrix, ByRef tTroops As AIMatrix, ByVal RANGE As Integer, ByVal onlyOverRoad As Boolean, Optional notAdjustedForEnemyMoveMatrix As Boolean = False, Optional skipRiverAndSuchChecks As Boolean = False, Optional HelpLineBuildingMod As Single = 1)

        Dim damageMatrix(Width, Height) As Integer
        ' The mask is built once from the starting ownership. Hexes captured during the scan below
        ' do not change it.
        Dim moveActiveMask As Boolean(,) = BuildEnemyMoveActiveMask(tOwner, tTroops, RANGE)

        Dim x, y, k, counter, counter2, enemyCounter, enemyHexCount, attackStrength As Integer
        Dim RatioNeeded2 As Single
        Dim Myhex As Coordinate

        Dim Myhex2 As Coordinate

        Dim onroad As Boolean
        Dim hexNeighbours As Neighbours
        Dim concentricBonus As Single
        Dim helpLineBonus As Integer = 0
        Dim defense As Integer
        Dim helplineDefense As Integer = 0
        Dim OP As Integer
        Dim unr As Integer = 0

        If front.FrontID = 620 Then defense = defense

        'helpline defense
        For OP = 0 To front.units.counter
            ' Averages TempUnitPowerAbs over the front's units. Example: powers 300, 600 and 900
            ' average 600, and with HelpLineBuildingMod 1.5 the bonus is 900. With no units the
            ' loop does not run and there is no bonus.
            unr = front.units.unr(OP)
            helplineDefense += DrawMod.TGame.Data.UnitObj(unr).TempUnitPowerAbs
        Next
        If helplineDefense > 0 Then
            helplineDefense = CInt(helplineDefense / (front.units.counter + 1))
            helpLineBonus = CInt(helplineDefense * HelpLineBuildingMod)
        End If


        ' VB does not allow ByRef parameters inside lambdas, so the references are copied into
        ' locals. They still point at the same matrix objects.
        Dim localOwner As AIMatrix = tOwner
        Dim localTTroops As AIMatrix = tTroops
        Dim iterateHex As Action(Of Integer) = Sub(col) ApplyDamage(col, damageMatrix, moveActiveMask, localOwner, localTTroops, DiminishForMultipleTarget, RANGE, notAdjustedForEnemyMoveMatrix, skipRiverAndSuchChecks)

        ' Runs in parallel only with more than one processor and at least 1024 cells, e.g. a 32 by
        ' 32 window, using up to four threads. Each iteration handles one column, and all of them
        ' receive the same damageMatrix array.
        Dim useParallel As Boolean = Not (Environment.ProcessorCount <= 1 OrElse (Width + 1) * (Height + 1) < 1024)
        If useParallel Then
            Dim options As New ParallelOptions
            options.MaxDegreeOfParallelism = Math.Min(4, Environment.ProcessorCount)
            Parallel.For(0, Width + 1, options, iterateHex)
        Else
            For col As Integer = 0 To Width
                iterateHex(col)
            Next
        End If

        x = x
        For x = 0 To Width
            For y = 0 To Height
                If moveActiveMask(x, y) = False Then Continue For

                ' Only friendly hexes that received some damage can be broken into.
                If tOwner.Value(x, y) = 1 And damageMatrix(x, y) > 0 Then
                    'this section checks if defender has a road on which to withdraw after defeat
                    RatioNeeded2 = RatioNeeded
                    onroad = False
                    hexNeighbours = New Neighbours
                    ' hexNeighbours records which of the six directions hold enemy hexes, for the
                    ' concentric bonus. onroad becomes True if any of those enemy hexes has a road
                    ' at its map position.
                    For k = 0 To 5
                        Myhex = ai.TempHexNeighbour(x, y, k)
                        If Myhex.onmap And Myhex.x <= Width And Myhex.y <= Height AndAlso tOwner.Value(Myhex.x, Myhex.y) = 2 Then
                            hexNeighbours.data(k) = 1
                            If ai.game.HandyFunctionsObj.HasHexRoad(Myhex.x + Left, Myhex.y + Top, 0) = True Then
                                onroad = True
                            End If
                        End If
                    Next
                    ' A concentric attack lowers the ratio required. Example: 2.0 divided by a
                    ' bonus of 1.25 gives 1.6.
                    If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then
                        concentricBonus = ai.game.HandyFunctionsObj.GetConcentricBonus(hexNeighbours, False, False)
                        If concentricBonus > 1 Then
                            If concentricBonus >= 1.5 Then concentricBonus = concentricBonus
                            RatioNeeded2 /= concentricBonus
                        End If
                    End If

                    ' Defense starts from the troops in the hex, and small garrisons get a flat
                    ' bonus in bands of RuleVar(476). Example with 100: 300 troops (below 500)
                    ' gain 220 to reach 520. 1500 troops (below 2000) gain 166. 3000 or more gain
                    ' nothing.
                    defense = tTroops.Value(x, y)
                    If defense = 1136 Then defense = defense
                    If tTroops.Value(x, y) > 0 And tOwner.Value(x, y) = 1 Then
                        If tTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 5) Then
                            defense += CInt(ai.game.Data.RuleVar(476) * 2.2)
                        ElseIf tTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 10) Then
                            defense += CInt(ai.game.Data.RuleVar(476) * 2)
                        ElseIf tTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 20) Then
                            defense += CInt(ai.game.Data.RuleVar(476) * 1.66)
                        ElseIf tTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 30) Then
                            defense += CInt(ai.game.Data.RuleVar(476))
                        End If
                    End If
                    ' If the help bonus exceeds the defense, it adds an amount equal to the
                    ' defense, doubling it; otherwise it adds the whole bonus. Then 20% of the
                    ' bonus is added. Example with bonus 1000: defense 400 becomes 800, then 1000.
                    ' Defense 2000 becomes 3000, then 3200.
                    If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter > -1 AndAlso (helpLineBonus > 0 And allTroops.Value(x, y) > 0) Then
                        If helpLineBonus > defense Then
                            defense += CInt(helpLineBonus * (defense / helpLineBonus))
                        Else
                            defense += helpLineBonus
                        End If


                        defense += CInt(helpLineBonus * 0.2)

                    End If
                    ' Entrenchment applies only where the class-level Owner is 1 and the hex's
                    ' first unit belongs to the regime whose turn it is. helplineDefense and OP
                    ' are reused here as scratch values. Example: defense 1000 at entrenchment 80
                    ' on a defensive front gives OP 800 + (30/60)*1000 = 1300, so defense becomes
                    ' 2300.
                    If Owner.Value(x, y) = 1 And allTroops.Value(x, y) > 0 AndAlso ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter > -1 AndAlso ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitList(0)).Regime = ai.game.Data.Turn Then
                        helplineDefense = ai.game.HandyFunctionsObj.HexAverageEntrenchment(x + Left, y + Top)
                        OP = CInt(defense * helplineDefense / 100)
                        If front.Stance = DC2Enumerations.FrontStance.Defensive And helplineDefense > 50 Then
                            OP += CInt(((helplineDefense - 50) / 60) * defense)
                        End If

                        Dim mv As AIMove
                        Dim kk As Integer
                        ' For each planned move of a unit in this hex, OP is scaled by
                        ' UnitCounter/(UnitCounter+1). UnitCounter is the last list index, so with
                        ' three units each match multiplies OP by 2/3, and a lone unit's match
                        ' sets OP to 0. Several matches compound.
                        For unr = 0 To MoveList.Counter
                            mv = MoveList.Move(unr)
                            For kk = 0 To ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter
                                If mv.UnitAIid = ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitList(kk)).AIid Then
                                    '1.0211
                                    If ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter > 0 Then
                                        OP = CInt((OP * ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter) / (ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter + 1))
                                    Else
                                        OP = 0
                                    End If
                                End If
                            Next kk
                        Next unr
                        defense += OP
                    End If
                    ' A TempDefenseBonus above 100 adds the percentage over 100, so 150 adds 50%.
                    ' On a defensive front without the DC5 algorithm, a further (bonus-100)/16
                    ' times defense is added. Example: defense 1000 at 150 gets 500 + 3125, for a
                    ' total of 4625.
                    If tTroops.Value(x, y) > 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).TempDefenseBonus > 0 Then
                        helplineDefense = ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).TempDefenseBonus
                        OP = 0
                        If helplineDefense > 100 Then
                            OP = CInt(defense * (helplineDefense - 100) / 100)
                        End If
                        If ai.VAR_DC5_ALGO_ALLOWED < 1 And front.Stance = DC2Enumerations.FrontStance.Defensive And helplineDefense > 100 Then
                            OP += CInt(((helplineDefense - 100) / 16) * defense)
                        End If
                        defense += OP

                    End If

                    ' Example: with RatioNeeded2 1.6 and defense 1000, damage must exceed 1600.
                    ' When onlyOverRoad is set, an adjacent enemy hex with a road is also
                    ' required.
                    If damageMatrix(x, y) > CInt(RatioNeeded2 * defense) And (Not onlyOverRoad Or onroad) Then
                        If x = 14 And y = 9 Then counter = counter

                        'now target is eliminated/damaged

                        enemyCounter = 0
                        enemyHexCount = 0
                        Dim targetRatio As Single = 1.0
                        ' Friendly neighbours are marked at enemy distance 1. Enemy troops are
                        ' summed over the neighbours and the neighbours' neighbours. A hex reached
                        ' through several neighbours is added once per route, so enemyCounter can
                        ' exceed the troops actually present.
                        For k = 0 To 5
                            Myhex = ai.TempHexNeighbour(x, y, k)
                            If Myhex.onmap And Myhex.x <= Width And Myhex.y <= Height Then
                                If tOwner.Value(Myhex.x, Myhex.y) = 1 Then
                                    enemyDistance.Value(Myhex.x, Myhex.y) = 1

                                Else
                                    If tOwner.Value(Myhex.x, Myhex.y) = 2 And tTroops.Value(Myhex.x, Myhex.y) > 0 Then
                                        enemyCounter += tTroops.Value(Myhex.x, Myhex.y)
                                        enemyHexCount += 1
                                    End If
                                End If
                                'also count enemy troops  on neigbour hexes of the hex being attacked
                                For m As Integer = 0 To 5
                                    Myhex2 = ai.TempHexNeighbour(Myhex.x, Myhex.y, m)
                                    If Myhex2.onmap And Myhex2.x <= Width And Myhex2.y <= Height Then
                                        If tOwner.Value(Myhex2.x, Myhex2.y) = 2 And tTroops.Value(Myhex2.x, Myhex2.y) > 0 Then
                                            enemyCounter += tTroops.Value(Myhex2.x, Myhex2.y)
                                            enemyHexCount += 1
                                        End If

                                    End If

                                Next m

                            End If
                        Next k
                        ' The VB "/" operator returns a Double, so an enemyCounter of 0 with
                        ' positive damage gives infinity. That is capped to 1 and leaves
                        ' targetRatio at 0. Example: damage 1200 against enemyCounter 1500 gives 1
                        ' - 0.8 = 0.2.
                        targetRatio = CSng(damageMatrix(x, y) / enemyCounter)
                        If targetRatio > 1 Then targetRatio = 1.0

                        targetRatio = 1 - targetRatio

                        'enemy destroyed
                        counter2 = tTroops.Value(x, y)

                        ' The hex is captured: its owner becomes 2 and its troops start at half
                        ' the damage before the scaling below.
                        tOwner.Value(x, y) = 2
                        tTroops.Value(x, y) = CInt(damageMatrix(x, y) / 2)
                        attackStrength = damageMatrix(x, y)

                        'What other adjacent troops take casualties? Same casualty ratio as attacked hex
                        Dim targetRatio3 As Single = 1.0
                        ' targetRatio3 is the original troops divided by defense when bonuses
                        ' raised the defense above the troops. targetRatio4 is attack divided by
                        ' enemyCounter when the attack is smaller. Example: damage 1200, troops
                        ' 400, defense 800 and enemyCounter 1500 give 600 * 0.5 * 0.8 = 240 troops
                        ' left.
                        If counter2 < defense Then targetRatio3 = CSng(counter2 / defense)
                        'now get same casualty ratio for adjacent hexes on defender phase
                        Dim targetRatio4 As Single
                        targetRatio4 = 1.0
                        If attackStrength < enemyCounter Then
                            targetRatio4 = CSng(attackStrength / enemyCounter)
                        End If
                        tTroops.Value(x, y) = CInt(tTroops.Value(x, y) * targetRatio3 * targetRatio4)

                        ' Continuing the example: the in-attack term is 1 - 400/600 = 0.333, so
                        ' the Min keeps 0.2. The overall term is (1 - 400/1200)^2 = 0.444, which
                        ' raises targetRatio to 0.444.
                        If targetRatio3 < 1 Or targetRatio4 < 1 Then
                            Dim defenceLeftInThisAttack As Single  'ratio that remains
                            defenceLeftInThisAttack = CSng(counter2 / (enemyCounter * targetRatio3 * targetRatio4))
                            If defenceLeftInThisAttack > 1 Then defenceLeftInThisAttack = 1
                            defenceLeftInThisAttack = 1 - defenceLeftInThisAttack 'not remains
                            targetRatio = Math.Min(targetRatio, defenceLeftInThisAttack)

                            If defenceLeftInThisAttack < 0.3 Then defense = defense

                            Dim defenceLeftOverall As Single  'if a small sub hex (<50%) has advanced
                            defenceLeftOverall = CSng(counter2 / attackStrength)
                            If defenceLeftOverall > 1 Then defenceLeftOverall = 1
                            defenceLeftOverall = 1 - defenceLeftOverall 'not remains
                            defenceLeftOverall *= defenceLeftOverall 'if only have 50% advance, then other 50% stays defended

                            If targetRatio < defenceLeftOverall Then targetRatio = defenceLeftOverall

                        End If


                        ' Enemy hexes within two steps, except the captured hex, have their troops
                        ' multiplied by targetRatio, once for each route that reaches them.
                        ' Because tOwner and tTroops change in place, hexes later in the scan see
                        ' this capture and the reduced troops.
                        For k = 0 To 5
                            Myhex = ai.TempHexNeighbour(x, y, k)
                            If Myhex.onmap And Myhex.x <= Width And Myhex.y <= Height Then
                                If tOwner.Value(Myhex.x, Myhex.y) = 2 And tTroops.Value(Myhex.x, Myhex.y) > 0 And Not (Myhex.x = x And Myhex.y = y) Then
                                    tTroops.Value(Myhex.x, Myhex.y) = CInt(tTroops.Value(Myhex.x, Myhex.y) * targetRatio)
                                End If


                                'also count enemy troops  on neigbour hexes of the hex being attacked
                                For m As Integer = 0 To 5
                                    Myhex2 = ai.TempHexNeighbour(Myhex.x, Myhex.y, m)
                                    If Myhex2.onmap And Myhex2.x <= Width And Myhex2.y <= Height Then
                                        If tOwner.Value(Myhex2.x, Myhex2.y) = 2 And tTroops.Value(Myhex2.x, Myhex2.y) > 0 And Not (Myhex2.x = x And Myhex2.y = y) Then
                                            tTroops.Value(Myhex2.x, Myhex2.y) = CInt(tTroops.Value(Myhex2.x, Myhex2.y) * targetRatio)
                                        End If
                                    End If
                                Next m

                            End If
                        Next k
                    End If
                End If

            Next
        Next

    End Sub
End Class
