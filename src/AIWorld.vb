''' <summary>
''' Simulates several turns of fighting on a per-hex grid and scores the result. The constructor
''' copies owner, front, troop, VP and supply matrices from the matrices of tai, scales the troops
''' and records starting totals. CellularAutomatonStartXIterations then runs the iterations in a
''' fixed order: friendly moves, attacks and spreading per front; enemy supply and enemy moves;
''' friendly supply; pocket handling; and per-front statistics. The shared field run counts the
''' iterations, and it loosens river crossings and lowers enemy attack rates as it grows. The steps
''' read and write the same owner, frontline, troops and supply matrices, and can be confined to the
''' inclusive window limX..limX2 by limY..limY2 and to one front of limitedFrontMatrix. GetScore,
''' SetHalfScore and the SetEndValues methods turn the changed matrices into numbers that are
''' compared against the start values.
''' </summary>
Public Class AIWorld
    Public ai As DC2AIClass
    ''' <summary>
    ''' Side marker for every hex. The value 1 is treated as friendly (FriendlyMod, friendlySupply
    ''' and the friendly counts) and 2 as enemy; other values count for neither side. Attacks flip
    ''' hexes between 1 and 2, so this changes during the iterations.
    ''' </summary>
    Public owner As AIMatrix
    ''' <summary>
    ''' Front id per hex, where values below 1 mean no front. It starts as a copy of ai.frontMatrix
    ''' and is extended, cleared and reassigned as troops move and hexes change hands.
    ''' </summary>
    Public frontline As AIMatrix
    ''' <summary>
    ''' Simulated strength per hex for both sides; the owner value of the same hex says whose troops
    ''' they are. Every movement, loss and reinforcement routine edits it in place.
    ''' </summary>
    Public troops As AIMatrix
    ''' <summary>
    ''' Filled together with troops by ai.SetTroopsAndAPMatrix in the constructor, and copied by
    ''' Clone.
    ''' </summary>
    Public move As AIMatrix
    ''' <summary>
    ''' Result of ai.SetFriendlyBottleNeckMatrix over friendlySupply and owner. It weights enemy
    ''' target choice and enemy spreading, and it is subtracted from the friendly spread ratios.
    ''' </summary>
    Public friendlyBottleneck As AIMatrix
    ''' <summary>
    ''' Pocket number per hex, built by EncirclementSizesFriendly: 0 for none, then 1, 2 and so on
    ''' for each cut-off friendly area in the window.
    ''' </summary>
    Public encircleId As AIMatrix
    ''' <summary>
    ''' One entry per pocket: Id is the pocket number and Weight is its hex count.
    ''' MagicRetreatsFriendly turns that count into a breakout distance.
    ''' </summary>
    Public encircleSize As SimpleList
    Public vp As AIMatrix
    ''' <summary>
    ''' Supply distance per hex from friendly sources, seeded at 9999 everywhere else. The pocket,
    ''' equalize and retreat code treat values around 999 and above as cut off.
    ''' </summary>
    Public friendlySupply As AIMatrix
    ''' <summary>
    ''' Route value per hex from the friendly sources, expanded with
    ''' ExpandAsSimplifiedSupplyRouteMatrix. CellularAutomatonFallBack moves troops toward lower
    ''' values.
    ''' </summary>
    Public friendlySupplyRoute As AIMatrix
    ''' <summary>
    ''' Enemy counterpart of friendlySupply. On the full map it is seeded from every regime that
    ''' IsAlliedOrSelf reports as neither allied nor the current turn.
    ''' </summary>
    Public enemySupply As AIMatrix
    ''' <summary>
    ''' Baseline totals taken by SetStartValues when the world is built. GetScore compares its own
    ''' current totals against the troop and VP pairs.
    ''' </summary>
    Public startFriendlyTroops As Integer
    Public startEnemyTroops As Integer
    Public startFriendlyVP As Integer
    Public startEnemyVP As Integer
    Public startFriendlyHex As Integer
    ''' <summary>
    ''' Filled by SetEndValues or SetEndValuesForSpecificFront. The enemy troop and VP totals here
    ''' are floored at 1.
    ''' </summary>
    Public endFriendlyTroops As Integer
    Public endEnemyTroops As Integer
    Public endFriendlyVP As Integer
    Public endEnemyVP As Integer
    Public endFriendlyHex As Integer
    ''' <summary>
    ''' Percent of enemy window troops whose hexes lie within VAR_SUPPLY_MAXIMUM_RANGE of
    ''' enemySupply, at start and at end.
    ''' </summary>
    Public startEnemyInSupply As Integer
    Public endEnemyInSupply As Integer
    ''' <summary>
    ''' Percent of friendly window troops within VAR_SUPPLY_MAXIMUM_RANGE at the end, set by either
    ''' SetEndValues method.
    ''' </summary>
    Public endPercentageInSupply As Integer
    ''' <summary>
    ''' Scores saved by SetHalfScore for rounds 0 to 99. The value -999999 marks an empty slot, and
    ''' GetScore averages every filled slot into the final score.
    ''' </summary>
    Public halfScore(99) As Integer
    Public AbsoluteFriendlyMod As Single
    ''' <summary>
    ''' Multiplier on friendly troops. It is applied once in the constructor and again to reserve
    ''' deliveries, and it has already been blended with VAR_MODIFY_OWN_STRENGTH_PERCEPTION when
    ''' that value exceeds 1.
    ''' </summary>
    Public FriendlyMod As Single
    ''' <summary>
    ''' Percent of friendly window troops that start within VAR_SUPPLY_MAXIMUM_RANGE; 300 of 400
    ''' gives 75.
    ''' </summary>
    Public InitialPercentageInSupply As Integer
    ''' <summary>
    ''' The fronts whose ids appear in frontline. CellularAutomatonSetStats and
    ''' CellularAutomatonSetStatsInitial write their per-front results back into these objects.
    ''' </summary>
    Public frontList As AIFrontList
    ''' <summary>
    ''' Counts iterations across all calls to CellularAutomatonStartXIterations. It picks which
    ''' equalize step runs and which attack rate the enemy gets. For reachability and enemy attacks,
    ''' an unbridged river side opens once run × 50 exceeds its MovePenalty(2).
    ''' </summary>
    Public run As Integer = 0
    ''' <summary>
    ''' The simulation window, inclusive on all sides. Without explicit limits it is 0..MapWidth by
    ''' 0..MapHeight, and many methods compare against exactly those values to tell a full-map world
    ''' from a partial one.
    ''' </summary>
    Public limX As Integer
    Public limY As Integer
    Public limX2 As Integer
    Public limY2 As Integer
    ''' <summary>
    ''' When limitedFrontID is -1 there is no restriction. Otherwise attacks, enemy attacks and
    ''' move-ins only touch hexes whose value in this matrix equals limitedFrontID.
    ''' </summary>
    Public limitedFrontMatrix As AIMatrix
    Public limitedFrontID As Integer = -1


    ''' <summary>
    ''' Returns the share, in percent, of the unit's subformation quantity whose type has
    ''' AIRoleScore(10) above 0. It sums every subformation index from 0 through SFCount; for
    ''' example, 30 qualifying out of 120 in total gives 25.
    ''' </summary>
    Public Function UnitOffensiveModifier(ByVal unr As Integer) As Integer
        Dim sfCnt As Integer
        Dim tPower As Integer
        Dim offPower As Integer
        Dim sfnr As Integer
        Dim sfTnr As Integer
        Dim score As Single

        tPower = 0
        offPower = 0
        For sfCnt = 0 To ai.game.Data.UnitObj(unr).SFCount
            sfnr = ai.game.Data.UnitObj(unr).SFList(sfCnt)
            sfTnr = ai.game.Data.SFObj(sfnr).Type
            ' Qualifying subformation types add their quantity to both sums; all others add only
            ' to the total.
            If ai.game.Data.SFTypeObj(sfTnr).AIRoleScore(10) > 0 Then
                tPower += ai.game.Data.SFObj(sfnr).Qty
                offPower += ai.game.Data.SFObj(sfnr).Qty
            Else
                tPower += ai.game.Data.SFObj(sfnr).Qty
            End If
        Next

        score = CSng(offPower / tPower) * 100

        UnitOffensiveModifier = CInt(score)
    End Function


    ''' <summary>
    ''' Builds a world from the current matrices of tai. The steps run in dependency order: limits
    ''' first, because every loop uses them; owner before frontline is masked and before troops are
    ''' scaled; troops before the window edges are weakened; supply before the bottleneck, which
    ''' reads friendlySupply; and all of these before SetStartValues records the baseline.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass, ByVal tfrontList As AIFrontList, Optional ByVal tFriendlyMod As Single = 1.0, Optional ByVal tAbsoluteFriendlyMod As Single = 0.0, _
                   Optional ByVal ModifyForUnitRatio As Boolean = False, Optional ByVal tLimX As Integer = -1, Optional ByVal tLimY As Integer = -1, Optional ByVal tLimX2 As Integer = -1, Optional ByVal tLimY2 As Integer = -1, Optional ByRef tlimitedFrontMatrix As AIMatrix = Nothing, Optional ByVal tlimitedFrontID As Integer = -1)
        Dim x As Integer
        Dim y As Integer
        Dim num As Integer
        Dim tnum As Integer
        Dim boostDiff As Integer
        Dim i As Integer

        ' A perception value above 1 moves the friendly multiplier halfway toward its reciprocal
        ' share. With tFriendlyMod 1 and a perception of 2, the result is (1 + 0.5) / 2 = 0.75.
        If tai.VAR_MODIFY_OWN_STRENGTH_PERCEPTION > 1.0F Then
            tFriendlyMod = (tFriendlyMod + (tFriendlyMod * 1.0F / tai.VAR_MODIFY_OWN_STRENGTH_PERCEPTION)) / 2.0F
        End If

        ' Explicit limits are used only when tLimX is given, and all four are then taken exactly
        ' as passed. Otherwise the window is the whole map, inclusive of MapWidth and MapHeight.
        If tLimX <> -1 Then
            limX = tLimX
            limY = tLimY
            limX2 = tLimX2
            limY2 = tLimY2
        Else
            limX = 0
            limY = 0
            limX2 = tai.map.MapWidth
            limY2 = tai.map.MapHeight
        End If

        ai = tai
        frontList = tfrontList
        ' frontline starts as a copy of ai.frontMatrix, is expanded with
        ' ExpandUniquesValuesForSameRegime, and is then masked with the owner value 2.
        frontline = ai.frontMatrix.Clone
        frontline.ExpandUniquesValuesForSameRegime(99, -1, -1)

        ' SetOwner has to run here, because the frontline mask on the next call and every loop
        ' below read owner.
        SetOwner()

        Dim enemySum As Integer = 0
        Dim enemyMax As Integer = 0
        Dim enemyHex As Integer = 0

        frontline.RemoveValuesByMask(owner, 2, -1)
        ' When the bottleneck flag tested here is set, enemySum becomes the average
        ' enemyBoostMatrix value over enemy window hexes that hold at least one unit. Hexes with
        ' no units do not dilute the average.
        If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True Then
            For x = limX To limX2
                For y = limY To limY2
                    If owner.Value(x, y) = 2 Then
                        If ai.map.HexObj(x, y).UnitCounter > -1 Then
                            enemyHex += 1
                            If ai.enemyBoostMatrix.Value(x, y) > enemyMax Then enemyMax = ai.enemyBoostMatrix.Value(x, y)
                            enemySum += ai.enemyBoostMatrix.Value(x, y)
                        End If
                    End If
                Next
            Next

            ' With no such hexes, enemySum stays 0, which switches the boost scaling off further
            ' down.
            If enemyHex > 0 Then
                enemySum = CInt(enemySum / enemyHex)
            End If
        End If


        Dim checkAIowned As Boolean = False

        ' Called with the full map width and height and origin 0, 0, not the window; the window
        ' only limits the adjustments that follow.
        ai.SetTroopsAndAPMatrix(troops, move, ai.map.MapWidth, ai.map.MapHeight, 0, 0, frontList, -1, False, checkAIowned, frontline, -1, False)
        FriendlyMod = tFriendlyMod
        AbsoluteFriendlyMod = tAbsoluteFriendlyMod

        ' Adjustments per window hex run in this order: custom extra troops, the friendly
        ' multiplier, the unit-ratio cut on friendly front hexes, then the boost scaling on enemy
        ' hexes. Hexes outside the window keep their unadjusted troops.
        For x = limX To limX2
            For y = limY To limY2
                ' The custom rule returns an amount that is added on top of the current troops,
                ' for hexes of either side.
                If ai.CustomCalls.HasCustumCalls() = True Then
                    troops.Value(x, y) += ai.CustomCalls.CustomRuleWorld_ExtraTroopsOnHex(x, y, troops.Value(x, y))
                End If

                ' Friendly troops are multiplied by FriendlyMod here, once. Later steps apply
                ' FriendlyMod again only to reserve deliveries.
                If owner.Value(x, y) = 1 Then
                    troops.Value(x, y) = CInt(troops.Value(x, y) * FriendlyMod)
                End If

                ' The front's UnitCountRatio is clamped to 0.2..1 before scaling. A ratio of 0.1
                ' therefore turns 50 troops into 10, and a ratio above 1 changes nothing.
                If owner.Value(x, y) = 1 And ModifyForUnitRatio = True And frontline.Value(x, y) > 0 Then
                    troops.Value(x, y) = CInt(troops.Value(x, y) * Math.Max(0.2, Math.Min(1.0F, frontList.Front(frontList.GetFrontNr(frontline.Value(x, y))).UnitCountRatio)))
                End If

                If owner.Value(x, y) = 2 Then
                    tnum = troops.Value(x, y)
                    ' Enemy hexes whose boost stands well above the average get more troops.
                    ' boostDiff is the excess over the average, and the tiers need 9, 7, 5 or 3
                    ' times the average. With an average of 10 and a boost of 60, the excess of 50
                    ' meets 5 × 10, so 40 troops become 60.
                    If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True And tnum > 0 And enemySum > 0 Then
                        boostDiff = ai.enemyBoostMatrix.Value(x, y) - enemySum

                        If boostDiff >= enemySum * 9 Then
                            tnum = CInt(tnum * 2.0)
                        ElseIf boostDiff >= enemySum * 7 Then
                            tnum = CInt(tnum * 1.75)
                        ElseIf boostDiff >= enemySum * 5 Then
                            tnum = CInt(tnum * 1.5)
                        ElseIf boostDiff >= enemySum * 3 Then
                            tnum = CInt(tnum * 1.25)
                        End If

                        troops.Value(x, y) = tnum
                    End If
                End If
            Next
        Next

        ' For a partial window, hexes within 3 of the window's border are weakened, and the factors
        ' multiply where rows meet: x = limX with y = limY + 1 gives /4, then /2, so /8.
        If Not (limX = 0 And limX2 = tai.map.MapWidth And limY = 0 And limY2 = tai.map.MapHeight) Then
            For x = limX To limX2
                For y = limY To limY2
                    If x = limX Or y = limY Or x = limX2 Or y = limY2 Then
                        troops.Value(x, y) = CInt(troops.Value(x, y) / 4)
                    End If
                    If x = limX + 1 Or y = limY + 1 Or x = limX2 - 1 Or y = limY2 - 1 Then
                        troops.Value(x, y) = CInt(troops.Value(x, y) / 2)
                    End If
                    ' Third ring from the border: 30 troops become CInt(30 / 1.5) = 20.
                    If x = limX + 2 Or y = limY + 2 Or x = limX2 - 2 Or y = limY2 - 2 Then
                        troops.Value(x, y) = CInt(troops.Value(x, y) / 1.5)
                    End If
                Next
            Next
        End If

        vp = ai.SetVPMatrix()


        ' Friendly supply must exist before the bottleneck matrix, which is computed from it. All
        ' three supply matrices must exist before SetStartValues counts troops in supply.
        CellularAutomatonSetFriendlySupply()
        CellularAutomatonSetFriendlySupplyRoute()
        CellularAutomatonSetEnemySupply()
        friendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(Nothing, friendlySupply, owner, False, 2)

        SetStartValues()

        ' Every half-score slot starts at the -999999 sentinel, so GetScore only averages in the
        ' rounds that SetHalfScore filled.
        For i = 0 To 99
            halfScore(i) = -999999
        Next

        limitedFrontMatrix = tlimitedFrontMatrix
        limitedFrontID = tlimitedFrontID

        ' Without a passed matrix, a copy of frontline is used, so later lookups of
        ' limitedFrontMatrix.Value never meet Nothing and Clone can copy it.
        If IsNothing(limitedFrontMatrix) = True Then
            limitedFrontMatrix = frontline.Clone()
        End If
    End Sub

    ''' <summary>
    ''' Empty constructor used by Clone, which then fills the fields itself.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the owner, frontline, troops, move and both friendly supply matrices and enemySupply
    ''' with their Clone methods. It also copies the start totals, half scores, window and front
    ''' limit into a new world that uses the same ai. Fields not assigned here, such as frontList,
    ''' FriendlyMod, run, friendlyBottleneck and most end totals, keep their defaults in the copy.
    ''' </summary>
    Public Function Clone() As AIWorld
        Dim newWorld As AIWorld
        Dim i As Integer

        newWorld = New AIWorld()
        newWorld.ai = ai

        ' A world made with the empty constructor has no frontline, so one is taken from
        ' ai.frontMatrix before it is cloned. This also sets frontline on the source world.
        If IsNothing(frontline) Then
            frontline = ai.frontMatrix.Clone()
        End If

        newWorld.owner = owner.Clone
        newWorld.frontline = frontline.Clone()
        newWorld.troops = troops.Clone
        newWorld.move = move.Clone
        newWorld.friendlySupply = friendlySupply.Clone
        newWorld.friendlySupplyRoute = friendlySupplyRoute.Clone
        newWorld.enemySupply = enemySupply.Clone

        newWorld.startEnemyTroops = startEnemyTroops
        newWorld.startFriendlyTroops = startFriendlyTroops
        newWorld.startFriendlyHex = startFriendlyHex
        newWorld.endFriendlyHex = endFriendlyHex
        newWorld.startEnemyVP = startEnemyVP
        newWorld.startFriendlyVP = startFriendlyVP

        newWorld.vp = vp

        For i = 0 To 99
            newWorld.halfScore(i) = halfScore(i)
        Next

        newWorld.limitedFrontMatrix = limitedFrontMatrix.Clone
        newWorld.limitedFrontID = limitedFrontID

        newWorld.limX = limX
        newWorld.limX2 = limX2
        newWorld.limY = limY
        newWorld.limY2 = limY2

        Clone = newWorld
    End Function

    ''' <summary>
    ''' Stores the score of the current state for round tround, which must be 0 to 99. Passing True
    ''' for halfscoreCalc keeps earlier half scores out of this value, so each slot holds only its
    ''' own round.
    ''' </summary>
    Public Sub SetHalfScore(ByVal tround As Integer, ByVal tPlan As AIFrontList)
        halfScore(tround) = GetScore("", False, tPlan, True)
    End Sub


    ''' <summary>
    ''' Records the baseline totals. VP and troop totals cover the whole map, while road-hex counts
    ''' and in-supply troops count only window hexes. A hex's VP is its HexObj VP plus the AIVP(0)
    ''' layer of the regime from ai.GetGameDataTurn, added only when that sum is positive. The
    ''' return value is 0.
    ''' </summary>
    Public Function SetStartValues() As Integer
        Dim x As Integer
        Dim y As Integer
        Dim cnt As Integer = 0
        Dim tFriendlyVP As Integer = 0
        Dim tEnemyVP As Integer = 0
        Dim tFriendlyTroops As Integer = 0
        Dim tEnemyTroops As Integer = 0
        Dim tFriendlyHex As Integer = 0
        Dim tFriendlyInSupply As Integer = 0
        Dim tEnemyInSupply As Integer = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight

                If owner.Value(x, y) = 1 Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tFriendlyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If

                    If troops.Value(x, y) > 0 Then tFriendlyTroops += troops.Value(x, y)

                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then
                        ' tFriendlyHex counts friendly window hexes for which HasHexRoad returns
                        ' True.
                        If TGame.HandyFunctionsObj.HasHexRoad(x, y, 0) = True Then
                            tFriendlyHex += 1
                        End If


                        If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tFriendlyInSupply += troops.Value(x, y)
                        End If
                    End If

                ElseIf owner.Value(x, y) = 2 Then

                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tEnemyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If

                    If troops.Value(x, y) > 0 Then tEnemyTroops += troops.Value(x, y)

                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then
                        If enemySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tEnemyInSupply += troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next

        ' Math.Max(1, …) keeps an empty side from dividing by zero; with no friendly troops the
        ' percentage is 0.
        InitialPercentageInSupply = CInt((tFriendlyInSupply * 100) / Math.Max(1, tFriendlyTroops))

        ' Enemy troops and VP are floored at 1 because GetScore divides by them. The enemy
        ' in-supply percentage below is then taken against that floored total.
        If tEnemyTroops = 0 Then tEnemyTroops = 1
        If tEnemyVP = 0 Then tEnemyVP = 1

        startFriendlyHex = tFriendlyHex
        startFriendlyTroops = tFriendlyTroops
        startEnemyTroops = tEnemyTroops
        startFriendlyVP = tFriendlyVP
        startEnemyVP = tEnemyVP

        startEnemyInSupply = CInt((tEnemyInSupply * 100) / Math.Max(1, tEnemyTroops))

        Return 0
    End Function

    ''' <summary>
    ''' Computes the same totals as SetStartValues for the end state, except that friendly and enemy
    ''' troops are counted only inside the window here.
    ''' </summary>
    Public Function SetEndValues() As Integer
        Dim x As Integer
        Dim y As Integer
        Dim cnt As Integer = 0
        Dim tFriendlyVP As Integer = 0
        Dim tEnemyVP As Integer = 0
        Dim tFriendlyTroops As Integer = 0
        Dim tEnemyTroops As Integer = 0
        Dim tFriendlyHex As Integer = 0
        Dim tFriendlyInSupply As Integer = 0
        Dim tEnemyInSupply As Integer = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight

                If owner.Value(x, y) = 1 Then

                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tFriendlyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If

                    ' Friendly troops, road hexes and in-supply troops are all restricted to the
                    ' window here; the VP sum above is not.
                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then
                        If troops.Value(x, y) > 0 Then tFriendlyTroops += troops.Value(x, y)

                        If TGame.HandyFunctionsObj.HasHexRoad(x, y, 0) = True Then
                            tFriendlyHex += 1
                        End If

                        If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tFriendlyInSupply += troops.Value(x, y)
                        End If
                    End If

                ElseIf owner.Value(x, y) = 2 Then

                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tEnemyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If

                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then

                        If troops.Value(x, y) > 0 Then tEnemyTroops += troops.Value(x, y)

                        If enemySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tEnemyInSupply += troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next

        ' For example, 90 of 120 window troops in supply gives 75.
        endPercentageInSupply = CInt((tFriendlyInSupply * 100) / Math.Max(1, tFriendlyTroops))

        If tEnemyTroops = 0 Then tEnemyTroops = 1
        If tEnemyVP = 0 Then tEnemyVP = 1

        endFriendlyHex = tFriendlyHex
        endFriendlyTroops = tFriendlyTroops
        endEnemyTroops = tEnemyTroops
        endFriendlyVP = tFriendlyVP
        endEnemyVP = tEnemyVP

        endEnemyInSupply = CInt((tEnemyInSupply * 100) / Math.Max(1, tEnemyTroops))
        Return 0
    End Function


    ''' <summary>
    ''' Computes end totals where VP counts only hexes whose useFrontMatrix value equals useFrontID.
    ''' Troop totals still cover the whole map, and the supply and road counts cover the window.
    ''' Friendly VP is floored at 1 as well, so a front with no VP hexes shows 1 on both sides.
    ''' </summary>
    Public Function SetEndValuesForSpecificFront(ByRef useFrontMatrix As AIMatrix, ByVal useFrontID As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim cnt As Integer = 0
        Dim tFriendlyVP As Integer = 0
        Dim tEnemyVP As Integer = 0
        Dim tFriendlyTroops As Integer = 0
        Dim tEnemyTroops As Integer = 0
        Dim tFriendlyHex As Integer = 0
        Dim tFriendlyInSupply As Integer = 0
        Dim tEnemyInSupply As Integer = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight

                If owner.Value(x, y) = 1 Then

                    If useFrontMatrix.Value(x, y) = useFrontID Then
                        If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                            tFriendlyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If

                    If troops.Value(x, y) > 0 Then tFriendlyTroops += troops.Value(x, y)

                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then
                        If TGame.HandyFunctionsObj.HasHexRoad(x, y, 0) = True Then
                            tFriendlyHex += 1
                        End If

                        If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tFriendlyInSupply += troops.Value(x, y)
                        End If
                    End If

                ElseIf owner.Value(x, y) = 2 Then
                    If useFrontMatrix.Value(x, y) = useFrontID Then
                        If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                            tEnemyVP += ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If

                    If troops.Value(x, y) > 0 Then tEnemyTroops += troops.Value(x, y)

                    If x >= limX And x <= limX2 And y >= limY And y <= limY2 Then
                        If enemySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            tEnemyInSupply += troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next

        endPercentageInSupply = CInt((tFriendlyInSupply * 100) / Math.Max(1, tFriendlyTroops))

        If tEnemyTroops = 0 Then tEnemyTroops = 1
        If tEnemyVP = 0 Then tEnemyVP = 1
        If tFriendlyVP = 0 Then tFriendlyVP = 1

        endFriendlyHex = tFriendlyHex
        endFriendlyTroops = tFriendlyTroops
        endEnemyTroops = tEnemyTroops
        endFriendlyVP = tFriendlyVP
        endEnemyVP = tEnemyVP

        endEnemyInSupply = CInt((tEnemyInSupply * 100) / Math.Max(1, tEnemyTroops))
        Return 0
    End Function

    ''' <summary>
    ''' Scores the current state against the baseline. score1 is the change in the friendly-to-enemy
    ''' troop ratio times 100, and score2 is the same for VP. For example, start troops of 100
    ''' against 200 (0.5) and current troops of 120 against 150 (0.8) give score1 = 30. Totals here
    ''' cover the whole map, not the window.
    ''' </summary>
    Public Function GetScore(ByVal logFileName As String, ByVal DoLog As Boolean, ByVal plan As AIFrontList, ByVal halfscoreCalc As Boolean) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tFriendlyVP As Integer
        Dim tEnemyVP As Integer
        Dim tFriendlyTroops As Integer
        Dim tEnemyTroops As Integer
        Dim percent1 As Single
        Dim percent2 As Single
        Dim score1 As Integer
        Dim score2 As Integer
        Dim TotalScore As Integer = 0
        Dim ratio1 As Single
        Dim ratio2 As Single
        Dim i As Integer
        Dim front As Integer
        Dim s As String
        Dim unr As Integer


        tFriendlyVP = 0
        tEnemyVP = 0
        tFriendlyTroops = 0
        tEnemyTroops = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 1 Then

                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tFriendlyVP = tFriendlyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then tFriendlyTroops = tFriendlyTroops + troops.Value(x, y)
                ElseIf owner.Value(x, y) = 2 Then

                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                        tEnemyVP = tEnemyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then tEnemyTroops = tEnemyTroops + troops.Value(x, y)
                End If
            Next
        Next

        ' Floored at 1 so the ratios below never divide by zero.
        If tEnemyTroops = 0 Then tEnemyTroops = 1
        If tEnemyVP = 0 Then tEnemyVP = 1

        ' ratio1 comes from the totals SetStartValues recorded in the constructor; Clone carries
        ' them over to a copy.
        ratio1 = startFriendlyTroops / startEnemyTroops
        ratio2 = tFriendlyTroops / tEnemyTroops

        score1 = CInt((ratio2 - ratio1) * 100)

        percent1 = startFriendlyVP / startEnemyVP
        percent2 = tFriendlyVP / tEnemyVP

        score2 = CInt((percent2 - percent1) * 100)

        score2 = score2 * 1

        TotalScore = score1 + score2

        ' Unless this is itself a half-score, the result is averaged with every filled halfScore
        ' slot, and y starts at 1 to count the current score. A current 30 with half scores of 10
        ' and 20 gives (30 + 10 + 20) / 3 = 20.
        If halfscoreCalc = False Then
            y = 1

            For i = 0 To 99
                If halfScore(i) > -999999 Then
                    y = y + 1
                    TotalScore = TotalScore + halfScore(i)
                End If
            Next
            TotalScore = CInt(TotalScore / y)
        End If

        ' With DoLog, the method calls ai.ClearLog and passes the inputs of both sub-scores, each
        ' half score and every front of plan to ai.AddLog. It ends with ai.WriteLog under
        ' "score=", the total, "_" and logFileName.
        If DoLog = True Then
            ai.ClearLog()

            ai.AddLog("StartFriendlyTroops = " & startFriendlyTroops.ToString)
            ai.AddLog("StartEnemyTroops = " & startEnemyTroops.ToString)
            ai.AddLog("EndFriendlyTroops = " & tFriendlyTroops.ToString)
            ai.AddLog("EndEnemyTroops = " & tEnemyTroops.ToString)

            ai.AddLog("Initial Ratio = " & ratio1.ToString & ", End Ratio = " & ratio2.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score1 = " & score1.ToString)
            ai.AddLog("")

            ai.AddLog("StartFriendlyVP = " & startFriendlyVP.ToString)
            ai.AddLog("StartEnemyVP = " & startEnemyVP.ToString)
            ai.AddLog("EndFriendlyVP = " & tFriendlyVP.ToString)
            ai.AddLog("EndEnemyVP = " & tEnemyVP.ToString)
            ai.AddLog("Initial Ratio = " & percent1.ToString & ", End Ratio = " & percent2.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score2 = " & score2.ToString)
            ai.AddLog("")


            If halfscoreCalc = False Then
                For i = 0 To 99
                    If halfScore(i) > -999999 Then
                        ai.AddLog("Round " & i.ToString & " score: " & halfScore(i).ToString)
                    End If
                Next
            End If

            ai.AddLog("")
            ai.AddLog("Final Score = " & TotalScore.ToString)
            ai.AddLog("")
            ai.AddLog("---------------------")
            ai.AddLog("FRONTS:")
            ai.AddLog("")

            ' Type 1 fronts also show their starting stance, and type 2 fronts show their target
            ' front and distance. A stance value of 1 is written as RETREAT.
            For front = 0 To plan.Counter
                s = ""
                If plan.Front(front).FrontType = 1 Then s = " , type: FRONTLINE"
                If plan.Front(front).FrontType = 2 Then s = " , type: RESERVE"
                If plan.Front(front).FrontType = 1 Then
                    s = s & vbCrLf
                    s = s & "STANCE: "
                    If plan.Front(front).StartStance = DC2Enumerations.FrontStance.Offensive Then s = s & "ATTACK"
                    If plan.Front(front).StartStance = DC2Enumerations.FrontStance.Defensive Then s = s & "HOLD"
                    If plan.Front(front).StartStance = 1 Then s = s & "RETREAT"
                End If
                s = s & ", AVG.STRENGTH: " & plan.Front(front).AverageStrength.ToString
                If plan.Front(front).FrontType = 2 Then
                    s = s & vbCrLf
                    s = s & "TARGET-FRONT: " & plan.Front(front).TargetFrontID.ToString
                    s = s & ", DISTANCE: " & plan.Front(front).Distance.ToString
                End If

                ai.AddLog("FRONT " & plan.Front(front).FrontID.ToString & s)
                ai.AddLog("----------------------------------")

                ' units.unr holds unit numbers, so the names come straight from UnitObj.
                For i = 0 To plan.Front(front).units.counter
                    unr = plan.Front(front).units.unr(i)
                    ai.AddLog(ai.game.Data.UnitObj(unr).Name)
                Next
                ai.AddLog("")
            Next

            ai.WriteLog("score=" & TotalScore.ToString & "_" & logFileName)
        End If

        Return TotalScore
    End Function

    ''' <summary>
    ''' owner always spans the whole map, even for a windowed world, so reads outside the window
    ''' still work.
    ''' </summary>
    Public Sub SetOwner()
        owner = ai.SetOwnerMatrix(0, 0, ai.map.MapWidth, ai.map.MapHeight)
    End Sub

    ''' <summary>
    ''' Builds friendlySupply. In a partial window, only the window's border hexes are seeded, with
    ''' ai.friendlySupplyMatrix values, so the expansion inside continues from the global picture.
    ''' Otherwise each active supply point of the current regime (slots 0 to 3) starts at 0, plus
    ''' any extra from the string list. Either way the matrix starts at 9999, and
    ''' ExpandAsSimplifiedSupplyMatrix then spreads it over owner value 1 within the window.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupply()
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim distance As Integer
        Dim coord As CoordList
        Dim aslID As Integer
        Dim t0 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t7 As Integer
        Dim nr As Integer

        ' limX above -1 together with a window smaller than the map selects the border-seeding
        ' path.
        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            friendlySupply = New AIMatrix(ai)
            friendlySupply.SetAllValuesTo(9999)

            For x = limX To limX2
                For y = limY To limY2
                    If x = limX Or x = limX2 Or y = limY Or y = limY2 Then
                        friendlySupply.Value(x, y) = ai.friendlySupplyMatrix.Value(x, y)
                    End If
                Next
            Next
        Else
            friendlySupply = New AIMatrix(ai)
            friendlySupply.SetAllValuesTo(9999)

            coord = New CoordList
            distance = 0

            'GRABBING VP FROM STRINGLIST
            If ai.game.Data.Product = 6 Then
                ' When Product is 6 and the list has a Width of at least 7, rows whose column 0
                ' equals the current turn add a start value from column 7 at the coordinates in
                ' columns 1 and 2. A regime with AI set gets half, so 30 becomes 15.
                aslID = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 48, 0, 0))
                If aslID > -1 Then
                    If ai.game.Data.StringListObj(aslID).Width >= 7 Then
                        For i = 0 To ai.game.Data.StringListObj(aslID).Length
                            t0 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 0)))
                            If t0 = ai.game.Data.Turn Then
                                t1 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 1)))
                                t2 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 2)))
                                t7 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 7)))
                                If t7 > 0 Then
                                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).AI = True Then
                                        t7 = CInt(t7 / 2)
                                    End If

                                    coord.AddCoord(t1, t2, 0, t7, 0)
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            For i = 0 To 3

                ' A seeded source starts at 0 plus any matching string-list value, so with 15 the
                ' supply from that point begins 15 further out. FindSlot returns -1 when no row
                ' matches the source coordinates.
                If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn(), i) = True Then
                    x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn(), i)
                    y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn(), i)

                    friendlySupply.Value(x, y) = 0

                    nr = coord.FindSlot(x, y, 0)

                    If nr > -1 Then
                        friendlySupply.Value(x, y) += coord.coord(nr).data1
                    End If

                End If
            Next
        End If

        friendlySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, Nothing, limX, limY, limX2, limY2)
    End Sub

    ''' <summary>
    ''' Uses the same seeding as CellularAutomatonSetFriendlySupply, without the string-list extras.
    ''' In a partial window the border comes from ai.friendlySupplyMatrix; otherwise the current
    ''' regime's active supply points start at 0. The route expansion then runs over owner value 1
    ''' in the window.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupplyRoute()
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer


        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            friendlySupplyRoute = New AIMatrix(ai)
            friendlySupplyRoute.SetAllValuesTo(9999)

            For x = limX To limX2
                For y = limY To limY2
                    If x = limX Or x = limX2 Or y = limY Or y = limY2 Then
                        friendlySupplyRoute.Value(x, y) = ai.friendlySupplyMatrix.Value(x, y)
                    End If
                Next
            Next
        Else
            friendlySupplyRoute = New AIMatrix(ai)
            friendlySupplyRoute.SetAllValuesTo(9999)

            For i = 0 To 3
                If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn(), i) = True Then
                    x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn(), i)
                    y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn(), i)

                    friendlySupplyRoute.Value(x, y) = 0
                End If
            Next
        End If

        friendlySupplyRoute.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, False, False, True, 0, False, 1.0F, 0, Nothing, limX, limY, limX2, limY2)

    End Sub


    ''' <summary>
    ''' Builds enemy supply. In a partial window the border comes from ai.enemySupplyMatrix.
    ''' Otherwise every regime that IsAlliedOrSelf reports as neither allied nor the current turn
    ''' contributes its active points 0 to 3, each starting at 0 plus its string-list value. The
    ''' expansion runs over owner value 2.
    ''' </summary>
    Public Sub CellularAutomatonSetEnemySupply()
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim distance As Integer
        Dim coord As CoordList
        Dim aslID As Integer
        Dim t0 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t7 As Integer
        Dim nr As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            enemySupply = New AIMatrix(ai)
            enemySupply.SetAllValuesTo(9999)

            For x = limX To limX2
                For y = limY To limY2
                    If x = limX Or x = limX2 Or y = limY Or y = limY2 Then
                        enemySupply.Value(x, y) = ai.enemySupplyMatrix.Value(x, y)
                    End If
                Next
            Next
        Else
            enemySupply = New AIMatrix(ai)
            enemySupply.SetAllValuesTo(9999)

            coord = New CoordList
            distance = 0

            'GRABBING VP FROM STRINGLIST
            If ai.game.Data.Product = 6 Then
                aslID = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 48, 0, 0))
                If aslID > -1 Then
                    If ai.game.Data.StringListObj(aslID).Width >= 7 Then
                        For i = 0 To ai.game.Data.StringListObj(aslID).Length
                            t0 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 0)))
                            ' Here rows whose turn column differs from the current turn are taken,
                            ' and the halving depends on whether that row's regime t0 has AI set.
                            If t0 <> ai.game.Data.Turn Then
                                t1 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 1)))
                                t2 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 2)))
                                t7 = CInt(Val(ai.game.Data.StringListObj(aslID).Data(i, 7)))
                                If t7 > 0 Then
                                    If ai.game.Data.RegimeObj(t0).AI = True Then
                                        t7 = CInt(t7 / 2)
                                    End If

                                    coord.AddCoord(t1, t2, 0, t7, 0)
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            For z = 0 To ai.game.Data.RegimeCounter
                If ai.game.HandyFunctionsObj.IsAlliedOrSelf(z, ai.game.Data.Turn, False) = False Then
                    For i = 0 To 3

                        If ai.VAR_SUPPLY_ACTIVE(z, i) = True Then
                            x = ai.VAR_SUPPLY_X(z, i)
                            y = ai.VAR_SUPPLY_Y(z, i)

                            enemySupply.Value(x, y) = 0

                            nr = coord.FindSlot(x, y, 0)

                            If nr > -1 Then
                                enemySupply.Value(x, y) += coord.coord(nr).data1
                            End If
                        End If
                    Next
                End If
            Next


        End If

        enemySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, owner, 2, Nothing, limX, limY, limX2, limY2)
    End Sub

    ''' <summary>
    ''' Rebuilds enemySupply against the current owner, after the friendly attacks of the same
    ''' iteration have changed it.
    ''' </summary>
    Public Sub CellularAutomatonEnemyNextTurn()
        CellularAutomatonSetEnemySupply()
    End Sub

    ''' <summary>
    ''' Rebuilds both friendly supply matrices after the enemy step has changed owner.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyNextTurn()
        CellularAutomatonSetFriendlySupply()
        CellularAutomatonSetFriendlySupplyRoute()
    End Sub


    ''' <summary>
    ''' The order matters. EncirclementSizesFriendly rebuilds encircleId and encircleSize, which
    ''' MagicRetreatsFriendly then reads, and both read the friendlySupply that was rebuilt just
    ''' before them in the iteration.
    ''' </summary>
    Public Sub CellularImprovementsDc4()
        IncreaseFrontAreaSize()
        EncirclementSizesFriendly()
        MagicRetreatsFriendly()
    End Sub

    ''' <summary>
    ''' Widens frontline. ro is a copy of owner passed through SetAllValuesNotValueXTo(0, 2) and
    ''' ExpandAndAddValueForAnyRegime, and then reduced by 2. The loop turns it into a mask of 1 for
    ''' values from 1 to VAR_FRONTLINE_DEPTH and 0 above that. frontline is then expanded within
    ''' that mask with a limit of VAR_FRONTLINE_DEPTH + 1.
    ''' </summary>
    Public Sub IncreaseFrontAreaSize()
        Dim x As Integer
        Dim y As Integer

        Dim ro As AIMatrix

        ro = owner.Clone
        ro.SetAllValuesNotValueXTo(0, 2)
        ro.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        ro.SetAllValuesSubtractWith(2)

        ' With a depth of 3, values 1, 2 and 3 become 1, and values of 4 or more become 0. Values
        ' of 0 or less are left as they are.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If ro.Value(x, y) > ai.VAR_FRONTLINE_DEPTH Then
                    ro.Value(x, y) = 0
                ElseIf ro.Value(x, y) > 0 Then
                    ro.Value(x, y) = 1
                End If
            Next
        Next

        frontline.ExpandValueForAnyRegimeWithinMask(ro, ai.VAR_FRONTLINE_DEPTH + 1)
    End Sub


    ''' <summary>
    ''' Numbers the friendly pockets. tempOwner is owner passed through SetAllValuesNotValueXTo(0,
    ''' 1). Every supplied hex next to a cut-off one (friendlySupply above 999) is zeroed in it,
    ''' which keeps those hexes out of the mask used when pocket ids are expanded. Each unnumbered
    ''' cut-off friendly hex then gets the next id, expanded within that mask, and encircleSize
    ''' counts the hexes per id.
    ''' </summary>
    Public Sub EncirclementSizesFriendly()
        Dim x As Integer
        Dim y As Integer
        Dim range As Integer
        Dim co As Coordinate
        Dim gotOne As Integer
        Dim counter As Integer
        Dim tempOwner As AIMatrix

        encircleId = New AIMatrix(ai)
        tempOwner = owner.Clone
        tempOwner.SetAllValuesNotValueXTo(0, 1)

        For x = limX To limX2
            For y = limY To limY2
                If friendlySupply.Value(x, y) > 999 Then
                    ' HexNeighbour is asked for the values 1 to 6 around the hex, and a result off
                    ' the map is skipped.
                    For range = 1 To 6
                        co = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, range)
                        If co.onmap = True Then
                            If friendlySupply.Value(co.x, co.y) <= 999 Then
                                tempOwner.Value(co.x, co.y) = 0
                            End If
                        End If
                    Next
                End If
            Next
        Next

        encircleSize = New SimpleList()

        counter = 0
        gotOne = 1
        ' Rescans until a full pass assigns no new id, so every cut-off friendly window hex ends
        ' up in some pocket.
        Do While gotOne = 1
            gotOne = 0
            For x = limX To limX2
                For y = limY To limY2
                    If friendlySupply.Value(x, y) >= 999 Then
                        If owner.Value(x, y) = 1 Then
                            If encircleId.Value(x, y) < 1 Then
                                counter += 1
                                encircleId.Value(x, y) = counter
                                encircleId.ExpandSpecificValueForSameRegimeWithinMask(counter, 99, tempOwner)
                                gotOne = 1
                            End If
                        End If
                    End If
                Next
            Next
        Loop

        ' A pocket of 7 hexes with id 2 ends with Id 2 and Weight 7.
        For x = limX To limX2
            For y = limY To limY2
                If encircleId.Value(x, y) > 0 Then
                    encircleSize.AddWeight(encircleId.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Lets troops in small pockets break out to nearby supplied friendly hexes. ro is the friendly
    ''' part of owner with pocket and cut-off hexes zeroed, then expanded, and a pocket hex moves
    ''' only when its ro value is at most the pocket's maxDist. Pockets of up to 4 hexes reach 4, up
    ''' to 14 reach 3, and up to 25 reach 2. Larger pockets keep maxDist 0 and never move, since no
    ''' supplied hex lies at distance 0.
    ''' </summary>
    Public Sub MagicRetreatsFriendly()
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim i As Integer
        Dim size As Integer
        Dim weight As Integer
        Dim maxDist As Integer
        Dim dist As Integer
        Dim score As Integer
        Dim bestScore As Integer
        Dim bestTx As Integer
        Dim bestTy As Integer
        Dim ro As AIMatrix

        ro = owner.Clone
        ro.SetAllValuesNotValueXTo(0, 1)

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If encircleId.Value(x, y) > 0 Or friendlySupply.Value(x, y) >= 999 Then
                    ro.Value(x, y) = 0
                End If
            Next
        Next
        ro.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        For i = 0 To encircleSize.Counter
            ' size holds the pocket id, not its size; weight is the hex count.
            size = encircleSize.Id(i)
            weight = encircleSize.Weight(i)
            maxDist = 0
            If weight <= 4 Then
                maxDist = 4
            ElseIf weight <= 14 Then
                maxDist = 3
            ElseIf weight <= 25 Then
                maxDist = 2
            End If

            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If encircleId.Value(x, y) = size Then
                        If ro.Value(x, y) <= maxDist Then
                            If troops.Value(x, y) > 0 Then
                                bestTx = -1
                                bestScore = 999999
                                ' The box is one larger than maxDist on each side, and Distance
                                ' then keeps only hexes within maxDist. Targets are not limited to
                                ' the window.
                                For tx = x - (maxDist + 1) To x + (maxDist + 1)
                                    For ty = y - (maxDist + 1) To y + (maxDist + 1)
                                        If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight Then
                                            If friendlySupply.Value(tx, ty) < 999 And owner.Value(tx, ty) = 1 Then
                                                score = 0
                                                dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, maxDist)
                                                If dist <= maxDist Then
                                                    ' The lowest score wins, so a target on the same
                                                    ' front always beats one on another front. Within
                                                    ' each group, a hex closer than
                                                    ' VAR_SUPPLY_25PERCENT_RANGE in supply wins; with
                                                    ' maxDist 3 the costs are 30, 60, 300 and 600. Ties
                                                    ' keep the first hex found.
                                                    If frontline.Value(tx, ty) = frontline.Value(x, y) Then
                                                        If friendlySupply.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            score = maxDist * 10
                                                        Else
                                                            score = maxDist * 20
                                                        End If
                                                    Else
                                                        If friendlySupply.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            score = maxDist * 100
                                                        Else
                                                            score = maxDist * 200
                                                        End If
                                                    End If

                                                    If score < bestScore Then
                                                        bestScore = score
                                                        bestTx = tx
                                                        bestTy = ty
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                                ' The whole stack moves to the chosen hex.
                                If bestTx > -1 And bestScore < 999999 Then
                                    troops.Value(bestTx, bestTy) += troops.Value(x, y)
                                    troops.Value(x, y) = 0
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Evens out troops along each friendly front. frontUnitWeight sums unit weights per front: 16 for a
    ''' TempCategory 1 unit in supply, 6 out of supply, 4 for other units in supply, 1 out of
    ''' supply. frontStrength counts, per front, the hexes with ro 3 that hold troops, and their troops.
    ''' </summary>
    Public Sub EqualizeFrontFriendly()
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim hits As Integer
        Dim ro As AIMatrix
        Dim frontStrength As SimpleList
        Dim frontUnitWeight As SimpleList
        Dim percent As Single
        Dim nr As Integer


        ' ro is built from owner through SetAllValuesNotValueXTo(0, 2) and
        ' ExpandAndAddValueForAnyRegime; its value of 3 picks the hexes that are averaged.
        ro = owner.Clone
        ro.SetAllValuesNotValueXTo(0, 2)
        ro.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        frontStrength = New SimpleList
        frontUnitWeight = New SimpleList

        For x = limX To limX2
            For y = limY To limY2

                ' Unit weights come from every friendly window hex with units, whether supplied or
                ' not.
                If owner.Value(x, y) = 1 Then
                    If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        For i = 0 To ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter
                            hits = ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)
                            If ai.game.Data.UnitObj(hits).TempCategory = 1 Then
                                If friendlySupply.Value(x, y) < 999 Then
                                    frontUnitWeight.AddWeight(frontline.Value(x, y), 16, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    frontUnitWeight.AddWeight(frontline.Value(x, y), 6, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Else
                                If friendlySupply.Value(x, y) < 999 Then
                                    frontUnitWeight.AddWeight(frontline.Value(x, y), 4, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    frontUnitWeight.AddWeight(frontline.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        Next
                    End If

                    If frontline.Value(x, y) > 0 Then
                        If ro.Value(x, y) = 3 Then
                            If troops.Value(x, y) > 0 Then
                                hits = frontStrength.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                                ' A front's entry is created on its first counted hex. Weight
                                ' counts those hexes and Data1 sums their troops.
                                If hits = -1 Then
                                    frontStrength.Add(frontline.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                    hits = frontStrength.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                                End If
                                frontStrength.Weight(hits) += 1
                                frontStrength.Data1(hits) += troops.Value(x, y)
                            End If
                        End If
                    End If
                End If
            Next
        Next


        ' For each front, the blend share is the unit weight per counted hex over 16, capped at
        ' 1.5, minus 0.33, divided by 1.5 and capped at 1. Three counted hexes with a weight of 48
        ' give 48 / 16 / 3 = 1.0, then (1.0 − 0.33) / 1.5 = 0.447, so Data3 = 45. Below 0.33
        ' nothing is blended, and the cap of 1.5 keeps the friendly share at most 78.
        For nr = 0 To frontStrength.Counter
            If frontStrength.Weight(nr) > 0 Then
                percent = 1.0
                hits = frontUnitWeight.FindWeight(frontStrength.Id(nr), -1, -1, -1, -1, -1)
                ' FindWeight returns the summed weight. When none is found, percent stays 1.0,
                ' which also gives 45.
                If hits > 0 Then
                    percent = CSng(hits / 16 / frontStrength.Weight(nr))
                End If
                If percent > 1.5 Then percent = 1.5
                If percent > 0.33 Then
                    percent -= 0.33F
                    percent = percent / 1.5F
                    If percent > 1.0 Then percent = 1.0
                    ' Data2 is the average troops per counted hex, rounded up.
                    frontStrength.Data2(nr) = CInt(Math.Ceiling(frontStrength.Data1(nr) / frontStrength.Weight(nr)))
                    frontStrength.Data3(nr) = CInt(percent * 100.0F)
                Else
                    frontStrength.Data3(nr) = 0
                End If
            End If
        Next


        ' Each supplied counted hex moves Data3 percent of the way to its front's average. 100
        ' troops with an average of 60 and Data3 of 45 become 55 + 27 = 82. Unsupplied hexes that
        ' went into the average are not changed themselves.
        For x = limX To limX2
            For y = limY To limY2
                If friendlySupply.Value(x, y) < 999 And owner.Value(x, y) = 1 Then
                    If frontline.Value(x, y) > 0 Then
                        If ro.Value(x, y) = 3 And troops.Value(x, y) > 0 Then
                            hits = frontStrength.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            If hits > -1 Then
                                If frontStrength.Weight(hits) > 0 Then
                                    troops.Value(x, y) = CInt(troops.Value(x, y) * (100 - frontStrength.Data3(hits)) / 100.0) + CInt(frontStrength.Data2(hits) * frontStrength.Data3(hits) / 100.0)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Enemy counterpart of EqualizeFrontFriendly. fr is frontline expanded with
    ''' ExpandValueForAnyRegime(4, …), and enemy hexes with an fr value above 0 take part. ro, built
    ''' from the friendly side, picks hexes where it is 2, and negative troops in the window are
    ''' reset to 0 first. The share is capped at 2.0 instead of 1.5, so (2.0 − 0.33) / 1.5 = 1.11 is
    ''' cut to 1 and a dense enemy front is fully averaged.
    ''' </summary>
    Public Sub EqualizeFrontEnemy()
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim hits As Integer
        Dim ro As AIMatrix
        Dim fr As AIMatrix
        Dim frontStrength As SimpleList
        Dim frontUnitWeight As SimpleList
        Dim percent As Single
        Dim nr As Integer

        ro = owner.Clone
        ro.SetAllValuesNotValueXTo(0, 1)
        ro.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        fr = frontline.Clone
        fr.ExpandValueForAnyRegime(4, -1, False)

        frontStrength = New SimpleList
        frontUnitWeight = New SimpleList

        For x = limX To limX2
            For y = limY To limY2
                If troops.Value(x, y) < 0 Then troops.Value(x, y) = 0
                If owner.Value(x, y) = 2 Then
                    If fr.Value(x, y) > 0 Then
                        ' A hex with no units has a UnitCounter of -1, so this loop adds no weight
                        ' there.
                        For i = 0 To TGame.Data.MapObj(0).HexObj(x, y).UnitCounter
                            hits = TGame.Data.MapObj(0).HexObj(x, y).UnitList(i)
                            If ai.game.Data.UnitObj(hits).TempCategory = 1 Then
                                If enemySupply.Value(x, y) < 999 Then
                                    frontUnitWeight.AddWeight(fr.Value(x, y), 16, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    frontUnitWeight.AddWeight(fr.Value(x, y), 6, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Else
                                If enemySupply.Value(x, y) < 999 Then
                                    frontUnitWeight.AddWeight(fr.Value(x, y), 4, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    frontUnitWeight.AddWeight(fr.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If

                        Next
                        ' Only hexes where ro is 2 feed the enemy averages.
                        If ro.Value(x, y) = 2 Then
                            If troops.Value(x, y) > 0 Then
                                hits = frontStrength.FindNr(fr.Value(x, y), -1, -1, -1, -1, -1)
                                If hits = -1 Then
                                    frontStrength.Add(fr.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                    hits = frontStrength.FindNr(fr.Value(x, y), -1, -1, -1, -1, -1)
                                End If
                                frontStrength.Weight(hits) += 1
                                frontStrength.Data1(hits) += troops.Value(x, y)
                            End If
                        End If
                    End If
                End If
            Next
        Next


        For nr = 0 To frontStrength.Counter
            If frontStrength.Weight(nr) > 0 Then
                percent = 1.0
                hits = frontUnitWeight.FindWeight(frontStrength.Id(nr), -1, -1, -1, -1, -1)
                If hits > 0 Then
                    percent = CSng(hits / 16 / frontStrength.Weight(nr))
                End If
                If percent > 2.0 Then percent = 2.0
                If percent > 0.33 Then
                    percent -= 0.33F
                    percent = percent / 1.5F
                    If percent > 1.0 Then percent = 1.0
                    frontStrength.Data2(nr) = CInt(Math.Ceiling(frontStrength.Data1(nr) / frontStrength.Weight(nr)))
                    frontStrength.Data3(nr) = CInt(percent * 100.0F)
                Else
                    frontStrength.Data3(nr) = 0
                End If
            End If
        Next

        For x = limX To limX2
            For y = limY To limY2
                If enemySupply.Value(x, y) < 999 And owner.Value(x, y) = 2 Then
                    If fr.Value(x, y) > 0 Then
                        If ro.Value(x, y) = 2 And troops.Value(x, y) > 0 Then
                            hits = frontStrength.FindNr(fr.Value(x, y), -1, -1, -1, -1, -1)
                            If hits > -1 Then
                                If frontStrength.Weight(hits) > 0 Then
                                    ' This is the same blend as on the friendly side; at a Data3
                                    ' of 100, each hex simply takes its front's average.
                                    troops.Value(x, y) = CInt(troops.Value(x, y) * (100 - frontStrength.Data3(hits)) / 100.0) + CInt(frontStrength.Data2(hits) * frontStrength.Data3(hits) / 100.0)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' friendlyBottleneck is derived from friendlySupply, so the supply is rebuilt first to match
    ''' the current owner.
    ''' </summary>
    Private Sub RefreshFriendlyBottleneck()
        CellularAutomatonSetFriendlySupply()
        friendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(Nothing, friendlySupply, owner, False, 2)
    End Sub

    ''' <summary>
    ''' Enemy turn, driven by VAR_ENEMYMOVE_PROGNOSIS_MODE. For mode 1 or below it runs a spread, an
    ''' optional early attack (0.1 for negative modes, 0.05 for mode 1, none for 0), two more
    ''' spreads, the main attack and further spreads. Modes 0 and up then move toward the front, and
    ''' modes 2 and above do only that move. The last argument of each spread is its callNumber,
    ''' which sets the widest river class it may cross.
    ''' </summary>
    Public Sub CellularAutomatonEnemyForces()
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= 1 Then
            RefreshFriendlyBottleneck()
            CellularAutomatonEnemySpreadOut(1, False, 1)
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE < 0 Then
                CellularAutomatonEnemyAttack(0.1)
            ElseIf ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
                CellularAutomatonEnemyAttack(0.05)
            End If
            CellularAutomatonEnemySpreadOut(1, True, 2)
            CellularAutomatonEnemySpreadOut(1, False, 3)


            ' The main attack's strength falls with run: 0.35, 0.3, 0.25 and 0.2 for runs 1 to 4,
            ' then 1 / (run + 1), so run 5 gives about 0.167.
            If run = 1 Then
                CellularAutomatonEnemyAttack(0.35)
            ElseIf run = 2 Then
                CellularAutomatonEnemyAttack(0.3)
            ElseIf run = 3 Then
                CellularAutomatonEnemyAttack(0.25)
            ElseIf run = 4 Then
                CellularAutomatonEnemyAttack(0.2)
            Else
                CellularAutomatonEnemyAttack(1.0F / (run + 1))
            End If

            ' In mode 1 the fourth spread happens only in runs 1 and 2; in modes below 1 it always
            ' happens.
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 Then
                If run <= 2 Then
                    CellularAutomatonEnemySpreadOut(1, True, 4)
                End If
            Else
                CellularAutomatonEnemySpreadOut(1, True, 4)
            End If

            CellularAutomatonEnemySpreadOut(1, True, 5)
            CellularAutomatonEnemySpreadOut(1, False, 6)
        End If

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 Then
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If

    End Sub

    ''' <summary>
    ''' Runs the given number of iterations. run keeps counting across calls, while the iteration
    ''' number passed on restarts at 1 with each call.
    ''' </summary>
    Public Sub CellularAutomatonStartXIterations(ByVal iterations As Integer)
        Dim i As Integer


        For i = 1 To iterations

            run += 1
            ' From the second run on, front ids are re-expanded 2 steps and re-masked with owner,
            ' since the previous iteration moved hexes between the sides.
            If run > 1 Then
                frontline.ExpandUniquesValuesForSameRegime(2, -1, -1)
                frontline.RemoveValuesByMask(owner, 2, -1)
            End If

            CellularAutomatonFriendlyForces(frontList, i)

            ' Run 1 evens out the friendly fronts after the first friendly move, and run 2 evens
            ' out the enemy. tempOrigAutomatonPower is measured in run 1 after that friendly
            ' equalize, and the later statistics compare against it.
            If run = 1 Then EqualizeFrontFriendly()
            If run = 2 Then EqualizeFrontEnemy()

            If run = 1 Then CellularAutomatonSetStatsInitial()

            ' The enemy acts on a fresh enemySupply; friendly supply is then rebuilt for the
            ' pocket step and the statistics that follow.
            CellularAutomatonEnemyNextTurn()
            CellularAutomatonEnemyForces()
            CellularAutomatonFriendlyNextTurn()
            CellularImprovementsDc4()

            CellularAutomatonSetStats()
        Next
    End Sub


    ''' <summary>
    ''' Writes this iteration's per-front results into frontList. It first restores ai.frontMatrix
    ''' ids on friendly hexes that lost their frontline id, then builds each front's bounding box
    ''' and scans only the part inside the window. The results are the troops left, the share out of
    ''' supply, the share of original hexes still held, and a retreat-adjusted power share.
    ''' </summary>
    Public Sub CellularAutomatonSetStats()
        Dim front As Integer
        Dim cnt1 As Integer
        Dim tPower As Integer
        Dim outPower As Integer
        Dim outPercentage As Integer
        Dim retreatTotalScore As Integer
        Dim retreatHexCount As Integer
        Dim retreatHexCountApprox As Integer
        Dim retreatHexCountApprox2 As Integer
        Dim x As Integer
        Dim y As Integer
        Dim minPossibleFrontLineLeft As Integer
        Dim hexLeft As Integer


        ' Friendly hexes whose frontline id fell below 1 during the iteration get their
        ' ai.frontMatrix id back, so their troops count for their front again.
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                If owner.Value(x, y) = 1 Then
                    If ai.frontMatrix.Value(x, y) > 0 And frontline.Value(x, y) < 1 Then
                        frontline.Value(x, y) = ai.frontMatrix.Value(x, y)
                    End If
                End If
            Next
        Next

        ' For each front id, minmaxmatrix keeps Data1 = minimum x, Data2 = minimum y, Data3 =
        ' maximum x and Data4 = maximum y of its frontline hexes.
        Dim minmaxmatrix As SimpleList
        minmaxmatrix = New SimpleList

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight

                If frontline.Value(x, y) > 0 Then

                    cnt1 = minmaxmatrix.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)

                    If cnt1 = -1 Then
                        minmaxmatrix.Add(frontline.Value(x, y), 1, x, y, x, y, 0, True, False)
                    Else
                        If minmaxmatrix.Data1(cnt1) > x Then minmaxmatrix.Data1(cnt1) = x
                        If minmaxmatrix.Data3(cnt1) < x Then minmaxmatrix.Data3(cnt1) = x
                        If minmaxmatrix.Data2(cnt1) > y Then minmaxmatrix.Data2(cnt1) = y
                        If minmaxmatrix.Data4(cnt1) < y Then minmaxmatrix.Data4(cnt1) = y
                    End If
                End If
            Next
        Next


        For front = 0 To frontList.Counter

            With frontList.Front(front)
                .tempPowerLeftAfterIteration = 0

                tPower = 0
                hexLeft = 0
                retreatTotalScore = 0
                retreatHexCount = 0
                retreatHexCountApprox = 0
                retreatHexCountApprox2 = 0
                minPossibleFrontLineLeft = 0
                outPower = 0

                If .FrontType = 1 Then

                    Dim t1 As Integer = 0
                    Dim t2 As Integer = ai.map.MapWidth
                    Dim t3 As Integer = 0
                    Dim t4 As Integer = ai.map.MapHeight
                    Dim tt As Integer

                    tt = minmaxmatrix.FindNr(.FrontID, -1, -1, -1, -1, -1)

                    ' A front with no frontline hex left has no box, so its sums stay 0.
                    If tt > -1 Then
                        t1 = minmaxmatrix.Data1(tt)
                        t2 = minmaxmatrix.Data3(tt)
                        t3 = minmaxmatrix.Data2(tt)
                        t4 = minmaxmatrix.Data4(tt)

                        For x = t1 To t2
                            If x >= limX And x <= limX2 Then
                                For y = t3 To t4
                                    If y >= limY And y <= limY2 Then

                                        If frontline.Value(x, y) = .FrontID And owner.Value(x, y) = 1 Then

                                            ' minPossibleFrontLineLeft and
                                            ' tempPowerLeftAfterIteration both sum the front's
                                            ' friendly troops; only the first is later scaled by
                                            ' the retreat score.
                                            minPossibleFrontLineLeft += troops.Value(x, y)

                                            .tempPowerLeftAfterIteration += troops.Value(x, y)

                                            ' Supply worse than the midpoint of
                                            ' VAR_SUPPLY_MAXIMUM_RANGE and
                                            ' VAR_SUPPLY_25PERCENT_RANGE counts fully as out of
                                            ' supply, and supply worse than the midpoint of the
                                            ' 50% and 25% ranges counts for a third. With ranges
                                            ' of 100, 60 and 40, the cuts would fall at 80 and 50.
                                            If friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                                outPower += troops.Value(x, y)
                                            ElseIf friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                                outPower += CInt(troops.Value(x, y) / 3)
                                            End If
                                        End If

                                        ' Original front hexes that hold troops or have an
                                        ' ai.frontlinesMatrix value of 1 count as close when their
                                        ' VAR_MATRIX_RETREAT value is 1..25, and otherwise as
                                        ' medium when it is at most 50, including 0. The total and
                                        ' count below use every original front hex with a positive
                                        ' value.
                                        If ai.frontMatrix.Value(x, y) = .FrontID And (troops.Value(x, y) > 0 Or ai.frontlinesMatrix.Value(x, y) = 1) Then
                                            If ai.VAR_MATRIX_RETREAT.Value(x, y) <= 25 And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                                retreatHexCountApprox += 1
                                            ElseIf ai.VAR_MATRIX_RETREAT.Value(x, y) <= 50 Then
                                                retreatHexCountApprox2 += 1
                                            End If
                                        End If

                                        If ai.frontMatrix.Value(x, y) = .FrontID And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                            retreatHexCount += 1
                                            retreatTotalScore += ai.VAR_MATRIX_RETREAT.Value(x, y)
                                        End If

                                        ' tPower counts the original front hexes still held by the
                                        ' current turn's regime on the game map, each worth 1 plus
                                        ' its VP. hexLeft does the same for those that are also
                                        ' still on the front in this world.
                                        If ai.frontMatrix.Value(x, y) = .FrontID And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                            tPower += 1
                                            tPower += ai.game.Data.MapObj(0).HexObj(x, y).VP
                                        End If

                                        If frontline.Value(x, y) = .FrontID And owner.Value(x, y) = 1 And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                            hexLeft += 1
                                            hexLeft += ai.game.Data.MapObj(0).HexObj(x, y).VP
                                        End If

                                    End If
                                Next
                            End If
                        Next
                    End If
                End If


                ' For example, 30 troops out of supply among 120 left gives 25.
                If outPower > 0 Then
                    outPercentage = CInt((outPower * 100) / minPossibleFrontLineLeft)
                Else
                    outPercentage = 0
                End If

                'hvis kun max 10% af tempOrigAutomatonPower er tilbage i fuldskala, så er den udelukket fra supply-scoren.
                If minPossibleFrontLineLeft > .tempOrigAutomatonPower * 0.1 Then
                    ' For example, an average of 40 % over two earlier iterations and 50 % now give
                    ' (40 × 2 + 50) / 3 = 43.
                    .StatAvgPercentageOutOfSupply = CInt(((.StatAvgPercentageOutOfSupply * .StatIterationCount) + outPercentage) / (.StatIterationCount + 1))
                    .StatLastPercentageOutOfSupply = outPercentage
                    .StatIterationCount += 1
                ElseIf minPossibleFrontLineLeft < 1 Then
                    ' A front with nothing left at all is counted as 100% out of supply in the
                    ' same running average.
                    .StatAvgPercentageOutOfSupply = CInt(((.StatAvgPercentageOutOfSupply * .StatIterationCount) + 100) / (.StatIterationCount + 1))
                    .StatLastPercentageOutOfSupply = 100
                    .StatIterationCount += 1
                End If

                ' 8 points still held out of 10 gives 80; with no original points, the share is 0.
                If tPower > 0 Then
                    .statsHexLeftPercentage = CInt(Math.Ceiling(100 * hexLeft / tPower))
                Else
                    .statsHexLeftPercentage = 0
                End If

                ' Only run 1 records the plain power share. 49 left out of 99 gives (50 × 100) /
                ' 100 = 50; the value is never above 100 and is exactly 0 when nothing is left.
                If run = 1 Then
                    .statLastPowerPercentageRun1 = CInt(((minPossibleFrontLineLeft + 1) * 100) / (.tempOrigAutomatonPower + 1))

                    If minPossibleFrontLineLeft = 0 Then
                        .statLastPowerPercentageRun1 = 0
                    End If

                    If .statLastPowerPercentageRun1 > 100 Then .statLastPowerPercentageRun1 = 100
                End If
                ' The retreat score averages VAR_MATRIX_RETREAT over the front and averages that
                ' with the front's retreatAverageScore. It is then divided by the square root of
                ' the close count, and by the fourth root of the medium count minus 3 when that
                ' count is above 3. An average of 80 with a front score of 60 gives 70, and 4
                ' close hexes halve it to 35.
                If retreatHexCount > 0 Then
                    retreatTotalScore = CInt(retreatTotalScore / retreatHexCount)

                    retreatTotalScore = CInt((retreatTotalScore + .retreatAverageScore) / 2)

                    If retreatHexCountApprox > 0 Then
                        retreatTotalScore = CInt(retreatTotalScore / Math.Sqrt(retreatHexCountApprox))
                    End If

                    If retreatHexCountApprox2 > 3 Then
                        retreatTotalScore = CInt(retreatTotalScore / Math.Sqrt(Math.Sqrt(retreatHexCountApprox2 - 3)))
                    End If


                    ' In run 1 a score of 100 or more, and in later runs a score from 1 to 99,
                    ' adds an eighth of the original power and then scales by 100 / score. For
                    ' example, 40 left out of 80 with a score of 50 becomes (40 + 10) × 2 = 100.
                    If (retreatTotalScore >= 100 And run = 1) Or (retreatTotalScore > 0 And retreatTotalScore < 100 And run > 1) Then
                        minPossibleFrontLineLeft += CInt(.tempOrigAutomatonPower / 8)
                        minPossibleFrontLineLeft = CInt(minPossibleFrontLineLeft * (100 / retreatTotalScore))
                    End If


                End If

                ' With 100 left out of 80, this gives 10100 / 81, about 125, which is then cut to
                ' 100.
                .StatLastPowerPercentageFullRun = CInt(((minPossibleFrontLineLeft + 1) * 100) / (.tempOrigAutomatonPower + 1))


                If minPossibleFrontLineLeft = 0 Then
                    .StatLastPowerPercentageFullRun = 0
                End If

                If .StatLastPowerPercentageFullRun > 100 Then .StatLastPowerPercentageFullRun = 100

            End With
        Next

    End Sub

    ''' <summary>
    ''' Sets tempOrigAutomatonPower for each front to the troops on its friendly frontline hexes
    ''' across the whole map. Fronts other than type 1 get 0.
    ''' </summary>
    Public Sub CellularAutomatonSetStatsInitial()
        Dim front As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tPower As Integer
        Dim outPower As Integer

        For front = 0 To frontList.Counter

            With frontList.Front(front)
                tPower = 0
                outPower = 0


                If .FrontType = 1 Then


                    For x = 0 To ai.map.MapWidth
                        For y = 0 To ai.map.MapHeight
                            If frontline.Value(x, y) = .FrontID And owner.Value(x, y) = 1 Then
                                tPower += troops.Value(x, y)
                                If friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                        outPower += troops.Value(x, y)
                                    End If
                                ElseIf friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                        outPower += CInt(troops.Value(x, y) / 3)
                                    End If
                                End If

                            End If
                        Next
                    Next
                End If

                .tempOrigAutomatonPower = tPower

            End With
        Next


    End Sub

    ''' <summary>
    ''' Friendly turn. Every stack first moves toward the front. Then, on maps small enough for the
    ''' regime's ProdBonus, each front spreads and attacks with a range set by its stance and
    ''' strength; otherwise a lighter all-fronts spread and short attacks are used.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyForces(ByVal frontList As AIFrontList, ByVal iteration As Integer)
        Dim cnt As Integer
        Dim front As AIFront

        Dim attackRange As Integer


        If iteration = 1 Then
            ' Both iteration cases call the same move toward the front, with range 10 and minimum
            ' depth 3.
            CellularAutomatonMoveTowardsFront(10, 3)
        Else
            CellularAutomatonMoveTowardsFront(10, 3)
        End If


        ' The full path needs a ProdBonus of at least 250 with troops Width + Height up to 400, at
        ' least 100 up to 200, or at least 0 up to 120. A sum of 180 takes the full path with a
        ' ProdBonus of 100 but not with 50.
        If (ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 And (troops.Width + troops.Height <= 400)) Or (ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 And (troops.Width + troops.Height <= 200)) Or (ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 0 And (troops.Width + troops.Height <= 120)) Then

            For cnt = 0 To frontList.Counter
                front = frontList.Front(cnt)

                ' Each front spreads one hex twice, first on any side and then on roads only, both
                ' with callNumber 1, so only bridged rivers or rivers of class 0 are crossed.
                CellularAutomatonSpreadOut(front, 1, False, 1)
                CellularAutomatonSpreadOut(front, 1, True, 1)

            Next


            For cnt = 0 To frontList.Counter
                front = frontList.Front(cnt)

                If front.FrontType = 1 Then

                    ' attackRange is 4 by default. Offensive fronts with an OrigAverageStrength of
                    ' at least 3.6, 4.1 or 4.6 get 5, 6 or 7, and the first iteration adds 1. The
                    ' attack runs Ceiling(range / 2) steps, so an offensive front of 4.2 on
                    ' iteration 1 has range 7, attacks for 4 steps and spreads at callNumbers 3 to
                    ' 7.
                    attackRange = 4

                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                        attackRange = 4
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive And front.OrigAverageStrength >= 4.6 Then
                        attackRange = 7
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive And front.OrigAverageStrength >= 4.1 Then
                        attackRange = 6
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive And front.OrigAverageStrength >= 3.6 Then
                        attackRange = 5
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        attackRange = 4
                    Else
                        attackRange = 4
                    End If

                    If iteration = 1 Then
                        attackRange += 1
                    End If

                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then

                        'Hvis det er en oprindelig firsklinje, så skal den altid angribe. Men hvis det er en kunstig front, så er det kun på run > 1 der gælder. På den måde forbliver et slag 
                        'altid et primært anbefalet slag som andre syntetiske slag tager et stykke fra.
                        If front.FrontID < 1000000 Or run > 1 Then
                            CellularAutomatonAttack(front, Math.Max(1, CInt(Math.Ceiling(attackRange / 2))))
                        End If


                        ' The spreads alternate between any side and roads only, and each larger
                        ' callNumber lets troops cross wider rivers.
                        If attackRange >= 3 Then
                            CellularAutomatonSpreadOut(front, 1, False, 3)
                        End If

                        If attackRange >= 4 Then
                            CellularAutomatonSpreadOut(front, 1, True, 4)
                        End If

                        If attackRange >= 5 Then
                            CellularAutomatonSpreadOut(front, 1, False, 5)
                        End If

                        If attackRange >= 6 Then
                            CellularAutomatonSpreadOut(front, 1, True, 6)
                        End If

                        If attackRange >= 7 Then
                            CellularAutomatonSpreadOut(front, 1, False, 7)
                        End If

                    ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Or iteration > 1 Then


                        ' Every non-offensive stance takes this branch after the first iteration,
                        ' so the fall-back below happens only on iteration 1.
                        If front.FrontID < 1000000 Or run > 1 Then
                            If attackRange >= 2 Then
                                CellularAutomatonAttack(front, CInt(Math.Ceiling(attackRange / 2)))
                            End If
                        End If

                        If attackRange >= 3 Then
                            CellularAutomatonSpreadOut(front, 1, False, 3)
                        End If

                        If attackRange >= 4 Then
                            CellularAutomatonSpreadOut(front, 1, True, 4)
                        End If

                        If attackRange >= 5 Then
                            CellularAutomatonSpreadOut(front, 1, False, 5)
                        End If

                        If attackRange >= 6 Then
                            CellularAutomatonSpreadOut(front, 1, True, 6)
                        End If

                        If attackRange >= 7 Then
                            CellularAutomatonSpreadOut(front, 1, False, 7)
                        End If

                    ElseIf front.Stance = 1 Or front.Stance = 4 Then

                        ' Stances 1 and 4 fall back up to 4 hexes toward lower supply-route
                        ' values.
                        CellularAutomatonFallBack(front, 4)
                    End If

                ElseIf front.FrontType = 2 Then

                End If
            Next

        Else

            ' front has not been assigned yet in this branch, so it is Nothing and this range-2
            ' spread covers every front.
            CellularAutomatonSpreadOut(front, 2, False, 99)

            For cnt = 0 To frontList.Counter
                front = frontList.Front(cnt)

                If front.FrontType = 1 Then
                    attackRange = 4

                    ' The light path attacks with range 4: Max(1, CInt(4 / 2)) = 2 steps for
                    ' offensive fronts and 1 step otherwise.
                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                        If front.FrontID < 1000000 Or run > 1 Then
                            CellularAutomatonAttack(front, Math.Max(1, CInt(attackRange / 2)))
                        End If
                    ElseIf front.Stance = DC2Enumerations.FrontStance.Defensive Or iteration > 1 Then
                        If front.FrontID < 1000000 Or run > 1 Then
                            If attackRange >= 2 Then
                                CellularAutomatonAttack(front, 1)
                            End If
                        End If
                    End If

                ElseIf front.FrontType = 2 Then

                End If
            Next


            ' A final range-5 spread over all fronts.
            CellularAutomatonSpreadOut(Nothing, 5, False, 99)
        End If

    End Sub

    ''' <summary>
    ''' Runs one front's attack, repeated up to MAX_STEPS times while any attack happens. Each step
    ''' starts a new workmatrix, and a hex marked 1 in it has been hit or taken this step, so it no
    ''' longer adds support. Attacking hexes need troops and friendlySupply within
    ''' VAR_SUPPLY_25PERCENT_RANGE.
    ''' </summary>
    Public Sub CellularAutomatonAttack(ByVal front As AIFront, ByVal MAX_STEPS As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim counter As Integer
        Dim steps As Integer = 0
        Dim targetX As Integer
        Dim targetY As Integer
        Dim targetPower As Integer
        Dim targetRiverType As Integer
        Dim attr As Boolean
        Dim roadBoth As Boolean
        Dim attforce As Integer
        Dim bestforce As Integer
        Dim allowed As Boolean
        Dim attackerLoss As Integer
        Dim defenderLoss As Integer
        Dim attpower As Single
        Dim minpower As Single
        Dim takeOverRatio As Single
        Dim workmatrix As AIMatrix
        Dim hillBonus As Integer
        Dim troopsLeft As Integer
        Dim ct2 As Integer
        Dim ct3 As Integer

        Dim co As Coordinate

        attr = False

        Do
            counter = 0
            workmatrix = New AIMatrix(ai)

            For x = limX To limX2
                For y = limY To limY2

                    ' In run 1, only hexes of this front attack; from run 2 on, every window hex
                    ' qualifies whatever its front id.
                    If frontline.Value(x, y) = front.FrontID Or run > 1 Then
                        If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_25PERCENT_RANGE And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(x, y)) Then
                            If troops.Value(x, y) > 0 And workmatrix.Value(x, y) = 0 Then

                                targetX = -1
                                targetY = -1
                                targetPower = -1
                                targetRiverType = -1
                                attr = False

                                For ct3 = 0 To 5
                                    co = ai.TempHexNeighbour(x, y, ct3)

                                    If co.onmap = True Then

                                        ' A target is an enemy hex of this front or of no front,
                                        ' whose regime has RegimeRel 0 with the current turn,
                                        ' whose landscape has AIBlock below 1, and which lies in
                                        ' the limited front when one is set.
                                        If owner.Value(co.x, co.y) = 2 And (frontline.Value(co.x, co.y) = front.FrontID Or frontline.Value(co.x, co.y) < 1) Then
                                            If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(co.x, co.y).Regime) = 0 Then
                                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(co.x, co.y)) Then

                                                    ' attforce adds up the front's supporting neighbours
                                                    ' with OffensiveModifier applied.
                                                    attforce = CellularAutomatonGetTotalPowerOn(co.x, co.y, front, workmatrix, False)

                                                    ' targetPower holds the strongest force seen so far (it
                                                    ' starts at -1), so the neighbour that can be hit
                                                    ' hardest wins.
                                                    If attforce > targetPower Then

                                                        ' roadBoth is set when a road runs across this side in
                                                        ' both directions; attr takes it for the chosen target.
                                                        ' ct2 is the opposite side; for example, side 4 gives 7 - 6 = 1.
                                                        roadBoth = False
                                                        If TGame.Data.MapObj(0).HexObj(x, y).RoadType(ct3) > -1 Then
                                                            ct2 = ct3 + 3

                                                            If ct2 > 5 Then ct2 = ct2 - 6

                                                            If TGame.Data.MapObj(0).HexObj(co.x, co.y).RoadType(ct2) > -1 Then
                                                                roadBoth = True
                                                            End If
                                                        End If

                                                        ' A river on this side blocks the target unless a
                                                        ' road crosses it, and it always blocks when the
                                                        ' attacking hex's friendlySupply exceeds
                                                        ' VAR_SUPPLY_50PERCENT_RANGE.
                                                        allowed = True

                                                        'Hvis en bro eller floden ikke forhindrer angreb
                                                        If TGame.Data.MapObj(0).HexObj(x, y).RiverType(ct3) > -1 Then
                                                            If TGame.Data.MapObj(0).HexObj(x, y).RoadType(ct3) = -1 Then
                                                                allowed = False
                                                            End If

                                                            If friendlySupply.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                                allowed = False
                                                            End If
                                                        End If

                                                        If allowed = True Then

                                                            targetX = co.x
                                                            targetY = co.y
                                                            attr = roadBoth

                                                            targetPower = attforce
                                                            ' bestforce is the same support without
                                                            ' OffensiveModifier; it caps the loss of the
                                                            ' attacking side.
                                                            bestforce = CellularAutomatonGetTotalPowerOn(co.x, co.y, front, workmatrix, True)

                                                            ' targetRiverType is the river type that best shields the
                                                            ' target, or -1.
                                                            targetRiverType = CellularAutomatonGetBestRiver(co.x, co.y, workmatrix)

                                                        End If

                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                Next


                                If targetX > -1 Then

                                    ' attpower is the ratio of attack to defence, where the
                                    ' defence passes through ModifyPower as defender, which
                                    ' returns 1 for an empty hex.
                                    minpower = CellularAutomatonGetMinimumAttackAdvantage(front.Stance, ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType)

                                    attpower = CSng(targetPower / ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False))

                                    If attpower >= minpower Then
                                        ' Entrenchment above a third raises the threshold, and
                                        ' above two thirds when VAR_DC5_ALGO_ALLOWED is below 1.
                                        ' With entrenchment 60 and DC5 allowed, hillBonus is 60 −
                                        ' 33 = 27, so a threshold of 2 becomes 2 + CInt(0.54) = 3.
                                        hillBonus = TGame.HandyFunctionsObj.HexAverageEntrenchment(targetX, targetY)
                                        hillBonus -= CInt(100 / 3)
                                        If ai.VAR_DC5_ALGO_ALLOWED < 1 Then
                                            hillBonus -= CInt(100 / 3)
                                        End If
                                        If hillBonus > 0 Then
                                            minpower += CInt(minpower * hillBonus / 100.0F)
                                        End If

                                        ' A river target needs a road across in both directions.
                                        ' Without one, the threshold becomes 99999 and the check
                                        ' below fails.
                                        If targetRiverType > -1 Then
                                            If attr = False Then
                                                minpower = 99999
                                            End If
                                        End If

                                        If attpower >= minpower And minpower <= 999 Then

                                            attackerLoss = CellularAutomatonGetLossForAttacker(True, front.Stance, targetPower, ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False), ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType, bestforce)

                                            ' Above a ratio of 100, the attacking side loses
                                            ' nothing.
                                            If attpower > 100 Then attackerLoss = 0

                                            ' troopsLeft keeps the defenders before losses; it
                                            ' caps their loss and sets how many must retreat if
                                            ' the hex falls.
                                            troopsLeft = Math.Max(0, troops.Value(targetX, targetY))
                                            defenderLoss = CellularAutomatonGetLossForDefender(front.Stance, targetPower, ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False), troopsLeft)

                                            If attackerLoss > 0 Then CellularAutomatonModifyTroopsOn(targetX, targetY, front, attackerLoss, workmatrix)

                                            ' Losses may not drive troops below 0.
                                            troops.Value(targetX, targetY) = troops.Value(targetX, targetY) - defenderLoss

                                            If troops.Value(targetX, targetY) < 0 Then troops.Value(targetX, targetY) = 0

                                            ' The hex changes hands when the ratio reaches 3 for
                                            ' offensive fronts, 6 for defensive ones and 10
                                            ' otherwise.
                                            takeOverRatio = 10
                                            If front.Stance = DC2Enumerations.FrontStance.Offensive Then takeOverRatio = 3
                                            workmatrix.Value(targetX, targetY) = 1

                                            If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                                takeOverRatio = 6
                                            End If

                                            If attpower >= takeOverRatio Then

                                                ' If fewer than half the defenders survived, half
                                                ' are still counted as retreating: 40 before the
                                                ' fight with 10 left sends 20 to enemy neighbours.
                                                troops.Value(targetX, targetY) = Math.Max(troops.Value(targetX, targetY), CInt(troopsLeft / 2))

                                                CellularAutomatonRetreatEnemyTroops(targetX, targetY, front)

                                                ' owner is set before CellularAutomatonMoveIn, so
                                                ' the taken hex no longer counts as an enemy
                                                ' neighbour when the moving shares are worked out.
                                                owner.Value(targetX, targetY) = 1
                                                CellularAutomatonMoveIn(targetX, targetY, front, workmatrix)
                                                workmatrix.Value(targetX, targetY) = 1
                                                frontline.Value(targetX, targetY) = front.FrontID
                                                ' The new hex takes the supply distance of the
                                                ' attacking hex, so it can attack again in the next
                                                ' step.
                                                friendlySupply.Value(targetX, targetY) = friendlySupply.Value(x, y)
                                            End If

                                            ' counter is set for any attack, whether the hex was
                                            ' taken or not, so the step loop continues.
                                            counter = 1
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next
            Next

            steps += 1
        Loop While (counter > 0 And steps < MAX_STEPS)


    End Sub

    ''' <summary>
    ''' Runs enemy attacks against friendly hexes for up to 3 steps (2 in mode 1, none in mode 2),
    ''' with losses scaled by attackForceModifier. After each step with a capture, enemySupply is
    ''' rebuilt so the new hexes carry supply.
    ''' </summary>
    Public Sub CellularAutomatonEnemyAttack(ByVal attackForceModifier As Single)
        Dim MAX_STEPS As Integer = 3
        Dim x As Integer
        Dim y As Integer
        Dim counter As Integer
        Dim steps As Integer = 0
        Dim targetX As Integer
        Dim targetY As Integer
        Dim targetPower As Integer
        Dim targetRiverType As Integer
        Dim bestforce As Integer
        Dim allowed As Boolean
        Dim attackerLoss As Integer
        Dim defenderLoss As Integer
        Dim workmatrix As AIMatrix
        Dim attpower As Integer
        Dim plannedAttackAmount As Integer
        Dim reduceSum As Integer
        Dim cnt4 As Integer
        Dim cnt6 As Integer
        Dim bestNeighbourX As Integer
        Dim bestNeighbourY As Integer
        Dim minpower As Single

        Dim co As Coordinate

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            MAX_STEPS = 2
        End If

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then
            Exit Sub
        End If

        Do
            counter = 0
            workmatrix = New AIMatrix(ai)

            For x = limX To limX2
                For y = limY To limY2

                    ' Attacking hexes are enemy hexes in the window and limited front with more
                    ' than 10 troops, not yet used this step, whose regime has RegimeRel 0 with
                    ' the current turn or is that regime.
                    If owner.Value(x, y) = 2 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(x, y)) Then
                        If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(x, y).Regime) = 0 Or ai.map.HexObj(x, y).Regime = ai.game.Data.Turn Then
                            If enemySupply.Value(x, y) < 999 Or True Then
                                If troops.Value(x, y) > 10 And workmatrix.Value(x, y) = 0 Then

                                    bestNeighbourX = -1
                                    bestNeighbourY = -1
                                    bestforce = 0

                                    ' First pass: find the friendly neighbour with the highest
                                    ' friendlyBottleneck + 2 × vp that can be reached from this
                                    ' hex.
                                    For cnt6 = 0 To 5
                                        co = ai.TempHexNeighbour(x, y, cnt6)
                                        If co.onmap = True Then
                                            If owner.Value(co.x, co.y) = 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(co.x, co.y)) Then

                                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then

                                                    allowed = True

                                                    'Hvis en bro eller floden ikke forhindrer angreb
                                                    If ai.game.Data.MapObj(0).HexObj(x, y).RiverType(cnt6) > -1 Then

                                                        ' An unbridged river blocks until run × 50 exceeds
                                                        ' its MovePenalty(2): with a penalty of 120 it
                                                        ' blocks in runs 1 and 2 and opens in run 3. In this
                                                        ' first pass, an attacking hex beyond
                                                        ' VAR_SUPPLY_25PERCENT_RANGE of enemySupply is also
                                                        ' held back at rivers.
                                                        If ai.game.Data.MapObj(0).HexObj(x, y).Bridge(cnt6) = False Then
                                                            cnt4 = ai.game.Data.RiverTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).RiverType(cnt6)).MovePenalty(2)
                                                            If run * 50 <= cnt4 Then
                                                                allowed = False
                                                            End If
                                                        End If

                                                        If enemySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            allowed = False
                                                        End If
                                                    End If

                                                    If allowed = True Then

                                                        attpower = friendlyBottleneck.Value(co.x, co.y)

                                                        attpower += vp.Value(co.x, co.y) * 2

                                                        If attpower > bestforce Then
                                                            bestNeighbourX = co.x
                                                            bestNeighbourY = co.y
                                                            bestforce = attpower
                                                        End If

                                                    End If

                                                End If

                                            End If
                                        End If
                                    Next

                                    targetX = -1
                                    targetY = -1
                                    bestforce = -9999
                                    targetRiverType = -1

                                    ' Second pass: score every reachable friendly neighbour not
                                    ' yet hit this step, and the highest score becomes the target.
                                    For cnt6 = 0 To 5
                                        co = ai.TempHexNeighbour(x, y, cnt6)

                                        If co.onmap = True Then

                                            If workmatrix.Value(co.x, co.y) < 1 And owner.Value(co.x, co.y) = 1 Then

                                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(co.x, co.y)) Then

                                                    allowed = True

                                                    'Hvis en bro eller floden ikke forhindrer angreb
                                                    If ai.game.Data.MapObj(0).HexObj(x, y).RiverType(cnt6) > -1 Then

                                                        If ai.game.Data.MapObj(0).HexObj(x, y).Bridge(cnt6) = False Then
                                                            cnt4 = ai.game.Data.RiverTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).RiverType(cnt6)).MovePenalty(2)
                                                            If run * 50 <= cnt4 Then
                                                                allowed = False
                                                            End If
                                                        End If
                                                    End If

                                                    If allowed = True Then

                                                        attpower = CellularAutomatonGetTotalEnemyPowerOn(co.x, co.y, workmatrix)

                                                        ' An empty target scores 25 times the enemy power.
                                                        ' Otherwise the power is scaled by its ratio to the
                                                        ' defenders, clamped to 0.2..5, so power 100 against
                                                        ' 50 gives 50 + 50 × 2 = 150. The next line adds
                                                        ' troops × √bottleneck / 50, so 40 troops at a
                                                        ' bottleneck of 25 add 4.
                                                        If troops.Value(co.x, co.y) < 1 Then
                                                            attpower *= 25
                                                        Else
                                                            attpower = CInt((attpower / 2) + (attpower / 2) * Math.Max(0.2, Math.Min(5.0, (attpower / troops.Value(co.x, co.y)))))
                                                        End If

                                                        'Tager flere angreb pr. hex, hvis vi kan
                                                        attpower += CInt((troops.Value(x, y) * 1) * (Math.Sqrt(friendlyBottleneck.Value(co.x, co.y)) / 50.0))

                                                        ' The first pass's choice counts double, and then vp
                                                        ' adds vp × Max(3, vp): 6 for a vp of 2 and 25 for
                                                        ' 5.
                                                        If bestNeighbourX = co.x And bestNeighbourY = co.y Then
                                                            attpower *= 2
                                                        End If

                                                        attpower += vp.Value(co.x, co.y) * Math.Max(3, vp.Value(co.x, co.y))

                                                        If attpower > bestforce Then
                                                            targetX = co.x
                                                            targetY = co.y
                                                            bestforce = attpower
                                                            targetPower = CellularAutomatonGetTotalEnemyPowerOn(co.x, co.y, workmatrix)
                                                            targetRiverType = CellularAutomatonGetBestRiver(co.x, co.y, workmatrix)

                                                        End If

                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                    If targetX > -1 Then
                                        ' bestforce is recomputed for the chosen target and serves
                                        ' as the attack power in both loss formulas.
                                        bestforce = CellularAutomatonGetTotalEnemyPowerOn(targetX, targetY, workmatrix)

                                        ' The attack goes ahead only when the enemy power exceeds
                                        ' 10 and also exceeds the friendly defence times the
                                        ' threshold, which starts at 2.0 for stance 3.
                                        minpower = CellularAutomatonGetMinimumAttackAdvantage(3, ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType)

                                        If targetPower > 10 And targetPower > ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True) * minpower Then

                                            attackerLoss = CellularAutomatonGetLossForAttacker(False, 3, bestforce, ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True), ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType, -1)

                                            defenderLoss = CellularAutomatonGetLossForDefender(3, bestforce, ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True), troops.Value(targetX, targetY))

                                            ' A defender loss above the loss of the attacking side
                                            ' is pulled halfway down, and then both are scaled.
                                            ' Losses of 20 and 40 give 30 for the defender, and at
                                            ' 0.35 they become 7 and CInt(30 × 0.35 × 0.33) = 3.
                                            If defenderLoss > attackerLoss Then defenderLoss = CInt((defenderLoss + attackerLoss) / 2)

                                            attackerLoss = CInt(attackerLoss * attackForceModifier)
                                            defenderLoss = CInt(defenderLoss * attackForceModifier * 0.33F)

                                            CellularAutomatonModifyEnemyTroopsOn(targetX, targetY, attackerLoss, workmatrix)

                                            ' plannedAttackAmount is half the defenders before
                                            ' losses; if the hex falls, at least this many are
                                            ' moved out.
                                            plannedAttackAmount = CInt(troops.Value(targetX, targetY) / 2)

                                            ' The defender loss is clamped between 0 and the
                                            ' troops present.
                                            defenderLoss = Math.Min(Math.Max(0, defenderLoss), Math.Max(0, troops.Value(targetX, targetY)))

                                            troops.Value(targetX, targetY) = troops.Value(targetX, targetY) - defenderLoss

                                            reduceSum = 5
                                            If ai.VAR_ZONES_TYPE = 1 Then reduceSum = 7

                                            ' The hex falls when the remaining enemy power exceeds
                                            ' the defenders times 5, or times 7 with
                                            ' VAR_ZONES_TYPE 1. The defenders move to friendly
                                            ' neighbours; if none can take them, the hex holds and
                                            ' its troops are halved instead.
                                            If CellularAutomatonGetTotalEnemyPowerOn(targetX, targetY, workmatrix) > troops.Value(targetX, targetY) * reduceSum Then

                                                If plannedAttackAmount > troops.Value(targetX, targetY) Then
                                                    troops.Value(targetX, targetY) = plannedAttackAmount
                                                End If

                                                CellularAutomatonRetreatFriendlyTroops(targetX, targetY, frontline)

                                                If troops.Value(targetX, targetY) <= 0 Then

                                                    troops.Value(targetX, targetY) = 0

                                                    ' owner flips before CellularAutomatonEnemyMoveIn,
                                                    ' so the hex is not counted as a friendly neighbour
                                                    ' there. frontline is cleared, and the supply is
                                                    ' copied from the attacking hex.
                                                    owner.Value(targetX, targetY) = 2

                                                    CellularAutomatonEnemyMoveIn(targetX, targetY, workmatrix)
                                                    workmatrix.Value(targetX, targetY) = 1

                                                    frontline.Value(targetX, targetY) = 0
                                                    enemySupply.Value(targetX, targetY) = enemySupply.Value(x, y)

                                                    counter = 1
                                                Else
                                                    troops.Value(targetX, targetY) = CInt(troops.Value(targetX, targetY) / 2)
                                                End If


                                            End If

                                        End If

                                        'Dette ses som en chance for at soldater ikke trækker sig tilbage
                                        workmatrix.Value(targetX, targetY) = 1
                                    End If

                                End If
                            End If
                        End If
                    End If

                Next
            Next

            If counter > 0 Then CellularAutomatonSetEnemySupply()

            steps += 1
        Loop While (counter > 0 And steps < MAX_STEPS)

    End Sub


    ''' <summary>
    ''' Splits the troops of a taken hex among its passable enemy neighbours and then empties it.
    ''' Each share is the remaining troops divided by the neighbours still to serve, so 10 troops
    ''' over 3 neighbours go 3, 3 and 4. With no enemy neighbour the troops are simply removed, and
    ''' the return value is always 0.
    ''' </summary>
    Public Function CellularAutomatonRetreatEnemyTroops(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront) As Integer
        Dim num As Integer
        Dim dir As Integer = 0
        Dim back As Integer = 0

        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, dir)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 2 Then
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then
                        back += 1
                    End If
                End If
            End If
            dir += 1
        Loop While dir <= 5

        If back > 0 Then
            dir = 0
            Do
                co = ai.TempHexNeighbour(x, y, dir)
                If co.onmap = True Then
                    If owner.Value(co.x, co.y) = 2 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then
                            num = troops.Value(x, y) \ back
                            troops.Value(co.x, co.y) = troops.Value(co.x, co.y) + num
                            troops.Value(x, y) = troops.Value(x, y) - num
                            back -= 1
                        End If
                    End If
                End If
                dir += 1
            Loop While dir <= 5
        End If

        troops.Value(x, y) = 0
    End Function


    ''' <summary>
    ''' Moves the troops out of a friendly hex that is about to fall. Passable friendly neighbours
    ''' with the same front id are preferred; if there are none, any passable friendly neighbour
    ''' takes a share and the hex is emptied. Neighbours with no front id are given this hex's id.
    ''' With no friendly neighbour at all the troops stay, and the return value is always 0.
    ''' </summary>
    Public Function CellularAutomatonRetreatFriendlyTroops(ByVal x As Integer, ByVal y As Integer, ByVal frontlines As AIMatrix) As Integer
        Dim num As Integer = 0
        Dim back As Integer = 0, dir As Integer = 0
        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, dir)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 1 Then
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then

                        If frontlines.Value(co.x, co.y) = frontlines.Value(x, y) Then
                            back += 1

                        End If
                    End If
                End If
            End If
            dir += 1
        Loop While dir <= 5

        If back > 0 Then
            dir = 0
            Do
                co = ai.TempHexNeighbour(x, y, dir)
                If co.onmap = True Then
                    If owner.Value(co.x, co.y) = 1 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then
                            If frontlines.Value(co.x, co.y) = frontlines.Value(x, y) Then

                                ' Dividing by the neighbours still left hands the remainder to the
                                ' last one, so 10 troops over 3 neighbours leave 7, then 4, then
                                ' 0.
                                num = troops.Value(x, y) \ back
                                troops.Value(co.x, co.y) = troops.Value(co.x, co.y) + num
                                troops.Value(x, y) = troops.Value(x, y) - num

                                back -= 1


                                If frontlines.Value(co.x, co.y) = 0 Then frontlines.Value(co.x, co.y) = frontlines.Value(x, y)
                            End If

                        End If
                    End If
                End If
                dir += 1
            Loop While dir <= 5
        Else
            num = 0
            back = 0
            dir = 0

            Do
                co = ai.TempHexNeighbour(x, y, dir)
                If co.onmap = True Then
                    If owner.Value(co.x, co.y) = 1 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then
                            back += 1
                        End If
                    End If
                End If
                dir += 1
            Loop While dir <= 5

            If back > 0 Then
                dir = 0
                Do
                    co = ai.TempHexNeighbour(x, y, dir)
                    If co.onmap = True Then
                        If owner.Value(co.x, co.y) = 1 Then
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then

                                num = troops.Value(x, y) \ back
                                troops.Value(co.x, co.y) = troops.Value(co.x, co.y) + num
                                troops.Value(x, y) = troops.Value(x, y) - num

                                back -= 1

                                If frontlines.Value(co.x, co.y) = 0 Then frontlines.Value(co.x, co.y) = frontlines.Value(x, y)
                            End If
                        End If
                    End If
                    dir += 1
                Loop While dir <= 5

                troops.Value(x, y) = 0

            End If
        End If
    End Function

    ''' <summary>
    ''' Sums the attacking power of friendly neighbours on this front that are unblocked and hold
    ''' troops, each passed through ModifyPower with its own supply. With getRealScore, the front's
    ''' OffensiveModifier is left out.
    ''' </summary>
    Public Function CellularAutomatonGetTotalPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix, ByVal getRealScore As Boolean) As Integer
        Dim number2 As Integer = 0
        Dim number As Integer
        Dim counter As Integer = 0

        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 1 Then
                    If frontline.Value(co.x, co.y) = front.FrontID Then
                        If blocked.Value(co.x, co.y) = 0 Then
                            If troops.Value(co.x, co.y) > 0 Then
                                number = troops.Value(co.x, co.y)
                                If getRealScore = True Then
                                    number = ModifyPower(number, friendlySupply.Value(co.x, co.y), False, Nothing, True)
                                Else
                                    number = ModifyPower(number, friendlySupply.Value(co.x, co.y), False, front, True)
                                End If
                                number2 = number2 + number
                            End If
                        End If
                    End If
                End If
            End If
            counter += 1
        Loop While counter <= 5

        CellularAutomatonGetTotalPowerOn = number2
    End Function

    ''' <summary>
    ''' Returns the river type with the highest TempDefenseBonus above 0 on a side facing a
    ''' differently owned, unblocked neighbour, or -1. It also returns -1 when any such neighbour
    ''' across a riverless side holds more than half this hex's troops; 25 against a hex of 40 is
    ''' enough.
    ''' </summary>
    Public Function CellularAutomatonGetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        Dim cnt As Integer
        Dim totalComplexRiver As Integer = 0
        Dim currentRiverCount As Integer = -1
        Dim canCrossWithoutRiver As Boolean = False

        Dim co As Coordinate
        Dim k As Integer

        For cnt = 0 To 5
            co = ai.TempHexNeighbour(x, y, cnt)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) <> owner.Value(x, y) Then
                    If blocked.Value(co.x, co.y) = 0 Then
                        If ai.map.HexObj(x, y).RiverType(cnt) > -1 Then

                            k = ai.game.Data.RiverTypeObj(ai.map.HexObj(x, y).RiverType(cnt)).TempDefenseBonus

                            If k > totalComplexRiver Then
                                totalComplexRiver = k
                                currentRiverCount = ai.map.HexObj(x, y).RiverType(cnt)
                            End If
                        Else
                            If troops.Value(co.x, co.y) > troops.Value(x, y) / 2 Then
                                canCrossWithoutRiver = True
                            End If
                        End If
                    End If
                End If
            End If

        Next

        If canCrossWithoutRiver = True Then
            currentRiverCount = -1
        End If

        CellularAutomatonGetBestRiver = currentRiverCount

    End Function

    ''' <summary>
    ''' Sums enemy attacking power from unblocked enemy neighbours with troops. With Product 6,
    ''' attacks from several sides add a bonus: three hexes of 100 give 360, four give 600, five
    ''' give 875 and six give 1200.
    ''' </summary>
    Public Function CellularAutomatonGetTotalEnemyPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        Dim number2 As Integer = 0
        Dim number As Integer
        Dim counter As Integer = 0
        Dim hits As Integer = 0

        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 2 Then
                    If blocked.Value(co.x, co.y) = 0 Then
                        If troops.Value(co.x, co.y) > 0 Then

                            number = troops.Value(co.x, co.y)
                            number = ModifyPower(number, enemySupply.Value(co.x, co.y), False, Nothing, False)

                            If number > 0 Then hits += 1
                            number2 = number2 + number
                        End If
                    End If
                End If
            End If
            counter += 1
        Loop While counter <= 5

        If TGame.Data.Product = 6 Then
            If hits = 3 Then number2 = CInt(number2 * 1.2)
            If hits = 4 Then number2 = CInt(number2 * 1.5)
            If hits = 5 Then number2 = CInt(number2 * 1.75)
            If hits = 6 Then number2 = CInt(number2 * 2.0)
        End If


        CellularAutomatonGetTotalEnemyPowerOn = number2
    End Function

    ''' <summary>
    ''' Scales power by supply, side and world modifiers, and returns 1 for power of 0 or less. The
    ''' first supply threshold exceeded, checked from VAR_SUPPLY_MAXIMUM_RANGE down, picks the
    ''' factor. Attacking power is cut harder and also gains the front's OffensiveModifier percent.
    ''' Defenders then take the world defensive modifier, in full when Product is above 6 and
    ''' halfway otherwise.
    ''' </summary>
    Public Function ModifyPower(ByVal power As Integer, ByVal supply As Integer, ByVal IsDefender As Boolean, ByVal front As AIFront, ByVal isFriendly As Boolean) As Integer


        If power <= 0 Then Return 1



        ' With VAR_DC5_ALGO_ALLOWED at 1, defenders keep 40, 65, 85 or 100% by supply tier, and
        ' attacking power keeps 25, 50, 70 or 90%.
        If ai.VAR_DC5_ALGO_ALLOWED = 1 Then
            If IsDefender Then
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.4)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.65)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.85)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power *= 1
                End If
            Else
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.25)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.5)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.7)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = CInt(power * 0.9)
                End If

                If Not IsNothing(front) Then
                    power = power + CInt(power * (front.OffensiveModifier / 100.0))
                End If

            End If
        Else
            ' Otherwise defenders keep 50, 75, 90 or 100%, and attacking power keeps 40, 60, 80 or
            ' 90%; a defender past the 25% range but within the maximum turns 80 into 60.
            If IsDefender Then
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.5)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.75)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.9)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power *= 1
                End If
            Else
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.4)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.6)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.8)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = CInt(power * 0.9)
                End If

                If Not IsNothing(front) Then
                    ' An OffensiveModifier of 20 adds 20%, so 60 becomes 72.
                    power = power + CInt(power * (front.OffensiveModifier / 100.0))
                End If

            End If

        End If

        ' With Product above 6, a defender of 80 at a modifier of 1.25 becomes 100.
        If TGame.Data.Product > 6 Then
            If IsDefender Then
                If isFriendly = False Then
                    power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY)
                Else
                    power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY)
                End If
            End If
        Else
            ' Halfway: power 100 with a modifier of 1.5 becomes (100 + 150) / 2 = 125.
            If IsDefender Then
                If isFriendly = False Then
                    power = CInt((power + CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY)) / 2.0)
                Else
                    power = CInt((power + CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY)) / 2.0)
                End If
            End If


        End If


        ModifyPower = power
    End Function


    ''' <summary>
    ''' After a capture, each friendly neighbour on the front that is unblocked and in the limited
    ''' front sends troops / (its enemy neighbours + 1) into the hex, so it keeps more where it
    ''' still faces enemies. For example, 30 troops with 2 enemy neighbours send 10.
    ''' </summary>
    Public Sub CellularAutomatonMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix)
        Dim counter As Integer = 0
        Dim num As Integer
        Dim w As Integer


        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then

                If owner.Value(co.x, co.y) = 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(co.x, co.y)) Then
                    If frontline.Value(co.x, co.y) = front.FrontID Then
                        If blocked.Value(co.x, co.y) = 0 Then
                            num = CellularAutomatonGetNumberOfEnemyNeighbours(co.x, co.y)
                            w = CInt(troops.Value(co.x, co.y) / (num + 1))
                            troops.Value(x, y) = troops.Value(x, y) + w
                            troops.Value(co.x, co.y) = troops.Value(co.x, co.y) - w
                        End If
                    End If
                End If
            End If
            counter += 1
        Loop While counter <= 5
    End Sub
    ''' <summary>
    ''' Enemy counterpart: each unblocked enemy neighbour sends troops / (its friendly neighbours +
    ''' 1), and a neighbour left below 1 is set to 0.
    ''' </summary>
    Public Sub CellularAutomatonEnemyMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix)
        Dim counter As Integer = 0
        Dim num As Integer
        Dim w As Integer

        Dim co As Coordinate

        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 2 Then
                    If blocked.Value(co.x, co.y) = 0 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(co.x, co.y)) Then

                        num = CellularAutomatonGetNumberOfFriendlyNeighbours(co.x, co.y)
                        w = CInt(troops.Value(co.x, co.y) / (num + 1))
                        troops.Value(x, y) = troops.Value(x, y) + w
                        troops.Value(co.x, co.y) = troops.Value(co.x, co.y) - w
                        If troops.Value(co.x, co.y) < 1 Then
                            troops.Value(co.x, co.y) = 0
                        End If
                    End If
                End If
            End If
            counter += 1
        Loop While counter <= 5
    End Sub
    Public Function CellularAutomatonGetNumberOfEnemyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim number As Integer = 0
        Dim counter As Integer

        Dim co As Coordinate

        counter = 0
        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 2 Then
                    number += 1
                End If
            End If
            counter += 1
        Loop While counter <= 5

        CellularAutomatonGetNumberOfEnemyNeighbours = number
    End Function
    Public Function CellularAutomatonGetNumberOfFriendlyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer

        Dim number As Integer = 0
        Dim counter As Integer

        Dim co As Coordinate


        counter = 0
        Do
            co = ai.TempHexNeighbour(x, y, counter)
            If co.onmap = True Then
                If owner.Value(co.x, co.y) = 1 Then
                    number += 1
                End If
            End If
            counter += 1
        Loop While counter <= 5

        CellularAutomatonGetNumberOfFriendlyNeighbours = number
    End Function

    ''' <summary>
    ''' Takes attLoss from the unblocked neighbours of (x, y) owned by useOwner, limited to frontID
    ''' when it is above -1, in proportion to their troops. The loss is capped at their total, and
    ''' each share is rounded against the loss and troops still left, so the shares add up exactly.
    ''' For example, 10 from 30 and 20 gives (10 × 30 + 25) \ 50 = 6, then (4 × 20 + 10) \ 20 = 4.
    ''' </summary>
    Private Sub CellularAutomatonApplyAttackerLosses(ByVal x As Integer, ByVal y As Integer, ByVal useOwner As Integer, ByVal attLoss As Integer, ByVal blocked As AIMatrix, Optional ByVal frontID As Integer = -1)
        If attLoss <= 0 Then Exit Sub

        Dim neighbors As List(Of Coordinate)
        Dim co As Coordinate
        Dim tempTroops As Integer
        Dim totalTroops As Long
        Dim lossTemp As Long
        Dim lossPecentage As Long
        Dim counter As Integer

        neighbors = New List(Of Coordinate)
        totalTroops = 0

        For counter = 0 To 5
            co = ai.TempHexNeighbour(x, y, counter)
            If Not co.onmap Then Continue For
            If owner.Value(co.x, co.y) <> useOwner Then Continue For
            If blocked.Value(co.x, co.y) <> 0 Then Continue For
            If frontID > -1 AndAlso frontline.Value(co.x, co.y) <> frontID Then Continue For

            tempTroops = troops.Value(co.x, co.y)

            If tempTroops <= 0 Then Continue For

            neighbors.Add(co)
            totalTroops += tempTroops
        Next

        If totalTroops = 0 Then Exit Sub

        lossTemp = Math.Min(CLng(attLoss), totalTroops)

        For Each co In neighbors
            tempTroops = troops.Value(co.x, co.y)

            lossPecentage = (lossTemp * tempTroops + (totalTroops \ 2)) \ totalTroops

            troops.Value(co.x, co.y) -= CInt(lossPecentage)

            lossTemp -= lossPecentage
            totalTroops -= CLng(tempTroops)
        Next
    End Sub

    ''' <summary>
    ''' The front's own hexes around the target pay the loss.
    ''' </summary>
    Public Sub CellularAutomatonModifyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        CellularAutomatonApplyAttackerLosses(x, y, 1, attLoss, Blocked, front.FrontID)
    End Sub

    ''' <summary>
    ''' Enemy hexes of any front around the target pay the loss.
    ''' </summary>
    Public Sub CellularAutomatonModifyEnemyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        CellularAutomatonApplyAttackerLosses(x, y, 2, attLoss, Blocked, -1)
    End Sub

    ''' <summary>
    ''' Returns the ratio an attack needs: 2.0 for stance 3, 3.0 for 2, 4.0 for 1 and 5.0 otherwise,
    ''' raised for strong terrain and for a river. A landscape TempDefenseBonus of 100 adds 40% × 34
    ''' / 66, so 2.0 becomes about 2.41, and a river bonus of 50 then adds half again, about 3.62.
    ''' </summary>
    Public Function CellularAutomatonGetMinimumAttackAdvantage(ByVal stance As Integer, ByVal ltnr As Integer, ByVal riv As Integer) As Single
        Dim minpower As Single = 5.0

        If stance = 3 Then
            minpower = 2.0
        ElseIf stance = 2 Then
            minpower = 3.0
        ElseIf stance = 1 Then
            minpower = 4.0
        End If

        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 66 Then
            'This will scale for instance a hill: Say the hill has a defensiveBonus of 100. Then 100-66 = 34. 34 / 66 can then be used as a scale number from 0-1.
            minpower += CSng((minpower * 0.4) * ((ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus - 66) / 66.0))

        End If

        If riv > -1 Then
            If ai.game.Data.RiverTypeObj(riv).TempDefenseBonus > 0 Then
                minpower += CSng((minpower * 1.0F) * (ai.game.Data.RiverTypeObj(riv).TempDefenseBonus / 100.0))
            End If
        End If

        CellularAutomatonGetMinimumAttackAdvantage = minpower
    End Function

    ''' <summary>
    ''' The loss fraction for the attacking side is 0.06 divided by the attack ratio, with the ratio
    ''' capped at 5; for friendly attacks with VAR_ZONES_TYPE 1 the cap is 8, 6 or 5 by stance.
    ''' Terrain and river bonuses raise it by their percent. The loss is power × fraction + 1, at
    ''' most the power: ratio 2 gives 0.03, a terrain bonus of 50 makes it 0.045, and 200 power
    ''' loses 10. Other stances leave the fraction at 0, so the loss is 1.
    ''' </summary>
    Public Function CellularAutomatonGetLossForAttacker(ByVal forFriendly As Boolean, ByVal stance As Integer, ByVal attackPower As Integer, ByVal defendPower As Integer, ByVal ltnr As Integer, ByVal rivtype As Integer, Optional ByVal realAttackerPower As Integer = -1) As Integer
        Dim answer As Integer
        Dim perct As Single

        If forFriendly = True And ai.VAR_ZONES_TYPE = 1 Then
            If stance = 3 Then
                perct = CSng(0.06 / Math.Min(8.0, CDbl(attackPower / defendPower)))
            ElseIf stance = 2 Then
                perct = CSng(0.06 / Math.Min(6.0, CDbl(attackPower / defendPower)))
            ElseIf stance = 1 Then
                perct = CSng(0.06 / Math.Min(5.0, CDbl(attackPower / defendPower)))
            End If
        Else
            If stance = 3 Then
                perct = CSng(0.06 / Math.Min(5.0, CDbl(attackPower / defendPower)))
            ElseIf stance = 2 Then
                perct = CSng(0.06 / Math.Min(5.0, CDbl(attackPower / defendPower)))
            ElseIf stance = 1 Then
                perct = CSng(0.06 / Math.Min(5.0, CDbl(attackPower / defendPower)))
            End If
        End If

        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            perct += CSng(perct * (ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100.0))
        End If

        If rivtype > -1 Then
            If ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus > 0 Then
                perct += CSng(perct * (ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus / 100.0))
            End If
        End If

        ' Enemy attacks cost twice the rate of friendly ones for the same odds.
        If forFriendly = False Then perct = perct * 2.0F

        If realAttackerPower > -1 Then
            answer = CInt(realAttackerPower * perct) + 1
            If answer > realAttackerPower Then answer = realAttackerPower
        Else
            answer = CInt(attackPower * perct) + 1
            If answer > attackPower Then answer = attackPower
        End If

        CellularAutomatonGetLossForAttacker = answer
    End Function

    ''' <summary>
    ''' The defender loss is 0.12 times the attack ratio, with the ratio capped at 5 so the loss is
    ''' at most 60%, taken from the real defender troops when they are given. For example, 50
    ''' defenders at ratio 2 lose CInt(50 × 0.24) + 1 = 13. Other stances leave the rate at 0, so
    ''' the loss is 1.
    ''' </summary>
    Public Function CellularAutomatonGetLossForDefender(ByVal stance As Integer, _
                                                        ByVal attackPower As Integer, _
                                                        ByVal defendPower As Integer, _
                                                        Optional ByVal realDefenderPower As Integer = -1) As Integer
        Dim maxAllowedDefenderLoss As Integer
        Dim perct As Single
        Dim answer As Integer

        ' Realstyrken er den der rent faktisk befinder sig på målhexen.
        maxAllowedDefenderLoss = Math.Max(0, _
                                          If(realDefenderPower >= 0, realDefenderPower, defendPower))

        ' Hvis noget af styrkerne er nul, er der ingen tab.
        If attackPower <= 0 OrElse maxAllowedDefenderLoss = 0 Then
            Return 0
        End If

        defendPower = Math.Max(1, defendPower)

        ' Stack-limit.
        If attackPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            ' Above 4 × VAR_HEX_STACK_REGULAR, the excess is compressed to 4 × its square root for
            ' the attacking side and to its square root for the defence. With a stack value of 10
            ' the knee is 40, so an attack of 140 counts as 80 and a defence of 140 as 50.
            attackPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + 4 * Math.Sqrt(attackPower - ai.VAR_HEX_STACK_REGULAR * 4))
        End If

        If defendPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            defendPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + Math.Sqrt(defendPower - ai.VAR_HEX_STACK_REGULAR * 4))
        End If

        If stance = 3 Then
            perct = CSng((0.12 * Math.Min(5.0, CDbl(attackPower / defendPower))))
        ElseIf stance = 2 Then
            perct = CSng((0.12 * Math.Min(5.0, CDbl(attackPower / defendPower))))
        ElseIf stance = 1 Then
            perct = CSng((0.12 * Math.Min(5.0, CDbl(attackPower / defendPower))))
        End If

        ' The + 1 means a defender with troops loses at least 1 even when the rate rounds to 0.
        answer = CInt(CDbl(maxAllowedDefenderLoss) * perct) + 1

        Return Math.Min(maxAllowedDefenderLoss, answer)
    End Function

    ''' <summary>
    ''' Delivers a reserve front's units once, when front.Distance is below iteration × 4: a
    ''' distance of 9 arrives on iteration 3 (9 &lt; 12) but not on iteration 2. The units'
    ''' TempUnitPower, found through their AIid, is scaled by FriendlyMod and spread over the target
    ''' front's hexes. The fraction is handed out by Rnd, so 100 over 30 hexes gives 3 each, plus 1
    ''' with a one-in-three chance.
    ''' </summary>
    Public Sub CellularAutomatonReserveDelivery(ByVal front As AIFront, ByVal iteration As Integer)
        Dim cnt As Integer
        Dim delivery As Single
        Dim secPart As Single
        Dim num As Integer
        Dim hexCount As Integer
        Dim tSum As Integer
        Dim pop As Integer
        Dim movesPr As Integer = 4

        If front.tempDelivered = False Then
            If front.Distance < iteration * movesPr Then

                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.TargetFrontID Then
                            hexCount += 1
                        End If
                    Next
                Next

                For cnt = 0 To front.units.counter

                    pop = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(cnt))

                    If pop > -1 Then
                        tSum += ai.game.Data.UnitObj(pop).TempUnitPower
                    End If
                Next

                If hexCount > 0 Then

                    If tSum <= 0 Then Exit Sub

                    ' Reserves are scaled by FriendlyMod like the friendly troops already on the
                    ' map.
                    tSum = CInt(tSum * FriendlyMod)

                    delivery = CSng(tSum / hexCount)
                    num = CInt(Int(delivery))
                    secPart = delivery - num

                    For x = 0 To ai.map.MapWidth
                        For y = 0 To ai.map.MapHeight
                            If frontline.Value(x, y) = front.TargetFrontID Then
                                troops.Value(x, y) = troops.Value(x, y) + num

                                If Rnd() < secPart Then
                                    troops.Value(x, y) = troops.Value(x, y) + 1
                                End If
                            End If
                        Next
                    Next
                    ' tempDelivered keeps the front from delivering again in later iterations.
                    front.tempDelivered = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs for full-map worlds only. VAR_REINFORCEMENTS_ENEMY is spread over enemy hexes that hold
    ''' troops within VAR_SUPPLY_50PERCENT_RANGE: the whole part goes to each hex, and the remainder
    ''' is handed out by chance as in CellularAutomatonReserveDelivery.
    ''' </summary>
    Public Sub CellularAutomatonGiveEnemyReinforcements()
        Dim delivery As Single
        Dim secPart As Single
        Dim num As Integer
        Dim tSum As Integer
        Dim reinforcements As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            Exit Sub
        End If

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 2 And troops.Value(x, y) > 0 Then
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        tSum += 1
                    End If
                End If
            Next
        Next

        reinforcements = ai.VAR_REINFORCEMENTS_ENEMY

        If tSum > 0 Then

            If reinforcements <= 0 Then Exit Sub

            delivery = CSng(reinforcements / tSum)
            num = CInt(Int(delivery))
            secPart = delivery - num

            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If owner.Value(x, y) = 2 And troops.Value(x, y) > 0 Then
                        If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            troops.Value(x, y) = troops.Value(x, y) + num

                            If Rnd() < secPart Then
                                troops.Value(x, y) = troops.Value(x, y) + 1
                            End If
                        End If
                    End If
                Next
            Next
        End If


    End Sub

    ''' <summary>
    ''' Runs for full-map worlds only. VAR_REINFORCEMENTS_FRIENDLY goes to friendly frontline hexes
    ''' within VAR_SUPPLY_50PERCENT_RANGE, whether or not they hold troops, with the fraction handed
    ''' out by Rnd.
    ''' </summary>
    Public Sub CellularAutomatonGiveFriendlyReinforcements()
        Dim delivery As Single
        Dim secPart As Single
        Dim num As Integer
        Dim tSum As Integer
        Dim reinforcements As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            Exit Sub
        End If

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then

                    If owner.Value(x, y) = 1 Then
                        If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            tSum += 1
                        End If
                    End If
                End If
            Next
        Next

        reinforcements = ai.VAR_REINFORCEMENTS_FRIENDLY

        If tSum > 0 Then

            If reinforcements <= 0 Then Exit Sub

            delivery = CSng(reinforcements / tSum)
            num = CInt(Int(delivery))
            secPart = delivery - num


            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If frontline.Value(x, y) > 0 Then
                        If owner.Value(x, y) = 1 Then
                            If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                troops.Value(x, y) = troops.Value(x, y) + num
                                If Rnd() < secPart Then
                                    troops.Value(x, y) = troops.Value(x, y) + 1
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs for full-map worlds only. A type 1 front with no frontline hex next to an enemy hex
    ''' loses all its frontline ids; the scan stops at the first such neighbour it finds.
    ''' </summary>
    Public Sub CellularAutomatonRemoveFrontsWithoutFrontline(ByRef frontList As AIFrontList)
        Dim coOrd As Coordinate
        Dim tempnum As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            Exit Sub
        End If

        For cnt = 0 To frontList.Counter
            If frontList.Front(cnt).FrontType = 1 Then

                tempnum = 0
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = frontList.Front(cnt).FrontID Then
                            For i = 0 To 5
                                coOrd = ai.TempHexNeighbour(x, y, i)
                                If owner.Value(coOrd.x, coOrd.y) = 2 Then
                                    tempnum = 1
                                End If
                            Next
                            If tempnum = 1 Then Exit For
                        End If
                    Next
                    If tempnum = 1 Then Exit For
                Next

                If tempnum = 0 Then
                    For x = 0 To ai.map.MapWidth
                        For y = 0 To ai.map.MapHeight
                            If frontline.Value(x, y) = frontList.Front(cnt).FrontID Then
                                frontline.Value(x, y) = 0
                            End If
                        Next
                    Next
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves whole friendly stacks that have no front id, or that sit deeper than mindist in
    ''' enemyDistance, to the reachable friendly hex within range with the lowest enemyDistance. Hexes
    ''' of the same front count a fifth. Moved troops wait in incoming and land after all 5 passes, so
    ''' each stack moves at most once per call.
    ''' </summary>
    Public Sub CellularAutomatonMoveTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        Dim bestScore As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim moved As Integer
        Dim dist As Integer
        Dim enemyDistance As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim nx As Integer
        Dim ny As Integer
        Dim watchnumber As Single = 0.2
        Dim totalpowervalue As Integer = 5
        Dim number As Integer
        Dim steps As Integer
        Dim score As Integer
        Dim incoming As AIMatrix
        Dim slotsWithinRange As HashSet(Of Integer)

        enemyDistance = New AIMatrix(ai)

        ' enemyDistance is built from owner through SetAllValuesNotValueXTo(0, 2) and
        ' ExpandAndAddValueForAnyRegime with a limit of 9999; its values are what the targets are
        ' ranked by.
        enemyDistance = owner.Clone
        enemyDistance.SetAllValuesNotValueXTo(0, 2)
        enemyDistance.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        incoming = New AIMatrix(ai)

        Do
            moved = 0
            For x = limX To limX2
                For y = limY To limY2

                    ' Stacks with no front id move whatever their depth; stacks on a front move
                    ' only when deeper than mindist.
                    If frontline.Value(x, y) = 0 Or enemyDistance.Value(x, y) > mindist Then
                        If troops.Value(x, y) > 0 And owner.Value(x, y) = 1 Then

                            slotsWithinRange = WorldReachableHexes(x, y, range, 1)

                            bestScore = 999999
                            bestX = -1
                            bestY = -1

                            For tx = x - (range + 1) To x + (range + 1)
                                For ty = y - (range + 1) To y + (range + 1)

                                    nx = tx
                                    ny = ty

                                    ' On a looping map x wraps: with MapWidth 99, -1 becomes 99
                                    ' and 101 becomes 1. y does not wrap.
                                    If ai.map.MapLoop Then
                                        If nx < 0 Then
                                            nx = ai.map.MapWidth + 1 + nx
                                        End If
                                        If nx > ai.map.MapWidth Then
                                            nx = nx - (ai.map.MapWidth + 1)
                                        End If
                                    End If

                                    If nx >= limX And ny >= limY And nx <= limX2 And ny <= limY2 Then
                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(nx, ny).LandscapeType).AIBlock < 1 Then

                                            dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, nx, ny, 0, 9999)
                                            If dist > 0 And dist <= range Then
                                                If owner.Value(nx, ny) = 1 Then
                                                    If slotsWithinRange.Contains(nx + (ny * (ai.map.MapWidth + 1))) Then

                                                        ' A same-front hex at distance 3 scores 30 / 5 = 6
                                                        ' and beats another front's hex at distance 1, which
                                                        ' scores 10.
                                                        score = enemyDistance.Value(nx, ny)
                                                        score *= 10

                                                        If frontline.Value(x, y) = frontline.Value(nx, ny) Then
                                                            score = CInt(score / 5.0)
                                                        End If

                                                        If score < bestScore Then
                                                            bestScore = score
                                                            bestX = nx
                                                            bestY = ny
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next


                            If bestX > -1 Then
                                number = troops.Value(x, y)
                                troops.Value(x, y) = troops.Value(x, y) - number
                                incoming.Value(bestX, bestY) = incoming.Value(bestX, bestY) + number
                                moved = 1
                            End If

                        End If
                    End If
                Next
            Next
            steps += 1
        Loop While moved > 0 And steps < 5

        For x = limX To limX2
            For y = limY To limY2
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Breadth-first search from (x, y) for up to range rings, through window hexes owned by
    ''' useOwner whose landscape has AIBlock below 1. The keys are x + y × (MapWidth + 1), so with
    ''' 100 columns, (5, 2) is 205. A river side, read from the hex being left, can be crossed when
    ''' bridged or once run × 50 exceeds its MovePenalty(2). The start hex is always in the set.
    ''' </summary>
    Private Function WorldReachableHexes(ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, ByVal useOwner As Integer) As HashSet(Of Integer)
        Dim width As Integer = ai.map.MapWidth + 1
        Dim reachable As HashSet(Of Integer)
        Dim queue As Queue(Of Integer)
        Dim nodeNr As Integer
        Dim countNodes As Integer
        Dim nodeX As Integer
        Dim nodeY As Integer
        Dim r As Integer
        Dim n As Integer
        Dim c As Integer
        Dim co As Coordinate
        Dim newNodeNr As Integer
        Dim riverType As Integer

        reachable = New HashSet(Of Integer)
        queue = New Queue(Of Integer)

        nodeNr = x + y * width
        reachable.Add(nodeNr)
        queue.Enqueue(nodeNr)

        For r = 1 To range
            countNodes = queue.Count
            ' The search stops early when a ring adds nothing new.
            If countNodes = 0 Then Exit For

            For n = 1 To countNodes
                nodeNr = queue.Dequeue
                nodeX = nodeNr Mod width
                nodeY = nodeNr \ width

                For c = 0 To 5
                    co = ai.TempHexNeighbour(nodeX, nodeY, c)

                    If Not co.onmap Then Continue For
                    If co.x < limX OrElse co.y < limY OrElse co.x > limX2 OrElse co.y > limY2 Then Continue For
                    If owner.Value(co.x, co.y) <> useOwner Then Continue For
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock >= 1 Then Continue For

                    riverType = ai.map.HexObj(nodeX, nodeY).RiverType(c)
                    If riverType < 0 OrElse ai.map.HexObj(nodeX, nodeY).Bridge(c) OrElse CLng(run) * 50 > ai.game.Data.RiverTypeObj(riverType).MovePenalty(2) Then
                        newNodeNr = co.x + co.y * width
                        If reachable.Add(newNodeNr) Then
                            queue.Enqueue(newNodeNr)
                        End If
                    End If
                Next
            Next
        Next

        WorldReachableHexes = reachable
    End Function

    ''' <summary>
    ''' Enemy counterpart of CellularAutomatonMoveTowardsFront, with friendlyDistance seeded from
    ''' friendly hexes and an expansion limit of 25. Stacks deeper than mindist move to a reachable
    ''' enemy hex with a lower but positive friendlyDistance. The score is friendlyDistance × 100 + VP (3 with
    ''' VP 5 gives 305), and the lowest wins.
    ''' </summary>
    Public Sub CellularAutomatonMoveEnemyTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        Dim bestScore As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim moved As Integer
        Dim dist As Integer
        Dim friendlyDistance As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim nx As Integer
        Dim ny As Integer
        Dim watchnumber As Single = 0.2
        Dim totalpowervalue As Integer = 5
        Dim number As Integer
        Dim steps As Integer
        Dim incoming As AIMatrix
        Dim slotsWithinRange As HashSet(Of Integer)

        friendlyDistance = New AIMatrix(ai)
        friendlyDistance = owner.Clone
        friendlyDistance.SetAllValuesNotValueXTo(0, 1)
        friendlyDistance.ExpandAndAddValueForAnyRegime(25, False, 9999, False)

        incoming = New AIMatrix(ai)

        Do
            moved = 0
            For x = limX To limX2
                For y = limY To limY2

                    ' Only stacks deeper than mindist move, and only toward hexes with a strictly
                    ' lower distance, so they never back away from the front.
                    If friendlyDistance.Value(x, y) > mindist Then
                        If troops.Value(x, y) > 0 And owner.Value(x, y) = 2 Then

                            slotsWithinRange = WorldReachableHexes(x, y, range, 2)

                            bestScore = 999999
                            bestX = -1
                            bestY = -1

                            For tx = x - (range + 1) To x + (range + 1)
                                For ty = y - (range + 1) To y + (range + 1)

                                    nx = tx
                                    ny = ty

                                    If ai.map.MapLoop Then
                                        If nx < 0 Then
                                            nx = ai.map.MapWidth + 1 + nx
                                        End If
                                        If nx > ai.map.MapWidth Then
                                            nx = nx - (ai.map.MapWidth + 1)
                                        End If
                                    End If


                                    If nx >= limX And ny >= limY And nx <= limX2 And ny <= limY2 Then
                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(nx, ny).LandscapeType).AIBlock < 1 Then

                                            dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, nx, ny, 0, 9999)
                                            If dist > 0 And dist <= range Then
                                                If owner.Value(nx, ny) = 2 AndAlso friendlyDistance.Value(nx, ny) > 0 Then
                                                    If friendlyDistance.Value(nx, ny) < friendlyDistance.Value(x, y) Then
                                                        If slotsWithinRange.Contains(nx + (ny * (ai.map.MapWidth + 1))) Then
                                                            If friendlyDistance.Value(nx, ny) * 100 + vp.Value(nx, ny) < bestScore Then
                                                                bestScore = (friendlyDistance.Value(nx, ny) * 100) + vp.Value(nx, ny)
                                                                bestX = nx
                                                                bestY = ny
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next


                            If bestX > -1 Then
                                number = troops.Value(x, y)
                                troops.Value(x, y) = troops.Value(x, y) - number
                                incoming.Value(bestX, bestY) = incoming.Value(bestX, bestY) + number
                                moved = 1
                            End If

                        End If
                    End If
                Next
            Next
            steps += 1
        Loop While moved > 0 And steps < 5

        ' Arrivals only land on window hexes, so adding over the whole map changes nothing outside
        ' the window.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Spreads enemy troops toward enemy hexes that face friendly pressure, over a compact graph of
    ''' the window. Each enemy hex gets a capacity from the friendly pressure on it, raised up to
    ''' 2.5 times by its friendlyBottleneck value. Troops then flow in rounds to reachable contact
    ''' hexes with a lower troops-to-capacity ratio, evening the ratios out. Arrivals are held apart
    ''' and written back with the troops that stayed at the end.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut(ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        If range < 1 Then Exit Sub

        Dim pressure As AIMatrix
        Dim gameMap As MapClass
        Dim x0 As Integer
        Dim y0 As Integer
        Dim x1 As Integer
        Dim y1 As Integer
        Dim rowHeight As Integer
        Dim nodeCount As Integer
        Dim mapW As Integer
        Dim ownerVal(,) As Integer
        Dim troopVal(,) As Integer
        Dim bottleVal(,) As Integer
        Dim pressVal(,) As Integer
        Dim nodeType() As Byte
        Dim nodeTroops() As Integer
        Dim nodeIncoming() As Integer
        Dim nodeSpendable() As Integer
        Dim nodeCapacity() As Double
        Dim nodeRatio() As Double
        Dim nodeTouched() As Boolean
        Dim sources As List(Of Integer)
        Dim minBottle As Double
        Dim maxBottle As Double
        Dim bottleValue As Double
        Dim bottleMod As Double
        Dim links() As Integer
        Dim linksDone() As Boolean
        Dim edgeStart() As Integer
        Dim edges As List(Of Integer)
        Dim riverLevels As Dictionary(Of Integer, Integer)
        Dim dirState() As Byte
        Dim edgeArr() As Integer
        Dim sourceArr() As Integer
        Dim active() As Integer
        Dim activeCount As Integer
        Dim nextCount As Integer
        Dim iteration As Integer
        Dim changed As Boolean
        Dim hx As Integer
        Dim hy As Integer
        Dim colBase As Integer
        Dim idx As Integer
        Dim nIdx As Integer
        Dim tIdx As Integer
        Dim dir As Integer
        Dim co As Coordinate
        Dim tempTroops As Integer
        Dim src As Integer
        Dim nodeNr As Integer
        Dim sx As Integer
        Dim sy As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim mx As Integer
        Dim dist As Integer
        Dim facing As Integer
        Dim dirNr As Integer
        Dim dirAllowed As Boolean
        Dim riverNr As Integer
        Dim hasRiver As Boolean
        Dim riverLevel As Integer
        Dim riverName As String
        Dim n As Integer
        Dim edge As Integer
        Dim srcTroops As Integer
        Dim spendable As Integer
        Dim srcTotal As Double
        Dim srcCapacity As Double
        Dim bestRatio As Double
        Dim bestTarget As Integer
        Dim bestAmount As Integer
        Dim tgtTotal As Double
        Dim tgtCapacity As Double
        Dim tgtRatio As Double
        Dim balance As Double
        Dim amount As Double
        Dim neighbourSum As Double
        Dim neighbourCount As Integer
        Dim isNeighbour As Boolean
        Dim divider As Double
        Dim limitAmount As Double
        Dim moveAmount As Integer

        ' Friendly pressure is computed once for the call and does not change as troops move.
        pressure = ai.SetFriendlyPressureMatrix(owner, troops, limX, limY, limX2, limY2)
        gameMap = ai.map

        x0 = limX
        y0 = limY
        x1 = limX2
        y1 = limY2

        ' An empty window ends the call without changes.
        If x1 >= x0 Then
            If y1 < y0 Then Exit Sub

            rowHeight = y1 - y0 + 1
            nodeCount = (x1 - x0 + 1) * rowHeight
            mapW = gameMap.MapWidth + 1

            ownerVal = owner.Value
            troopVal = troops.Value
            bottleVal = friendlyBottleneck.Value
            pressVal = pressure.Value

            ' Nodes are numbered column by column, idx = (x − x0) × rowHeight + (y − y0); with
            ' rowHeight 10, (x0 + 3, y0 + 4) is node 34.
            nodeType = New Byte(nodeCount - 1) {}
            nodeTroops = New Integer(nodeCount - 1) {}
            nodeIncoming = New Integer(nodeCount - 1) {}
            nodeSpendable = New Integer(nodeCount - 1) {}
            nodeCapacity = New Double(nodeCount - 1) {}
            nodeRatio = New Double(nodeCount - 1) {}
            nodeTouched = New Boolean(nodeCount - 1) {}
            sources = New List(Of Integer)

            minBottle = Double.PositiveInfinity
            maxBottle = 0.0

            For hx = x0 To x1
                colBase = (hx - x0) * rowHeight
                For hy = y0 To y1
                    idx = colBase + hy - y0
                    ' nodeType 2 marks passable friendly hexes, 1 passable enemy hexes, and 0
                    ' anything else. Only type 1 nodes carry troops in this graph, and only those
                    ' with troops become sources.
                    If ownerVal(hx, hy) = 2 OrElse ownerVal(hx, hy) = 1 Then
                        If ai.game.Data.LandscapeTypeObj(gameMap.HexObj(hx, hy).LandscapeType).AIBlock < 1 Then
                            If ownerVal(hx, hy) = 1 Then
                                nodeType(idx) = 2
                            Else
                                nodeType(idx) = 1
                                nodeTroops(idx) = troopVal(hx, hy)
                                bottleValue = Math.Max(0.0, CDbl(bottleVal(hx, hy)))
                                minBottle = Math.Min(minBottle, bottleValue)
                                maxBottle = Math.Max(maxBottle, bottleValue)
                                If nodeTroops(idx) > 0 Then
                                    sources.Add(idx)
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' No enemy troops in the window means there is nothing to spread.
            If sources.Count = 0 Then Exit Sub

            links = New Integer(nodeCount * 6 - 1) {}
            linksDone = New Boolean(nodeCount - 1) {}

            For hx = x0 To x1
                colBase = (hx - x0) * rowHeight
                For hy = y0 To y1
                    idx = colBase + hy - y0
                    If nodeType(idx) = 1 Then
                        bottleMod = 1.0
                        ' bottleMod scales from 1 at the lowest bottleneck to 2.5 at the highest;
                        ' with a range of 0 to 40, a value of 20 gives 1.75. The capacity is the
                        ' friendly pressure, at least 1, times this factor.
                        If maxBottle > minBottle Then
                            bottleValue = Math.Max(0.0, CDbl(bottleVal(hx, hy)))
                            bottleMod += 1.5 * ((bottleValue - minBottle) / (maxBottle - minBottle))
                        End If
                        nodeCapacity(idx) = Math.Max(1.0, CDbl(pressVal(hx, hy))) * bottleMod
                        nodeRatio(idx) = nodeTroops(idx) / nodeCapacity(idx)
                        tempTroops = Math.Max(0, nodeTroops(idx))
                        ' At most 40% of a stack, but at least 5, can leave in this call: 30
                        ' troops may spend 12, 8 may spend 5, and 3 may spend all 3.
                        nodeSpendable(idx) = Math.Min(tempTroops, Math.Max(5, CInt(0.4 * tempTroops)))

                        ' A node can be a target when friendly pressure reaches it or it borders a
                        ' friendly node. Only enemy nodes are ever marked, so troops stay on the
                        ' enemy side.
                        nodeTouched(idx) = pressVal(hx, hy) > 0
                        If nodeTouched(idx) Then Continue For

                        For dir = 0 To 5
                            co = ai.TempHexNeighbour(hx, hy, dir)
                            If co.onmap Then
                                If co.x >= x0 AndAlso co.x <= x1 AndAlso co.y >= y0 AndAlso co.y <= y1 Then
                                    nIdx = (co.x - x0) * rowHeight + co.y - y0
                                    If nodeType(nIdx) = 2 Then
                                        nodeTouched(idx) = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next

            ' Targets are stored per source in one flat list, where source src owns edges
            ' edgeStart(src) to edgeStart(src + 1) − 1.
            edgeStart = New Integer(sources.Count) {}
            edges = New List(Of Integer)(sources.Count * 6)
            riverLevels = New Dictionary(Of Integer, Integer)

            For src = 0 To sources.Count - 1
                edgeStart(src) = edges.Count
                nodeNr = sources(src)
                sx = x0 + nodeNr \ rowHeight
                sy = y0 + nodeNr Mod rowHeight
                ' dirState caches, for each facing of this source, 0 for untested, 1 for passable
                ' and 2 for blocked. The first target in a direction decides the rule for every
                ' later target in that direction.
                dirState = New Byte(5) {}

                For tx = sx - (range + 1) To sx + (range + 1)
                    mx = tx
                    If gameMap.MapLoop Then
                        ' On a looping map the column wraps into 0..MapWidth, and the row is
                        ' clipped to the window.
                        mx = (mx Mod mapW + mapW) Mod mapW
                    End If

                    If mx >= x0 AndAlso mx <= x1 Then
                        For ty = Math.Max(y0, sy - (range + 1)) To Math.Min(y1, sy + (range + 1))
                            tIdx = (mx - x0) * rowHeight + ty - y0
                            If Not nodeTouched(tIdx) Then Continue For

                            dist = ai.game.HandyFunctionsObj.Distance(sx, sy, 0, mx, ty, 0, 9999)
                            If dist > 0 AndAlso dist <= range Then
                                facing = ai.game.HandyFunctionsObj.HexFacing(sx, sy, 0, mx, ty, 0)
                                If facing > 0 Then
                                    dirNr = facing - 1
                                    If dirState(dirNr) = 0 Then
                                        dirAllowed = True
                                        riverNr = gameMap.HexObj(sx, sy).RiverType(dirNr)
                                        hasRiver = Not (riverNr < 0 OrElse gameMap.HexObj(sx, sy).Bridge(dirNr))

                                        ' roadsOnly needs a road on that side and no unbridged
                                        ' river. Otherwise an unbridged river is ranked by its
                                        ' name: minor 2, medium 4, major 6 and xl 8, with frozen 0
                                        ' overriding all of them. The move needs a callNumber of
                                        ' at least that level, so callNumber 3 crosses minor
                                        ' rivers only, and levels are cached per river type.
                                        If roadsOnly AndAlso (gameMap.HexObj(sx, sy).RoadType(dirNr) < 0 OrElse hasRiver) Then
                                            dirAllowed = False
                                        ElseIf hasRiver Then
                                            If Not riverLevels.TryGetValue(riverNr, riverLevel) Then
                                                riverName = ai.game.Data.RiverTypeObj(riverNr).Name.ToLowerInvariant()
                                                riverLevel = 0
                                                If InStr(riverName, "minor") > 0 Then riverLevel = 2
                                                If InStr(riverName, "medium") > 0 Then riverLevel = 4
                                                If InStr(riverName, "major") > 0 Then riverLevel = 6
                                                If InStr(riverName, "xl") > 0 Then riverLevel = 8
                                                If InStr(riverName, "frozen") > 0 Then riverLevel = 0
                                                riverLevels.Add(riverNr, riverLevel)
                                            End If
                                            If callNumber < riverLevel Then dirAllowed = False
                                        End If

                                        dirState(dirNr) = If(dirAllowed, CByte(1), CByte(2))
                                    End If

                                    If dirState(dirNr) = 2 Then Continue For
                                ElseIf roadsOnly Then
                                    ' A target with no facing is skipped in road-only mode but
                                    ' kept otherwise.
                                    Continue For
                                End If

                                edges.Add(tIdx)

                                ' links stores each target's six neighbours as enemy node index +
                                ' 1, with 0 for none. It is filled the first time the node is seen
                                ' as a target.
                                If Not linksDone(tIdx) Then
                                    For dir = 0 To 5
                                        co = ai.TempHexNeighbour(mx, ty, dir)
                                        If co.onmap Then
                                            If co.x >= x0 AndAlso co.x <= x1 AndAlso co.y >= y0 AndAlso co.y <= y1 Then
                                                nIdx = (co.x - x0) * rowHeight + co.y - y0
                                                If nodeType(nIdx) = 1 AndAlso nIdx <> tIdx Then
                                                    links(tIdx * 6 + dir) = nIdx + 1
                                                End If
                                            End If
                                        End If
                                    Next
                                    linksDone(tIdx) = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next

            edgeStart(sources.Count) = edges.Count
            If edges.Count = 0 Then Exit Sub

            edgeArr = edges.ToArray()
            sourceArr = sources.ToArray()
            active = New Integer(sourceArr.Length - 1) {}
            activeCount = 0

            ' Only sources with at least one target join the rounds.
            For src = 0 To sourceArr.Length - 1
                If edgeStart(src) <> edgeStart(src + 1) Then
                    active(activeCount) = src
                    activeCount += 1
                End If
            Next

            ' At most 20 rounds. In each round every active source makes one move to its best
            ' target, and the loop ends early once a round moves nothing.
            iteration = 1
            Do
                changed = False
                nextCount = 0

                For n = 0 To activeCount - 1
                    src = active(n)
                    idx = sourceArr(src)
                    srcTroops = nodeTroops(idx)
                    spendable = Math.Min(srcTroops, nodeSpendable(idx))

                    If spendable > 0 Then
                        ' A source's ratio counts troops that arrived during this call, but only
                        ' its own original troops can be spent, so arrivals never move on.
                        srcTotal = CDbl(srcTroops) + CDbl(nodeIncoming(idx))
                        srcCapacity = nodeCapacity(idx)
                        ' bestRatio starts at the source's own ratio, so only emptier targets are
                        ' considered, and each later candidate must beat the best so far.
                        bestRatio = nodeRatio(idx)
                        bestTarget = -1
                        bestAmount = 0

                        For edge = edgeStart(src) To edgeStart(src + 1) - 1
                            tIdx = edgeArr(edge)
                            tgtTotal = CDbl(nodeTroops(tIdx)) + CDbl(nodeIncoming(tIdx))
                            tgtCapacity = nodeCapacity(tIdx)
                            tgtRatio = nodeRatio(tIdx)

                            If tgtRatio >= bestRatio Then Continue For

                            ' balance is the move that equalises the two ratios: (S − a) / Cs = (T
                            ' + a) / Ct gives a = (S × Ct − T × Cs) / (Cs + Ct). With S 60, Cs 2,
                            ' T 0 and Ct 1, a is 20 and both ratios end at 20.
                            balance = (srcTotal * tgtCapacity - tgtTotal * srcCapacity) / (srcCapacity + tgtCapacity)
                            amount = Math.Min(CDbl(spendable), balance)
                            If amount < 1.0 Then Continue For

                            neighbourSum = 0.0
                            neighbourCount = 0
                            isNeighbour = False

                            For dir = 0 To 5
                                nIdx = links(tIdx * 6 + dir) - 1
                                If nIdx >= 0 Then
                                    If nodeTouched(nIdx) OrElse nodeTroops(nIdx) > 0 OrElse nodeIncoming(nIdx) > 0 Then
                                        neighbourCount += 1
                                        neighbourSum += CDbl(nodeTroops(nIdx)) + CDbl(nodeIncoming(nIdx))
                                        If nIdx = idx Then isNeighbour = True
                                    End If
                                End If
                            Next

                            ' The target may not exceed 2.5 times the average of its occupied or
                            ' touched neighbours. Solving T + a ≤ 2.5 × (sum − a) / n when the
                            ' source is one of those neighbours adds 2.5 to the divider. With n 2,
                            ' sum 40 and T 10, this allows 40, or 80 / 4.5 ≈ 17.8 when the source
                            ' is a neighbour.
                            If neighbourCount > 0 Then
                                divider = neighbourCount
                                If isNeighbour Then divider += 2.5
                                limitAmount = (2.5 * neighbourSum - neighbourCount * tgtTotal) / divider
                                amount = Math.Min(amount, limitAmount)
                            End If

                            ' Keeps the target's total within Integer range.
                            amount = Math.Min(amount, Integer.MaxValue - tgtTotal)
                            If amount < 1.0 Then Continue For

                            moveAmount = CInt(Math.Floor(amount))
                            If moveAmount > 0 Then
                                bestRatio = tgtRatio
                                bestTarget = tIdx
                                bestAmount = moveAmount
                            End If
                        Next

                        If bestTarget >= 0 Then
                            nodeTroops(idx) -= bestAmount
                            nodeIncoming(bestTarget) += bestAmount
                            nodeSpendable(idx) -= bestAmount
                            ' Both ratios are updated at once, so later sources in the same round
                            ' see the new totals.
                            nodeRatio(idx) = (CDbl(nodeTroops(idx)) + CDbl(nodeIncoming(idx))) / nodeCapacity(idx)
                            nodeRatio(bestTarget) = (CDbl(nodeTroops(bestTarget)) + CDbl(nodeIncoming(bestTarget))) / nodeCapacity(bestTarget)
                            changed = True
                        End If

                        ' A source stays active while it has troops and budget left.
                        If nodeTroops(idx) > 0 AndAlso nodeSpendable(idx) > 0 Then
                            active(nextCount) = src
                            nextCount += 1
                        End If
                    End If
                Next

                activeCount = nextCount
                If Not changed OrElse activeCount = 0 Then Exit Do

                iteration += 1
            Loop While iteration <= 20

            ' Enemy nodes get the troops that stayed plus their arrivals written back through
            ' troopVal.
            For hx = x0 To x1
                colBase = (hx - x0) * rowHeight
                For hy = y0 To y1
                    idx = colBase + hy - y0
                    If nodeType(idx) = 1 Then
                        troopVal(hx, hy) = nodeTroops(idx) + nodeIncoming(idx)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Friendly spread for one front, or for all fronts when front is Nothing. Troops move from
    ''' crowded hexes toward friendly hexes with the lowest troops-to-enemy-pressure ratio, less the
    ''' bottleneck. Moves collect in incoming and land at the end.
    ''' </summary>
    Public Sub CellularAutomatonSpreadOut(ByVal front As AIFront, ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        Dim newValue As Integer
        Dim currentValue As Integer
        Dim bestValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim dist As Integer
        Dim co_pressure As AIMatrix
        Dim ratioMatrix As AIMatrix
        Dim ro As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim nx As Integer
        Dim ny As Integer
        Dim ctx As Integer
        Dim cty As Integer
        Dim delta As Single = 0.4
        Dim minTroopsToSpend As Integer = 1
        Dim troopsToSpend2 As Integer
        Dim hasHex As Integer
        Dim unitCount As Integer
        Dim needToSee As Integer
        Dim facing As Integer
        Dim riverClass As Integer
        Dim cnt As Integer
        Dim steps As Integer
        Dim t1 As Integer
        Dim incoming As AIMatrix
        Dim OneUsed As AIMatrix
        Dim OneUsedHelp As AIMatrix
        Dim slotsWithinRange As HashSet(Of Integer)
        Dim co As Coordinate
        Dim allowed As Boolean
        Dim str As String
        Dim allHexes As List(Of Integer)
        Dim w As Integer
        Dim nodeNr As Integer
        Dim n As Integer
        Dim d As Integer

        co_pressure = New AIMatrix(ai)
        hasHex = -1

        ' On the full map, ro is built from troops with RemoveValuesByNotMask and
        ' AverageValuesForSameRegime_Fast against owner value 2. In a partial window, the same is
        ' done on a window-sized matrix indexed from 0 and then copied over a clone of troops at
        ' map coordinates, so SetEnemyPressureMatrix always receives a map-sized matrix.
        If limX = -1 Or (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then

            ro = troops.Clone()
            ro.RemoveValuesByNotMask(owner, 2)

            ro = ro.AverageValuesForSameRegime_Fast(5, owner, False, 2)
            If IsNothing(front) = False Then
                hasHex = front.FrontID
            End If

            ro.AddValue(troops, 1)
            ro.SetValueXToValueY(0, 1)

            ro.RemoveValuesByNotMask(owner, 2)
        Else
            ro = New AIMatrix(ai, limX2 - limX, limY2 - limY, limY, limX)
            OneUsed = New AIMatrix(ai, limX2 - limX, limY2 - limY, limY, limX)

            For x = 0 To limX2 - limX
                For y = 0 To limY2 - limY
                    ro.Value(x, y) = troops.Value(limX + x, limY + y)
                    OneUsed.Value(x, y) = owner.Value(limX + x, limY + y)
                Next
            Next

            ro.RemoveValuesByNotMask(OneUsed, 2)

            ro = ro.AverageValuesForSameRegime_Fast(5, OneUsed, False, 2)

            If IsNothing(front) = False Then
                hasHex = front.FrontID
            End If

            ro.AddValueFromBigger(troops, 1)

            ro.SetValueXToValueY(0, 1)
            ro.RemoveValuesByNotMask(OneUsed, 2)
        End If

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            OneUsedHelp = ro.Clone
            ro = troops.Clone()

            For x = 0 To limX2 - limX
                For y = 0 To limY2 - limY
                    ro.Value(limX + x, limY + y) = OneUsedHelp.Value(x, y)
                Next
            Next
        End If


        ' The ratio matrix compares friendly troops with that pressure and is then lowered by
        ' friendlyBottleneck through RemoveValueByPercentage; troops move toward the lowest
        ' values.
        co_pressure = ai.SetEnemyPressureMatrix(owner, ro, frontline, hasHex, limX, limY, limX2, limY2)
        ratioMatrix = ai.SetRatioInPercentage(troops, co_pressure, frontline, hasHex)
        ratioMatrix.RemoveValueByPercentage(friendlyBottleneck, 100)
        ratioMatrix.RemoveValueByPercentage(friendlyBottleneck, 100)

        incoming = New AIMatrix(ai)
        unitCount = 9999
        needToSee = 9999

        ' needToSee limits how many empty hexes may be newly occupied: a front with units.counter
        ' 3 allows 4, doubled to 8 when Product is 6 or more. Without a front it starts at 9999.
        ' Once it reaches 0, only hexes already holding or receiving troops can be chosen.
        If hasHex > -1 Then
            unitCount = front.units.counter
            needToSee = unitCount + 1
        End If

        If ai.game.Data.Product >= 6 Then
            needToSee *= 2
        End If

        If needToSee < 0 Then needToSee = 0

        allHexes = New List(Of Integer)

        w = ai.map.MapWidth + 1

        ' Sources are listed once, so hexes that only receive troops during this call do not send
        ' them on until a later call.
        For x = limX To limX2
            For y = limY To limY2
                If owner.Value(x, y) = 1 And troops.Value(x, y) > 0 Then
                    If (frontline.Value(x, y) = hasHex) OrElse hasHex = -1 Then
                        allHexes.Add(x + y * w)
                    End If
                End If
            Next
        Next

        Do
            cnt = 0
            For n = 0 To allHexes.Count - 1
                nodeNr = allHexes(n)
                x = nodeNr Mod w
                y = nodeNr \ w
                If troops.Value(x, y) > 0 Then
                    bestValue = 999999
                    bestX = -1
                    bestY = -1

                    ' Ranges above 1 search a box around the hex and need the target to be
                    ' reachable; range 1 only looks at the six neighbours.
                    If range > 1 Then
                        slotsWithinRange = WorldReachableHexes(x, y, range, 1)

                        For ctx = x - (range + 1) To x + (range + 1)
                            For cty = y - (range + 1) To y + (range + 1)
                                nx = ctx
                                ny = cty

                                If ai.map.MapLoop Then
                                    If nx < 0 Then
                                        nx = ai.map.MapWidth + 1 + nx
                                    End If
                                    If nx > ai.map.MapWidth Then
                                        nx = nx - (ai.map.MapWidth + 1)
                                    End If
                                End If

                                If nx >= limX AndAlso ny >= limY AndAlso nx <= limX2 AndAlso ny <= limY2 Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(nx, ny).LandscapeType).AIBlock < 1 Then

                                        dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, nx, ny, 0, 9999)
                                        facing = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, nx, ny, 0)

                                        If facing > -1 Then
                                            If roadsOnly = True Then
                                                ' A river sets dist to 999 when its class is above
                                                ' callNumber: call 2 crosses minor rivers (class 2)
                                                ' and call 4 medium ones, and frozen rivers are
                                                ' class 0 whatever else the name says.
                                                If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(facing - 1) = -1 Then
                                                    dist = 999
                                                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).RiverType(facing - 1) > -1 And ai.game.Data.MapObj(0).HexObj(x, y).Bridge(facing - 1) = False Then
                                                    dist = 999
                                                End If
                                            End If

                                            If dist < 999 And ai.game.Data.MapObj(0).HexObj(x, y).RiverType(facing - 1) > -1 And ai.game.Data.MapObj(0).HexObj(x, y).Bridge(facing - 1) = False Then
                                                riverClass = 0

                                                facing = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(facing - 1)

                                                If InStr(ai.game.Data.RiverTypeObj(facing).Name.ToLower, "minor") > 0 Then riverClass = 2
                                                If InStr(ai.game.Data.RiverTypeObj(facing).Name.ToLower, "medium") > 0 Then riverClass = 4
                                                If InStr(ai.game.Data.RiverTypeObj(facing).Name.ToLower, "major") > 0 Then riverClass = 6
                                                If InStr(ai.game.Data.RiverTypeObj(facing).Name.ToLower, "xl") > 0 Then riverClass = 8
                                                If InStr(ai.game.Data.RiverTypeObj(facing).Name.ToLower, "frozen") > 0 Then riverClass = 0

                                                If callNumber < riverClass Then dist = 999
                                            End If
                                        End If


                                        ' VB And binds tighter than Or, so a hex qualifies either
                                        ' within range on the same front (or on any front when
                                        ' none is set), or as a front-less hex at distance 1. A
                                        ' blocked road or river sets dist to 999 and fails both
                                        ' for any range below 999.
                                        If dist > 0 And dist <= range And (frontline.Value(nx, ny) = hasHex Or hasHex = -1) Or frontline.Value(nx, ny) < 1 And dist = 1 Then
                                            If owner.Value(nx, ny) = 1 Then
                                                If slotsWithinRange.Contains(nx + (ny * (ai.map.MapWidth + 1))) Then
                                                    ' Targets must face enemy pressure and have
                                                    ' friendlySupply below 9999, and the lowest ratio
                                                    ' minus bottleneck wins.
                                                    If co_pressure.Value(nx, ny) > 0 And ratioMatrix.Value(nx, ny) - friendlyBottleneck.Value(nx, ny) < bestValue Then
                                                        If friendlySupply.Value(nx, ny) < 9999 Then
                                                            If needToSee > 0 Or troops.Value(nx, ny) + incoming.Value(nx, ny) > 0 Then
                                                                bestValue = ratioMatrix.Value(nx, ny) - friendlyBottleneck.Value(nx, ny)
                                                                bestX = nx
                                                                bestY = ny
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Else

                        ' Range 1 uses the six neighbours in the window, where a front-less
                        ' neighbour also qualifies; the same road and river rules apply.
                        For d = 0 To 5
                            co = ai.TempHexNeighbour(x, y, d)
                            If co.onmap = True AndAlso co.x >= limX AndAlso co.y >= limY AndAlso co.x <= limX2 AndAlso co.y <= limY2 Then

                                nx = co.x
                                ny = co.y

                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(nx, ny).LandscapeType).AIBlock < 1 Then

                                    allowed = True

                                    If roadsOnly = True Then
                                        If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(d) = -1 Then
                                            allowed = False
                                        ElseIf ai.game.Data.MapObj(0).HexObj(x, y).RiverType(d) > -1 AndAlso ai.game.Data.MapObj(0).HexObj(x, y).Bridge(d) = False Then
                                            allowed = False
                                        End If
                                    End If

                                    If allowed = True AndAlso ai.game.Data.MapObj(0).HexObj(x, y).RiverType(d) > -1 AndAlso ai.game.Data.MapObj(0).HexObj(x, y).Bridge(d) = False Then
                                        riverClass = 0
                                        facing = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(d)

                                        str = ai.game.Data.RiverTypeObj(facing).Name.ToLower
                                        If InStr(str, "minor") > 0 Then riverClass = 2
                                        If InStr(str, "medium") > 0 Then riverClass = 4
                                        If InStr(str, "major") > 0 Then riverClass = 6
                                        If InStr(str, "xl") > 0 Then riverClass = 8
                                        If InStr(str, "frozen") > 0 Then riverClass = 0

                                        If callNumber < riverClass Then allowed = False
                                    End If

                                    If allowed = True Then
                                        If frontline.Value(nx, ny) = hasHex OrElse hasHex = -1 OrElse frontline.Value(nx, ny) < 1 Then
                                            If owner.Value(nx, ny) = 1 AndAlso co_pressure.Value(nx, ny) > 0 AndAlso friendlySupply.Value(nx, ny) < 9999 Then
                                                If needToSee > 0 OrElse troops.Value(nx, ny) + incoming.Value(nx, ny) > 0 Then

                                                    t1 = ratioMatrix.Value(nx, ny) - friendlyBottleneck.Value(nx, ny)
                                                    If t1 < bestValue Then
                                                        bestValue = t1
                                                        bestX = nx
                                                        bestY = ny
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If


                    ' Pending arrivals are added to the target's value, and a move happens only if
                    ' the result stays below the source's ratio.
                    If bestX > -1 Then
                        newValue = bestValue + incoming.Value(bestX, bestY)
                        currentValue = ratioMatrix.Value(x, y)
                        If newValue < currentValue Then

                            ' Filling an empty hex uses up one of needToSee.
                            If troops.Value(bestX, bestY) + incoming.Value(bestX, bestY) < 1 Then
                                needToSee -= 1
                            End If

                            ' 40% of the stack moves, but at least 1 while troops remain: 12 sends
                            ' CInt(4.8) = 5, and 1 sends 1.
                            troopsToSpend2 = CInt(delta * troops.Value(x, y))
                            If troopsToSpend2 < minTroopsToSpend Then
                                If troops.Value(x, y) >= minTroopsToSpend Then
                                    troopsToSpend2 = minTroopsToSpend
                                Else
                                    troopsToSpend2 = troops.Value(x, y)
                                End If
                            End If

                            ' An unassigned target joins this front, or the source's front when
                            ' all fronts are spreading.
                            If frontline.Value(bestX, bestY) = 0 And hasHex > -1 Then
                                frontline.Value(bestX, bestY) = hasHex
                            ElseIf frontline.Value(bestX, bestY) = 0 And frontline.Value(x, y) > 0 Then
                                frontline.Value(bestX, bestY) = frontline.Value(x, y)
                            End If
                            troops.Value(x, y) = troops.Value(x, y) - troopsToSpend2
                            incoming.Value(bestX, bestY) = incoming.Value(bestX, bestY) + troopsToSpend2
                            ' Both ratios are recomputed as 100 × troops / pressure, with 999
                            ' where there is no pressure, so later choices in the same pass see
                            ' the move.
                            If co_pressure.Value(x, y) = 0 Then
                                ratioMatrix.Value(x, y) = 999
                            Else
                                ratioMatrix.Value(x, y) = CInt(100 * (troops.Value(x, y) / co_pressure.Value(x, y)))
                            End If

                            If co_pressure.Value(bestX, bestY) = 0 Then
                                ratioMatrix.Value(bestX, bestY) = 999
                            Else
                                ratioMatrix.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + incoming.Value(bestX, bestY)) / co_pressure.Value(bestX, bestY)))
                            End If


                            cnt = 1
                        End If
                    End If

                End If
            Next
            ' At most 5 passes; arrivals land after the last one.
            steps += 1
        Loop While cnt > 0 And steps < 5


        For x = limX To limX2
            For y = limY To limY2
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next
        Next

    End Sub


    ''' <summary>
    ''' Pulls a front's stacks back toward lower friendlySupplyRoute values within
    ''' MAX_NUMBER_OF_STEPS reachable hexes. Whole stacks move, and arrivals land after all passes.
    ''' </summary>
    Public Sub CellularAutomatonFallBack(ByVal front As AIFront, ByVal MAX_NUMBER_OF_STEPS As Integer)
        Dim bestValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim dist As Integer
        Dim co_pressure As AIMatrix
        Dim ro As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim delta As Single = 0.2
        Dim number As Integer
        Dim cnt As Integer
        Dim step2 As Integer
        Dim incoming As AIMatrix
        Dim maxNumber As Integer = 99999
        Dim slotsWithinRange As HashSet(Of Integer)

        co_pressure = New AIMatrix(ai)

        co_pressure = ai.SetEnemyPressureMatrix(owner, troops, frontline, front.FrontID, limX, limY, limX2, limY2)
        ro = ai.SetRatioInPercentage(troops, co_pressure, frontline, front.FrontID)

        incoming = New AIMatrix(ai)

        Do
            cnt = 0
            For x = limX To limX2
                For y = limY To limY2

                    If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 Then
                        If troops.Value(x, y) > 0 And ro.Value(x, y) < maxNumber Then

                            slotsWithinRange = WorldReachableHexes(x, y, MAX_NUMBER_OF_STEPS, 1)

                            ' bestValue starts at the source's own route value, so only a hex with
                            ' a lower value, counting its pending arrivals, attracts troops. A
                            ' value of 3 with 2 incoming makes 5 and loses to a 4 with none.
                            bestValue = friendlySupplyRoute.Value(x, y)
                            bestX = -1
                            bestY = -1

                            ' The search box does not wrap around a looping map.
                            For tx = x - MAX_NUMBER_OF_STEPS To x + MAX_NUMBER_OF_STEPS
                                For ty = y - MAX_NUMBER_OF_STEPS To y + MAX_NUMBER_OF_STEPS

                                    If tx >= limX AndAlso ty >= limY AndAlso tx <= limX2 AndAlso ty <= limY2 Then
                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then

                                            dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                            If dist > 0 And dist <= MAX_NUMBER_OF_STEPS Then
                                                If owner.Value(tx, ty) = 1 Then
                                                    If slotsWithinRange.Contains(tx + (ty * (ai.map.MapWidth + 1))) Then
                                                        If friendlySupplyRoute.Value(tx, ty) + incoming.Value(tx, ty) < bestValue And Not (tx = x And ty = y) Then
                                                            bestValue = friendlySupplyRoute.Value(tx, ty) + incoming.Value(tx, ty)
                                                            bestX = tx
                                                            bestY = ty
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next


                            If bestX > -1 Then
                                number = troops.Value(x, y)

                                troops.Value(x, y) -= number

                                If 0 > troops.Value(x, y) Then troops.Value(x, y) = 0
                                incoming.Value(bestX, bestY) = incoming.Value(bestX, bestY) + number
                                ' Ratios are updated as in the spread, with 999 where there is no
                                ' pressure; here they only gate the ro < maxNumber test.
                                If co_pressure.Value(x, y) = 0 Then
                                    ro.Value(x, y) = 999
                                Else
                                    ro.Value(x, y) = CInt(100 * (troops.Value(x, y) / co_pressure.Value(x, y)))
                                End If

                                If co_pressure.Value(bestX, bestY) = 0 Then
                                    ro.Value(bestX, bestY) = 999
                                Else
                                    ro.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + number) / co_pressure.Value(bestX, bestY)))
                                End If

                                cnt = 1
                            End If

                        End If
                    End If
                Next
            Next
            step2 += 1
        Loop While cnt > 0 And step2 < MAX_NUMBER_OF_STEPS

        For x = limX To limX2
            For y = limY To limY2
                If 0 > troops.Value(x, y) Then troops.Value(x, y) = 0
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Spreads enemy troops on full-map arrays with the same balancing as
    ''' CellularAutomatonEnemySpreadOut: capacity from friendly pressure times a bottleneck factor
    ''' of 1 to 2.5, a spend budget of 40% with at least 5, moves that even out the two ratios, and
    ''' the 2.5 × neighbour-average limit. It checks rivers again for every target and rebuilds
    ''' touchedByEnemy each round.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut_Backup_1oct(ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        If range < 1 Then Exit Sub

        Dim co_pressure As AIMatrix
        Dim incoming As AIMatrix
        Dim orig_press(,) As Double
        Dim orig_troops(,) As Integer
        Dim touchedByEnemy(,) As Boolean
        Dim minOrigpressure As Double
        Dim maxOrigpressure As Double
        Dim origPressure As Double
        Dim friendlyMod As Double
        Dim targetCapacity As Double
        Dim changed As Boolean
        Dim counter As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim nx As Integer
        Dim ny As Integer
        Dim wrappedX As Integer
        Dim w As Integer
        Dim cnt As Integer
        Dim relativeDist As Integer
        Dim facing As Integer
        Dim dirNr As Integer
        Dim riverType As Integer
        Dim riverLevel As Integer
        Dim riverBypass As Boolean
        Dim riverName As String
        Dim vTroops As Integer
        Dim movableTroops As Integer
        Dim press As Double
        Dim maxPress As Double
        Dim tempPercentFactor As Double
        Dim bestNx As Integer
        Dim bestNy As Integer
        Dim bestMoveNum As Integer
        Dim bestPress As Double
        Dim targetTroops As Double
        Dim targetPress As Double
        Dim targetRatio As Double
        Dim balance As Double
        Dim amount As Double
        Dim neighbourSum As Double
        Dim neighbourCount As Integer
        Dim isNeighbour As Boolean
        Dim divider As Double
        Dim limitAmount As Double
        Dim moveNum As Integer
        Dim co As Coordinate

        co_pressure = ai.SetFriendlyPressureMatrix(owner, troops, limX, limY, limX2, limY2)

        incoming = New AIMatrix(ai)

        ReDim orig_press(ai.map.MapWidth, ai.map.MapHeight)
        ReDim orig_troops(ai.map.MapWidth, ai.map.MapHeight)

        minOrigpressure = Double.PositiveInfinity
        maxOrigpressure = 0.0

        ' The bottleneck range is taken over passable enemy window hexes and used to scale
        ' capacities from 1 to 2.5.
        For tx = limX To limX2
            For ty = limY To limY2
                If owner.Value(tx, ty) = 2 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                    origPressure = Math.Max(0.0, CDbl(friendlyBottleneck.Value(tx, ty)))
                    minOrigpressure = Math.Min(minOrigpressure, origPressure)
                    maxOrigpressure = Math.Max(maxOrigpressure, origPressure)
                End If
            Next
        Next

        ' No passable enemy hex in the window means there is nothing to do.
        If Double.IsPositiveInfinity(minOrigpressure) Then Exit Sub

        For x = limX To limX2
            For y = limY To limY2
                If owner.Value(x, y) = 2 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(x, y).LandscapeType).AIBlock < 1 Then
                    friendlyMod = 1.0
                    If maxOrigpressure > minOrigpressure Then
                        targetCapacity = Math.Max(0.0, CDbl(friendlyBottleneck.Value(x, y)))
                        friendlyMod = friendlyMod + 1.5 * ((targetCapacity - minOrigpressure) / (maxOrigpressure - minOrigpressure))
                    End If

                    orig_press(x, y) = Math.Max(1.0, CDbl(co_pressure.Value(x, y))) * friendlyMod
                    vTroops = Math.Max(0, troops.Value(x, y))
                    ' orig_troops is the spend budget, so 30 troops give 12.
                    orig_troops(x, y) = Math.Min(vTroops, Math.Max(5, CInt(0.4 * vTroops)))
                End If
            Next
        Next

        counter = 1
        Do
            ReDim touchedByEnemy(ai.map.MapWidth, ai.map.MapHeight)

            ' touchedByEnemy marks enemy hexes with friendly pressure or a passable friendly
            ' neighbour in the window; only those can receive troops.
            For x = limX To limX2
                For y = limY To limY2
                    If owner.Value(x, y) = 2 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(x, y).LandscapeType).AIBlock < 1 Then
                        If co_pressure.Value(x, y) > 0 Then
                            touchedByEnemy(x, y) = True
                        Else
                            For cnt = 0 To 5
                                co = ai.TempHexNeighbour(x, y, cnt)
                                If co.onmap = True Then
                                    If co.x >= limX AndAlso co.x <= limX2 AndAlso co.y >= limY AndAlso co.y <= limY2 AndAlso owner.Value(co.x, co.y) = 1 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(co.x, co.y).LandscapeType).AIBlock < 1 Then
                                        touchedByEnemy(x, y) = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            changed = False

            For x = limX To limX2
                For y = limY To limY2
                    If owner.Value(x, y) = 2 AndAlso troops.Value(x, y) > 0 Then
                        If orig_press(x, y) <= 0.0 Then Continue For

                        vTroops = troops.Value(x, y)
                        press = CDbl(vTroops) + CDbl(incoming.Value(x, y))
                        maxPress = orig_press(x, y)
                        ' The source's ratio includes what it has received, but troops in incoming
                        ' never move again.
                        tempPercentFactor = press / maxPress

                        movableTroops = Math.Min(vTroops, orig_troops(x, y))

                        If movableTroops > 0 Then
                            bestNx = -1
                            bestNy = -1
                            bestMoveNum = 0
                            bestPress = tempPercentFactor

                            ' Candidate targets lie in a box one larger than range, wrapped on
                            ' looping maps and cut down to range by Distance.
                            For nx = x - (range + 1) To x + (range + 1)
                                For ny = y - (range + 1) To y + (range + 1)
                                    wrappedX = nx

                                    If ai.map.MapLoop Then
                                        w = ai.map.MapWidth + 1
                                        wrappedX = (wrappedX Mod w + w) Mod w
                                    End If

                                    If wrappedX >= limX AndAlso wrappedX <= limX2 AndAlso ny >= limY AndAlso ny <= limY2 Then
                                        If orig_press(wrappedX, ny) <= 0.0 Then Continue For
                                        If touchedByEnemy(wrappedX, ny) = False Then Continue For

                                        relativeDist = ai.game.HandyFunctionsObj.Distance(x, y, 0, wrappedX, ny, 0, 9999)
                                        If relativeDist > 0 AndAlso relativeDist <= range Then
                                            facing = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, wrappedX, ny, 0)

                                            If facing > 0 Then
                                                dirNr = facing - 1
                                                riverType = ai.map.HexObj(x, y).RiverType(dirNr)

                                                ' riverBypass is true for an unbridged river on that
                                                ' side. Road-only moves skip such sides and sides
                                                ' without a road; other moves rank the river by name
                                                ' and need callNumber at least its level.
                                                riverBypass = Not (riverType < 0 OrElse ai.map.HexObj(x, y).Bridge(dirNr))
                                                If roadsOnly Then
                                                    If ai.map.HexObj(x, y).RoadType(dirNr) < 0 Then Continue For
                                                    If riverBypass Then Continue For
                                                End If

                                                If riverBypass Then
                                                    riverName = ai.game.Data.RiverTypeObj(riverType).Name.ToLowerInvariant()
                                                    riverLevel = 0
                                                    If InStr(riverName, "minor") > 0 Then riverLevel = 2
                                                    If InStr(riverName, "medium") > 0 Then riverLevel = 4
                                                    If InStr(riverName, "major") > 0 Then riverLevel = 6
                                                    If InStr(riverName, "xl") > 0 Then riverLevel = 8
                                                    If InStr(riverName, "frozen") > 0 Then riverLevel = 0

                                                    If callNumber < riverLevel Then Continue For
                                                End If
                                            ElseIf roadsOnly Then
                                                Continue For
                                            End If

                                            targetTroops = CDbl(troops.Value(wrappedX, ny)) + CDbl(incoming.Value(wrappedX, ny))
                                            targetPress = orig_press(wrappedX, ny)
                                            targetRatio = targetTroops / targetPress

                                            If targetRatio >= bestPress Then Continue For

                                            ' This is the same equalising amount as in
                                            ' CellularAutomatonEnemySpreadOut: 60 troops at
                                            ' capacity 2 and an empty target at capacity 1 give
                                            ' 20.
                                            balance = (press * targetPress - targetTroops * maxPress) / (maxPress + targetPress)
                                            amount = Math.Min(CDbl(movableTroops), balance)
                                            If amount < 1.0 Then Continue For

                                            neighbourSum = 0.0
                                            neighbourCount = 0
                                            isNeighbour = False

                                            ' The neighbour limit works as in
                                            ' CellularAutomatonEnemySpreadOut, with the target
                                            ' itself excluded.
                                            For cnt = 0 To 5
                                                co = ai.TempHexNeighbour(wrappedX, ny, cnt)
                                                If co.onmap = True Then
                                                    If co.x >= limX AndAlso co.x <= limX2 AndAlso co.y >= limY AndAlso co.y <= limY2 Then
                                                        If co.x <> wrappedX OrElse co.y <> ny Then
                                                            If orig_press(co.x, co.y) <= 0.0 Then Continue For
                                                            If touchedByEnemy(co.x, co.y) OrElse troops.Value(co.x, co.y) > 0 OrElse incoming.Value(co.x, co.y) > 0 Then
                                                                neighbourCount += 1
                                                                neighbourSum += CDbl(troops.Value(co.x, co.y)) + CDbl(incoming.Value(co.x, co.y))
                                                                If co.x = x AndAlso co.y = y Then
                                                                    isNeighbour = True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                            If neighbourCount > 0 Then
                                                divider = neighbourCount
                                                If isNeighbour Then divider += 2.5
                                                limitAmount = (2.5 * neighbourSum - neighbourCount * targetTroops) / divider
                                                amount = Math.Min(amount, limitAmount)
                                            End If

                                            amount = Math.Min(amount, Integer.MaxValue - targetTroops)
                                            If amount < 1.0 Then Continue For

                                            moveNum = CInt(Math.Floor(amount))
                                            If moveNum > 0 Then
                                                bestPress = targetRatio
                                                bestNx = wrappedX
                                                bestNy = ny
                                                bestMoveNum = moveNum
                                            End If
                                        End If
                                    End If
                                Next
                            Next


                            ' The move also uses up the budget, so a stack of 30 can give away 12
                            ' over all rounds.
                            If bestNx >= 0 Then
                                troops.Value(x, y) -= bestMoveNum
                                incoming.Value(bestNx, bestNy) += bestMoveNum
                                orig_troops(x, y) -= bestMoveNum
                                changed = True
                            End If
                        End If
                    End If
                Next
            Next

            ' Stops early once a round moves nothing, or after 20 rounds.
            If changed = False Then Exit Do

            counter += 1
        Loop While counter <= 20

        For x = limX To limX2
            For y = limY To limY2
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next
        Next

    End Sub


    ''' <summary>
    ''' Spreads enemy troops by a ratio score. ro comes from SetRatioForEnemyInPercentage over
    ''' friendly pressure. A target's score is ro × 100 / weight, where weight is 10 plus or minus
    ''' the bottleneck difference to the source (capped at ±10) divided by 1.25, so it ranges from 2
    ''' to 18. A stack moves when the best score is below its own ro × 10, over up to 20 passes,
    ''' with arrivals held in workrelat.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut_Backup(ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        Dim bestValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim dist As Integer
        Dim co_pressure As AIMatrix
        Dim ro As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tx1 As Integer
        Dim ty1 As Integer
        Dim delta As Single = 0.4
        Dim minTroopsToSpend As Integer = 5
        Dim troopsToSpend2 As Integer
        Dim workrelat As AIMatrix
        Dim riverLevel As Integer
        Dim riverClass As Integer
        Dim cnt As Integer
        Dim iterations As Integer
        Dim attack_bottleneck_relat As Integer
        Dim weight As Single

        co_pressure = New AIMatrix(ai)
        co_pressure = ai.SetFriendlyPressureMatrix(owner, troops, limX, limY, limX2, limY2)

        ro = ai.SetRatioForEnemyInPercentage(troops, co_pressure, owner)

        workrelat = New AIMatrix(ai)

        Do
            cnt = 0
            For x = limX To limX2
                For y = limY To limY2
                    If owner.Value(x, y) = 2 AndAlso troops.Value(x, y) > 0 Then

                        bestValue = 999999
                        bestX = -1
                        bestY = -1
                        For tx1 = x - (range + 1) To x + (range + 1)
                            For ty1 = y - (range + 1) To y + (range + 1)
                                tx = tx1
                                ty = ty1

                                If ai.map.MapLoop Then
                                    If tx < 0 Then
                                        tx = ai.map.MapWidth + 1 + tx
                                    End If
                                    If tx > ai.map.MapWidth Then
                                        tx = tx - (ai.map.MapWidth + 1)
                                    End If
                                End If

                                If tx >= limX AndAlso ty >= limY AndAlso tx <= limX2 AndAlso ty <= limY2 Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then

                                        dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                        riverLevel = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, tx, ty, 0)

                                        If riverLevel > -1 Then
                                            If roadsOnly = True Then
                                                If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(riverLevel - 1) = -1 Then
                                                    dist = 999
                                                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).RiverType(riverLevel - 1) > -1 And ai.game.Data.MapObj(0).HexObj(x, y).Bridge(riverLevel - 1) = False Then
                                                    dist = 999
                                                End If
                                            End If

                                            If dist < 999 And ai.game.Data.MapObj(0).HexObj(x, y).RiverType(riverLevel - 1) > -1 And ai.game.Data.MapObj(0).HexObj(x, y).Bridge(riverLevel - 1) = False Then
                                                riverClass = 0

                                                riverLevel = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(riverLevel - 1)

                                                If InStr(ai.game.Data.RiverTypeObj(riverLevel).Name.ToLower, "minor") > 0 Then riverClass = 2
                                                If InStr(ai.game.Data.RiverTypeObj(riverLevel).Name.ToLower, "medium") > 0 Then riverClass = 4
                                                If InStr(ai.game.Data.RiverTypeObj(riverLevel).Name.ToLower, "major") > 0 Then riverClass = 6
                                                If InStr(ai.game.Data.RiverTypeObj(riverLevel).Name.ToLower, "xl") > 0 Then riverClass = 8
                                                If InStr(ai.game.Data.RiverTypeObj(riverLevel).Name.ToLower, "frozen") > 0 Then riverClass = 0

                                                If callNumber < riverClass Then dist = 999
                                            End If
                                        End If


                                        ' No reachability check is made here; any enemy hex within
                                        ' range with ro above 0 can be chosen.
                                        If dist > 0 And dist <= range Then
                                            If owner.Value(tx, ty) = 2 And ro.Value(tx, ty) > 0 Then

                                                ' A target 8 higher in bottleneck gets a weight of
                                                ' 10 + 8 / 1.25 = 16.4, so with ro 50 its score is
                                                ' 5000 / 16.4, about 305.
                                                attack_bottleneck_relat = friendlyBottleneck.Value(tx, ty) - friendlyBottleneck.Value(x, y)
                                                If attack_bottleneck_relat > 10 Then attack_bottleneck_relat = 10
                                                If attack_bottleneck_relat < -10 Then attack_bottleneck_relat = -10

                                                weight = 10.0

                                                If attack_bottleneck_relat > 0 Then
                                                    weight += attack_bottleneck_relat / 1.25F
                                                End If

                                                If attack_bottleneck_relat < 0 Then
                                                    weight -= Math.Abs(attack_bottleneck_relat) / 1.25F
                                                End If

                                                If (ro.Value(tx, ty) * 100) / weight < bestValue Then
                                                    bestValue = CInt((ro.Value(tx, ty) * 100) / weight)
                                                    bestX = tx
                                                    bestY = ty
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' With equal bottlenecks the weight is 10, so a target ro of 50 (score
                        ' 500) draws troops from a source ro of 60 (600).
                        If bestX > -1 AndAlso bestValue < ro.Value(x, y) * 10.0 Then

                            ' 40% of the stack moves, but at least 5: 20 troops send 8, 10 troops
                            ' send 5 instead of 4, and 3 troops send all 3.
                            troopsToSpend2 = CInt(delta * troops.Value(x, y))
                            If troopsToSpend2 < minTroopsToSpend Then
                                If troops.Value(x, y) >= minTroopsToSpend Then
                                    troopsToSpend2 = minTroopsToSpend
                                Else
                                    troopsToSpend2 = troops.Value(x, y)
                                End If
                            End If

                            troops.Value(x, y) = troops.Value(x, y) - troopsToSpend2
                            workrelat.Value(bestX, bestY) = workrelat.Value(bestX, bestY) + troopsToSpend2

                            ' Both ratios are recomputed with arrivals counted, with 999 where
                            ' there is no pressure.
                            If co_pressure.Value(x, y) = 0 Then
                                ro.Value(x, y) = 999
                            Else
                                ro.Value(x, y) = CInt(100 * (troops.Value(x, y) / co_pressure.Value(x, y)))
                            End If

                            If co_pressure.Value(bestX, bestY) = 0 Then
                                ro.Value(bestX, bestY) = 999
                            Else
                                ro.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + workrelat.Value(bestX, bestY)) / co_pressure.Value(bestX, bestY)))
                            End If

                            cnt = 1
                        End If

                    End If
                Next

            Next
            iterations += 1
        Loop While cnt > 0 And iterations < 20

        ' Arrivals land after all passes.
        For x = limX To limX2
            For y = limY To limY2
                troops.Value(x, y) = troops.Value(x, y) + workrelat.Value(x, y)
            Next
        Next

    End Sub

End Class
