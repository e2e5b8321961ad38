' Builds a hex-grid simulation of the current war situation from the AI's matrices and advances it
' turn by turn as a cellular automaton. The matrices are ownership, troop power, front ids and
' supply distances. The constructor copies and adjusts these matrices, builds the supply fields
' and records the starting totals. CellularAutomatonStartXIterations then repeats a fixed cycle:
' friendly movement and attacks, enemy supply and actions, friendly supply, pocket handling and
' per-front statistics. GetScore compares troop and victory-point ratios with the start values and
' can average in half scores saved per round. Every step shares the owner, troops, frontline and
' supply matrices, and most loops stay inside the limit rectangle.
Imports WindowsApplication1.DrawMod

''' <summary>
''' Owner values throughout: 1 marks a friendly hex and 2 an enemy hex; any other value is left out
''' of both sides' sums and is never a source or target of an attack. The matrices are indexed (x,
''' y) from 0 to MapWidth and 0 to MapHeight inclusive, and each simulation step reads and writes
''' them in place, so the order in which the steps run changes the result.
''' </summary>
Public Class AIWorld_Backup
    'holds everything
    Public ai As DC2AIClass

    ''' <summary>
    ''' Built by SetOwner over the whole map, regardless of the limit rectangle. Friendly and enemy
    ''' conquests flip single hexes between 1 and 2, and neighbour counts, retreats and supply
    ''' expansion all read it.
    ''' </summary>
    Public owner As AIMatrix
    ''' <summary>
    ''' Starts as a clone of ai.frontMatrix. Conquered hexes take the attacking front's id and hexes
    ''' lost to the enemy are set to 0. Spread-outs and retreats copy the id of the hex troops came
    ''' from into targets whose id is 0.
    ''' </summary>
    Public frontline As AIMatrix    'contains front ID's, 0 = not near enemy
    ''' <summary>
    ''' Holds one power number per hex for both sides, told apart only by owner; the simulation
    ''' moves, adds and subtracts these numbers, so after losses a hex can hold 0 or less, and
    ''' several steps treat such values as empty.
    ''' </summary>
    Public troops As AIMatrix       'contains troops
    ''' <summary>
    ''' Filled together with troops by SetTroopsAndAPMatrix and copied by Clone.
    ''' </summary>
    Public move As AIMatrix     'contains amount of moves
    ''' <summary>
    ''' Built once in the constructor from friendlySupply and owner and not rebuilt when supply is
    ''' recomputed each turn. Friendly spread-outs subtract it from their target scores and the
    ''' enemy attack adds it to its target scores, so both sides are drawn to hexes where it is
    ''' high.
    ''' </summary>
    Public friendlyBottleneck As AIMatrix   'describes if a friendly area is starving for supply
    ''' <summary>
    ''' Rebuilt from scratch by EncirclementSizesFriendly each iteration: 0 means not in a pocket,
    ''' and each connected group of unsupplied friendly hexes gets its own id counting up from 1.
    ''' </summary>
    Public encircleId As AIMatrix
    ''' <summary>
    ''' Id holds a pocket id from encircleId and Weight the number of its hexes inside the limit
    ''' rectangle; MagicRetreatsFriendly reads the weight to decide how far the pocket's troops may
    ''' escape.
    ''' </summary>
    Public encircleSize As SimpleList   'contains encirclement ids and their sizes

    ''' <summary>
    ''' Taken from ai.SetVPMatrix once and shared with clones. Only enemy movement and enemy target
    ''' choice read it. The score methods take victory points from the hexes and the regime's AIVP
    ''' layer instead.
    ''' </summary>
    Public vp As AIMatrix   'contains victory cities
    ''' <summary>
    ''' Distance-like supply field: lower is better, 9999 is the fill value for unreached hexes, and
    ''' values of 999 and above are treated as unsupplied by the pocket, equalizing and retreat
    ''' code. Rebuilt every iteration by CellularAutomatonSetFriendlySupply.
    ''' </summary>
    Public friendlySupply As AIMatrix   'contains supply value
    ''' <summary>
    ''' Seeded from the same points as friendlySupply but expanded as a route field;
    ''' CellularAutomatonFallBack sends retreating troops toward hexes where it is lower.
    ''' </summary>
    Public friendlySupplyRoute As AIMatrix  'contains supplyroute to supplysource
    ''' <summary>
    ''' Enemy counterpart of friendlySupply, seeded from every regime that is neither the current
    ''' one nor allied with it, and compared against the same VAR_SUPPLY_ ranges.
    ''' </summary>
    Public enemySupply As AIMatrix  'contains supply value

    'stats
    Public startFriendlyTroops As Integer
    ''' <summary>
    ''' The start values come from SetStartValues at the end of the constructor. GetScore recounts
    ''' the current totals itself and compares them only with the four start troop and VP values.
    ''' The enemy totals are floored to 1 so they can be used as divisors.
    ''' </summary>
    Public startEnemyTroops As Integer
    Public startFriendlyVP As Integer
    Public startEnemyVP As Integer
    Public startFriendlyHex As Integer

    ''' <summary>
    ''' Written by SetEndValues or SetEndValuesForSpecificFront, whichever the caller runs after the
    ''' iterations; nothing in this class reads them back.
    ''' </summary>
    Public endFriendlyTroops As Integer
    Public endEnemyTroops As Integer
    Public endFriendlyVP As Integer
    Public endEnemyVP As Integer
    Public endFriendlyHex As Integer

    ''' <summary>
    ''' Percentage: enemy troops inside the limit rectangle whose supply value is within
    ''' VAR_SUPPLY_MAXIMUM_RANGE, times 100, divided by the enemy troop total counted in the same
    ''' method.
    ''' </summary>
    Public startEnemyInSupply As Integer
    Public endEnemyInSupply As Integer
    ''' <summary>
    ''' Percentage of friendly troops in supply at the end, built with the same formula
    ''' SetStartValues uses for InitialPercentageInSupply, so the two can be compared.
    ''' </summary>
    Public endPercentageInSupply As Integer

    ''' <summary>
    ''' One slot per round, indexes 0 to 99. The constructor fills every slot with -999999, which
    ''' GetScore reads as "no score saved", and SetHalfScore writes a round's value.
    ''' </summary>
    Public halfScore(99) As Integer
    Public AbsoluteFriendlyMod As Single    'modifier added to all friendly hexes
    ''' <summary>
    ''' Multiplies friendly troops once in the constructor and the power of reserves in
    ''' CellularAutomatonReserveDelivery; the default 1.0 leaves them unchanged.
    ''' </summary>
    Public FriendlyMod As Single 'modifier for friendly unit power
    ''' <summary>
    ''' Friendly troops inside the rectangle that are in supply, as a whole-number percentage of all
    ''' friendly troops on the map.
    ''' </summary>
    Public InitialPercentageInSupply As Integer

    ''' <summary>
    ''' The plan being simulated. CellularAutomatonStartXIterations hands it to the friendly step,
    ''' and the stats methods write their per-front results through the fronts it returns.
    ''' </summary>
    Public frontList As AIFrontList

    'number of the current simulation iteration
    Public run As Integer = 0

    'to calculate simulation only in a specific scope.
    Public limX As Integer
    ''' <summary>
    ''' limX..limX2 and limY..limY2 form an inclusive rectangle. When it equals 0..MapWidth and
    ''' 0..MapHeight the world counts as unlimited; the supply builders, reinforcements, spread-out
    ''' and front removal compare against exactly those bounds to choose their mode.
    ''' </summary>
    Public limY As Integer
    Public limX2 As Integer
    Public limY2 As Integer

    'allows a limit by front ID
    Public limitedFrontMatrix As AIMatrix
    ''' <summary>
    ''' -1 switches the restriction off. Any other value lets attacks and move-ins act only where
    ''' limitedFrontMatrix holds this id, checked on the source hex as well as the target hex.
    ''' </summary>
    Public limitedFrontID As Integer = -1

    ''' <summary>
    ''' Returns the percentage (0-100) of the unit's subformation quantity whose type has
    ''' AIRoleScore(10) above 0, summing Qty over SFList indexes 0 to SFCount. Example: a qualifying
    ''' entry with Qty 3 and a non-qualifying one with Qty 1 give 3 / 4 * 100 = 75. The Single
    ''' result is converted to Integer on return, so fractions are rounded.
    ''' </summary>
    Public Function UnitOffensiveModifier(ByVal unr As Integer) As Integer
        Dim tscorekoeff As Single
        Dim tscorenon As Integer
        Dim tscorekoeffunited As Integer
        Dim sf As Integer
        Dim sfType As Integer
        Dim i As Integer
        'helper function that returns how much of the unit's sf has an offensive role
        'the result is a number from 0-100

        For i = 0 To ai.game.data.UnitObj(unr).SFCount
            sf = ai.game.data.UnitObj(unr).SFList(i)
            sfType = ai.game.data.SFObj(sf).Type
            ' Qualifying entries add to both totals and the rest only to the denominator, so the
            ' result never exceeds 100.
            If ai.game.data.SFTypeObj(sfType).AIRoleScore(10) > 0 Then
                tscorenon += ai.game.data.SFObj(sf).Qty
                tscorekoeffunited += ai.game.data.SFObj(sf).Qty
            Else
                ' Non-qualifying quantity still dilutes the share: 3 qualifying out of 12 in total
                ' gives 25.
                tscorenon += ai.game.data.SFObj(sf).Qty
            End If
        Next i

        ' The quotient is formed before multiplying by 100, so a share of 2 out of 3 becomes 66.67
        ' and returns as 67.
        tscorekoeff = CSng(tscorekoeffunited / tscorenon) * 100
        Return tscorekoeff
    End Function

    ''' <summary>
    ''' Builds the starting state in a fixed order. First come the limits, the front clone and
    ''' owner, then the enemy boost average and the troops with their modifiers. Next are border
    ''' damping, VP and the three supply fields, then the bottleneck, which needs friendlySupply.
    ''' The start statistics, which need troops and both supply fields, come after that, and the
    ''' half scores and front restriction come last. Only tLimX decides whether a limit is used, so
    ''' the four limit arguments must be passed together. ModifyForUnitRatio scales friendly front
    ''' hexes by their front's UnitCountRatio.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass, ByVal tfrontList As AIFrontList, Optional ByVal tFriendlyMod As Single = 1.0, Optional ByVal tAbsoluteFriendlyMod As Single = 0.0, Optional ByVal ModifyForUnitRatio As Boolean = False, Optional ByVal tLimX As Integer = -1, Optional ByVal tLimY As Integer = -1, Optional ByVal tLimX2 As Integer = -1, Optional ByVal tLimY2 As Integer = -1, Optional ByRef tlimitedFrontMatrix As AIMatrix = Nothing, Optional ByVal tlimitedFrontID As Integer = -1)
        'setup a world of the current situation
        'you can tell the sub to set the world just within a certain area
        'this allows to setup a worldsimulation that is centered around a specific front

        Dim j, cel, unr, element As Integer
        Dim OnlyCountTerritoryBoosts As Boolean

        ' Any value other than -1 counts as limited, and tLimY, tLimX2 and tLimY2 are then copied
        ' without any check.
        If tLimX <> -1 Then
            limX = tLimX
            limY = tLimY
            limX2 = tLimX2
            limY2 = tLimY2
        Else
            limX = 0
            limY = 0
            ' The upper bounds are inclusive in every loop, so the default rectangle covers
            ' indexes 0 to MapWidth and 0 to MapHeight.
            limX2 = tai.map.MapWidth
            limY2 = tai.map.MapHeight
        End If

        ai = tai
        frontList = tfrontList
        ' Cloned so that conquests, retreats and front expansion during the simulation never alter
        ' the AI's own front matrix.
        frontline = ai.frontMatrix.Clone

        'note that the frontmatrix also has neutral values.
        'we expand them because it helps us to detect nearby enemy hexes
        frontline.ExpandUniquesValuesForSameRegime(99, -1, -1)

        ' Must run before the fronts are pruned by owner and before any troop adjustment, because
        ' both read owner.
        Call SetOwner()

        ' These stay 0 unless VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK is on, and with
        ' AverageFrontModifier at 0 the enemy boost scaling below is skipped.
        Dim AverageFrontModifier As Integer = 0
        Dim GlobalFrontModifier As Integer = 0
        Dim FrontModifierCounter As Integer = 0
        Dim cx, cy, value As Integer

        'remove planned fronts in enemy areas
        frontline.RemoveValuesByMask(owner, 2, -1)

        If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True Then
            'get the average boost of enemy hexes with units
            For cel = limX To limX2
                For element = limY To limY2
                    If owner.Value(cel, element) = 2 Then
                        ' UnitCounter holds the last index of UnitList, so a value above -1 means
                        ' at least one unit; only occupied enemy hexes enter the average.
                        If ai.map.HexObj(cel, element).UnitCounter > -1 Then
                            FrontModifierCounter += 1
                            If ai.enemyBoostMatrix.Value(cel, element) > GlobalFrontModifier Then
                                GlobalFrontModifier = ai.enemyBoostMatrix.Value(cel, element)
                            End If
                            AverageFrontModifier += ai.enemyBoostMatrix.Value(cel, element)
                        End If
                    End If
                Next element
            Next cel

            If FrontModifierCounter > 0 Then
                ' Integer divided by Integer with / gives a Double, and storing it back in an
                ' Integer rounds to the nearest whole number with halves going to the even
                ' neighbour: a boost sum of 25 over 2 hexes gives 12.
                AverageFrontModifier = AverageFrontModifier / FrontModifierCounter
            End If
        End If

        OnlyCountTerritoryBoosts = False
        If ai.VAR_DC5_ALGO_ALLOWED = 1 And DrawMod.TGame.Data.Product = 6 Then
            If tfrontList.Counter > 0 Then
                If tfrontList.Front(0).units.counter > -1 Or tfrontList.Front(1).units.counter > -1 Then
                End If
            End If
        End If

        'initialize the troop matrix
        ai.SetTroopsAndAPMatrix(troops, move, ai.map.MapWidth, ai.map.MapHeight, 0, 0, frontList, -1, False, OnlyCountTerritoryBoosts, frontline, -1, False)

        FriendlyMod = tFriendlyMod
        AbsoluteFriendlyMod = tAbsoluteFriendlyMod

        'add the ability to modify troops based on the situation
        For cx = limX To limX2
            For cy = limY To limY2
                ' Custom rules run first and receive the hex's current value, so the friendly
                ' multiplier below also scales whatever a rule added.
                If ai.CustomCalls.HasCustumCalls Then
                    troops.Value(cx, cy) += ai.CustomCalls.CustomRuleWorld_ExtraTroopsOnHex(cx, cy, troops.Value(cx, cy))
                End If

                If owner.Value(cx, cy) = 1 Then
                    ' With the default FriendlyMod of 1.0 friendly troops stay as they are; a
                    ' value of 0.8 would turn 50 into 40.
                    troops.Value(cx, cy) = troops.Value(cx, cy) * FriendlyMod
                End If

                ' The clamp keeps the factor between 0.2 and 1: a front whose UnitCountRatio is
                ' 0.1 keeps 20% of its troops and one at 1.5 keeps all of them. Only friendly
                ' hexes carrying a front id above 0 are touched.
                If owner.Value(cx, cy) = 1 And ModifyForUnitRatio = True And frontline.Value(cx, cy) > 0 Then
                    'if we are planning for a front that does not have our units, penalize
                    troops.Value(cx, cy) = troops.Value(cx, cy) * Math.Max(0.2, Math.Min(1, frontList.Front(frontList.GetFrontNr(frontline.Value(cx, cy))).UnitCountRatio))
                End If

                If owner.Value(cx, cy) = 2 Then
                    Dim modifiedValue As Integer = troops.Value(cx, cy)

                    'increase enemy power where the enemy is strongly boosted
                    If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True And modifiedValue > 0 And AverageFrontModifier > 0 Then
                        ' value is the hex's boost above the enemy average, compared against
                        ' multiples of that average. Example with an average of 10: boost 110
                        ' gives 100 (at least 90), so troops double; boost 60 gives 50, so ×1.5;
                        ' boost 25 gives 15, below 30, so unchanged; boost 5 gives -5, so ×0.75.
                        value = ai.enemyBoostMatrix.Value(cx, cy) - AverageFrontModifier
                        ' Bands are tested from the largest multiple down, so the first one
                        ' reached decides.
                        If value >= AverageFrontModifier * 9 Then
                            'fortress - strong!
                            modifiedValue = modifiedValue * 2
                        ElseIf value >= AverageFrontModifier * 7 Then
                            'strong
                            modifiedValue = modifiedValue * 1.75
                        ElseIf value >= AverageFrontModifier * 5 Then
                            'medium - strong
                            modifiedValue = modifiedValue * 1.5
                        ElseIf value >= AverageFrontModifier * 3 Then
                            'medium
                            modifiedValue = modifiedValue * 1.25
                        ElseIf value >= 0 Then
                            'normal
                            value = value
                        ElseIf value <= 0 Then
                            ' Only negative values get here, since 0 and above were caught by the
                            ' previous test; enemy hexes boosted less than average lose a quarter.
                            modifiedValue = modifiedValue * 0.75
                        End If

                        ' modifiedValue is an Integer, so factors like 1.75 are rounded on
                        ' assignment: 10 × 1.75 = 17.5 becomes 18.
                        troops.Value(cx, cy) = modifiedValue
                    End If
                End If

                'offensive modifier of the enemy units on the hex
                If owner.Value(cx, cy) = 2 Then
                    Dim modifiedValue As Integer = 0
                    Dim count As Integer = 0
                    For j = 0 To ai.map.HexObj(cx, cy).UnitCounter
                        unr = ai.map.HexObj(cx, cy).UnitList(j)
                        If ai.game.HandyFunctionsObj.HasUnitlandSF(unr) = True Then
                            modifiedValue += UnitOffensiveModifier(unr)
                            count += 1
                        End If
                    Next j

                    If count > 0 And modifiedValue > 0 Then
                        modifiedValue = modifiedValue / count
                    End If
                End If

            Next cy
        Next cx

        'if limited, lower the troops at the borders of the area
        If Not (limX = 0 And limX2 = tai.map.MapWidth And limY = 0 And limY2 = tai.map.MapHeight) Then
            ' Runs only for a limited area. The tests use the area's borders, and each matching test
            ' divides again, so a hex with cx = limX and cy = limY + 1 keeps 1/4 then 1/2, i.e. 1/8.
            For cx = limX To limX2
                ' The three rings are tested independently, and a hex can match more than one
                ' because each test mixes the x and y borders.
                For cy = limY To limY2
                    ' Outermost ring of the rectangle: troops keep a quarter.
                    If cx = limX Or cy = limY Or cx = limX2 Or cy = limY2 Then
                        troops.Value(cx, cy) = troops.Value(cx, cy) / 4
                    End If
                    ' Second ring from the border: troops keep half of what they have at this
                    ' point.
                    If cx = limX + 1 Or cy = limY + 1 Or cx = limX2 - 1 Or cy = limY2 - 1 Then
                        troops.Value(cx, cy) = troops.Value(cx, cy) / 2
                    End If
                    ' Third ring: dividing by 1.5 keeps two thirds, so 30 becomes 20; hexes
                    ' further inside keep their full value.
                    If cx = limX + 2 Or cy = limY + 2 Or cx = limX2 - 2 Or cy = limY2 - 2 Then
                        troops.Value(cx, cy) = troops.Value(cx, cy) / 1.5
                    End If
                Next cy
            Next cx
        End If

        ' Built after the troop adjustments; only enemy movement and enemy targeting read it
        ' later.
        vp = ai.SetVPMatrix()

        'also setup supply matrices
        Call CellularAutomatonSetFriendlySupply()
        ' The route field is seeded from the active supply points only, without the extra list
        ' values, and then expanded with the route form of the expansion.
        Call CellularAutomatonSetFriendlySupplyRoute()
        ' Built last. It doesn't depend on the two friendly fields, but SetStartValues below needs
        ' all three.
        Call CellularAutomatonSetEnemySupply()

        ' Uses the freshly built friendlySupply and owner, so it must follow the supply calls; it
        ' keeps this first state for the whole simulation.
        friendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(Nothing, friendlySupply, owner, False, 2)

        ' Must run after troops and both supply matrices exist, because it sums troops and checks
        ' supply against VAR_SUPPLY_MAXIMUM_RANGE.
        Call SetStartValues()

        'set halfscore array empty
        For j = 0 To 99
            ' -999999 marks an unsaved round; GetScore only adds slots holding a larger value.
            halfScore(j) = -999999
        Next j

        ' The front restriction is stored after everything else, so the setup steps above ignore
        ' limitedFrontID and only the simulation steps respect it.
        limitedFrontMatrix = tlimitedFrontMatrix

        limitedFrontID = tlimitedFrontID

        If IsNothing(limitedFrontMatrix) Then
            ' With no matrix passed, the restriction matrix is a copy of the expanded front matrix
            ' as it was at setup, and it doesn't follow later changes to frontline.
            limitedFrontMatrix = frontline.Clone
        End If
    End Sub

    ''' <summary>
    ''' Leaves every field at its default; the caller must assign ai, the matrices and the limits
    ''' before any simulation method runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the state into a new AIWorld. The owner, frontline, troops, move, the three supply
    ''' matrices and limitedFrontMatrix are cloned. ai and vp are assigned, not cloned. The start
    ''' statistics, half scores, limits and front id are copied as values. frontList,
    ''' friendlyBottleneck, the encirclement data, FriendlyMod, run and the end statistics are not
    ''' assigned here.
    ''' </summary>
    Public Function Clone() As AIWorld

        Dim n As New AIWorld

        n.ai = ai

        ' A world made with the parameterless constructor may have no frontline yet; it is then
        ' taken from the AI's front matrix, and this also sets it on the source world, not only on
        ' the copy.
        If IsNothing(frontline) Then
            frontline = ai.frontMatrix.Clone
        End If

        n.owner = Me.owner.Clone
        n.frontline = Me.frontline.Clone
        n.troops = Me.troops.Clone
        n.move = Me.move.Clone
        n.friendlySupply = Me.friendlySupply.Clone
        n.friendlySupplyRoute = Me.friendlySupplyRoute.Clone
        n.enemySupply = Me.enemySupply.Clone

        n.startEnemyTroops = startEnemyTroops
        n.startFriendlyTroops = startFriendlyTroops
        n.startFriendlyHex = startFriendlyHex
        n.endFriendlyHex = endFriendlyHex
        n.startEnemyVP = startEnemyVP
        n.startFriendlyVP = startFriendlyVP
        ' vp is assigned, not cloned, so both worlds share one matrix.
        n.vp = vp

        ' Copies all 100 half-score slots, including the -999999 markers.
        Dim i As Integer = 0
        Do Until i > 99
            n.halfScore(i) = halfScore(i)
            i += 1
        Loop

        ' limitedFrontMatrix must exist on the source; the full constructor always sets it, the
        ' parameterless one leaves it unset.
        n.limitedFrontMatrix = limitedFrontMatrix.Clone
        n.limitedFrontID = limitedFrontID
        n.limX = Me.limX
        n.limX2 = Me.limX2
        n.limY = Me.limY
        n.limY2 = Me.limY2

        Clone = n
    End Function

    ''' <summary>
    ''' Stores the raw ratio score for round tround, which must lie in 0 to 99. Passing
    ''' halfscoreCalc True keeps GetScore from averaging in earlier half scores, and DoLog False
    ''' skips the log, so a saved value never contains other saved values.
    ''' </summary>
    Public Sub SetHalfScore(ByVal tround As Integer, ByVal tPlan As AIFrontList)
        'allows to set a halfscore for a simulation round
        halfScore(tround) = GetScore("", False, tPlan, True)
    End Sub

    ''' <summary>
    ''' Records the baseline for scoring. Victory points and troops are summed over the whole map,
    ''' while road hexes and troops in supply are counted only inside the limit rectangle. A hex's
    ''' victory value is its map VP plus the regime's AIVP layer 0, counted only when that sum is
    ''' positive. Always returns 0.
    ''' </summary>
    Public Function SetStartValues() As Integer

        'this sets the start values of the simulation
        'so we can compare the difference at the end with the score formula

        Dim enemyTroops As Integer
        Dim friendlyTroops As Integer
        Dim enemyVP As Integer
        Dim friendlyVP As Integer
        Dim friendlyHex As Integer = 0
        Dim enemyInSupply As Integer
        Dim lx As Integer
        Dim ly As Integer

        ' Sum of friendly troops inside the rectangle whose supply is within
        ' VAR_SUPPLY_MAXIMUM_RANGE; feeds InitialPercentageInSupply.
        Dim friendlyTroopsInSupply As Integer

        For lx = 0 To ai.map.MapWidth
            For ly = 0 To ai.map.MapHeight
                If owner.Value(lx, ly) = 1 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        friendlyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        friendlyTroops += troops.Value(lx, ly)
                    End If

                    ' Supply counts use the rectangle, but the percentage below divides by the
                    ' whole-map friendly total, so in a limited world only the troops inside the
                    ' area can raise it.
                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        ' friendlyHex counts friendly hexes inside the rectangle for which
                        ' HasHexRoad is true, one per hex.
                        If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(lx, ly, 0) = True Then
                            friendlyHex += 1
                        End If

                        ' A supply value equal to the maximum range still counts as in supply.
                        If friendlySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            friendlyTroopsInSupply += troops.Value(lx, ly)
                        End If
                    End If

                ElseIf owner.Value(lx, ly) = 2 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        enemyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        enemyTroops += troops.Value(lx, ly)
                    End If

                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        If enemySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            ' Adds the hex's troops even when they are 0 or below, while the
                            ' totals above only add positive values.
                            enemyInSupply += troops.Value(lx, ly)
                        End If
                    End If

                End If
            Next ly
        Next lx

        ' Math.Max(1, …) keeps the divisor above 0. Example: 300 of 400 friendly troops in supply
        ' gives 75, and with no friendly troops the result is 0.
        InitialPercentageInSupply = (friendlyTroopsInSupply * 100) / Math.Max(1, friendlyTroops)

        'ensure no value is 0
        If enemyTroops = 0 Then
            ' Floored to 1 so GetScore can divide by the start values; friendlyVP and
            ' friendlyTroops stay unfloored because they are only numerators there.
            enemyTroops = 1
        End If
        If enemyVP = 0 Then
            enemyVP = 1
        End If

        SetStartValues = 0

        startFriendlyHex = friendlyHex
        startFriendlyTroops = friendlyTroops
        startEnemyTroops = enemyTroops
        startFriendlyVP = friendlyVP
        startEnemyVP = enemyVP

        ' Computed after the flooring, so with no enemy troops the divisor is 1.
        startEnemyInSupply = (enemyInSupply * 100) / Math.Max(1, enemyTroops)

    End Function

    ''' <summary>
    ''' Same sums as SetStartValues, except that troops of both sides now count only inside the
    ''' limit rectangle while victory points still cover the whole map. Returns 0.
    ''' </summary>
    Public Function SetEndValues() As Integer
        'this sets the end values of the simulation
        'so we can compare the difference with the score formula
        Dim enemyTroops As Integer
        Dim friendlyTroops As Integer
        Dim enemyVP As Integer
        Dim friendlyVP As Integer
        Dim friendlyHex As Integer
        Dim enemyInSupply As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim friendlyTroopsInSupply As Integer

        For lx = 0 To ai.map.MapWidth
            For ly = 0 To ai.map.MapHeight
                If owner.Value(lx, ly) = 1 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        friendlyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    ' In a limited world these troop totals cover less ground than the whole-map
                    ' start totals.
                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        If troops.Value(lx, ly) > 0 Then
                            friendlyTroops += troops.Value(lx, ly)
                        End If
                        If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(lx, ly, 0) = True Then
                            friendlyHex += 1
                        End If

                        If friendlySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            friendlyTroopsInSupply += troops.Value(lx, ly)
                        End If

                    End If

                ElseIf owner.Value(lx, ly) = 2 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        enemyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        If troops.Value(lx, ly) > 0 Then
                            enemyTroops += troops.Value(lx, ly)
                        End If
                        If enemySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            enemyInSupply += troops.Value(lx, ly)
                        ElseIf troops.Value(lx, ly) > 0 Then
                            lx = lx

                        End If
                    End If
                End If
            Next ly
        Next lx

        ' Example: 150 of 200 friendly troops in supply gives 75; the division result is rounded
        ' when stored.
        endPercentageInSupply = friendlyTroopsInSupply * 100 / Math.Max(1, friendlyTroops)

        'ensure no value is 0
        If enemyTroops = 0 Then
            enemyTroops = 1
        End If
        If enemyVP = 0 Then
            enemyVP = 1
        End If

        SetEndValues = 0

        endFriendlyHex = friendlyHex
        endFriendlyTroops = friendlyTroops
        endEnemyTroops = enemyTroops
        endFriendlyVP = friendlyVP
        endEnemyVP = enemyVP
        ' A percentage of the floored enemy total, matching the start value's formula.
        endEnemyInSupply = enemyInSupply * 100 / Math.Max(1, enemyTroops)

    End Function

    ''' <summary>
    ''' Variant of SetEndValues for one front. Victory points count only on hexes where
    ''' useFrontMatrix equals useFrontID, and troops are totalled over the whole map as in
    ''' SetStartValues. friendlyVP is floored to 1 together with the enemy totals, so a front
    ''' without friendly victory hexes records 1.
    ''' </summary>
    Public Function SetEndValuesForSpecificFront(ByRef useFrontMatrix As AIMatrix, ByVal useFrontID As Integer) As Integer
        'this sets the end values of the simulation, counting victory points only for the given front
        Dim enemyTroops As Integer
        Dim friendlyTroops As Integer
        Dim enemyVP As Integer
        Dim friendlyVP As Integer
        Dim friendlyHex As Integer
        Dim enemyInSupply As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim friendlyTroopsInSupply As Integer

        For lx = 0 To ai.map.MapWidth
            For ly = 0 To ai.map.MapHeight
                If owner.Value(lx, ly) = 1 Then

                    ' Hexes outside the front still add troops, road hexes and supply counts; only
                    ' the victory points are filtered by front.
                    If useFrontMatrix.Value(lx, ly) = useFrontID Then
                        If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                            friendlyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                        End If
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        friendlyTroops += troops.Value(lx, ly)
                    End If
                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(lx, ly, 0) = True Then
                            friendlyHex += 1
                        End If

                        If friendlySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            friendlyTroopsInSupply += troops.Value(lx, ly)
                        End If

                    End If

                ElseIf owner.Value(lx, ly) = 2 Then

                    If useFrontMatrix.Value(lx, ly) = useFrontID Then
                        If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                            enemyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                        End If
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        enemyTroops += troops.Value(lx, ly)
                    End If
                    If lx >= limX And lx <= limX2 And ly >= limY And ly <= limY2 Then
                        If enemySupply.Value(lx, ly) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            enemyInSupply += troops.Value(lx, ly)
                        ElseIf troops.Value(lx, ly) > 0 Then
                            lx = lx

                        End If
                    End If
                End If
            Next ly
        Next lx

        endPercentageInSupply = friendlyTroopsInSupply * 100 / Math.Max(1, friendlyTroops)

        'ensure no value is 0
        If enemyTroops = 0 Then
            enemyTroops = 1
        End If
        If enemyVP = 0 Then
            enemyVP = 1
        End If
        ' Unlike the other two methods, the friendly victory total is floored here as well.
        If friendlyVP = 0 Then
            friendlyVP = 1
        End If

        SetEndValuesForSpecificFront = 0

        endFriendlyHex = friendlyHex
        endFriendlyTroops = friendlyTroops
        endEnemyTroops = enemyTroops
        endFriendlyVP = friendlyVP
        endEnemyVP = enemyVP
        endEnemyInSupply = enemyInSupply * 100 / Math.Max(1, enemyTroops)

    End Function

    ''' <summary>
    ''' Scores the present state against the start values: the change in the friendly-to-enemy troop
    ''' ratio and in the victory-point ratio, each times 100, added together. Example: troops
    ''' 200:100 at start and 180:60 now give (3.0 − 2.0) × 100 = 100; VP 10:20 and 12:18 give (0.667
    ''' − 0.5) × 100 ≈ 17; the score is 117. Totals are recounted over the whole map, ignoring the
    ''' limit rectangle.
    ''' </summary>
    Public Function GetScore(ByVal logFileName As String, ByVal DoLog As Boolean, ByVal plan As AIFrontList, ByVal halfscoreCalc As Boolean) As Integer
        'This returns a score. The higher the better the situation for the AI.

        Dim tScore As Integer = 0
        Dim tScore1 As Integer
        Dim tScore2 As Integer
        Dim enemyTroops As Integer
        Dim friendlyTroops As Integer
        Dim enemyVP As Integer
        Dim friendlyVP As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim counter As Integer
        Dim unitNr As Integer
        Dim i As Integer
        Dim j As Integer

        ' Whole-map recount of the current totals; the end statistics fields are not used.
        For lx = 0 To ai.map.MapWidth
            For ly = 0 To ai.map.MapHeight
                If owner.Value(lx, ly) = 1 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        friendlyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        friendlyTroops += troops.Value(lx, ly)
                    End If

                ElseIf owner.Value(lx, ly) = 2 Then
                    If ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly) > 0 Then
                        enemyVP += ai.map.HexObj(lx, ly).VP + ai.game.data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(lx, ly)
                    End If
                    If troops.Value(lx, ly) > 0 Then
                        enemyTroops += troops.Value(lx, ly)
                    End If
                End If
            Next ly
        Next lx

        'ensure no value is 0
        If enemyTroops = 0 Then
            enemyTroops = 1
        End If
        If enemyVP = 0 Then
            enemyVP = 1
        End If

        ' startEnemyTroops is at least 1 only after SetStartValues has run; / on two Integers
        ' yields a floating result.
        Dim startRatioTroops As Single = startFriendlyTroops / startEnemyTroops
        Dim endRatioTroops As Single = friendlyTroops / enemyTroops
        ' Storing the Single difference in an Integer rounds it, so a ratio change below 0.005
        ' scores 0.
        tScore1 = (endRatioTroops - startRatioTroops) * 100

        ' startFriendlyVP may be 0, which simply makes the starting ratio 0.
        Dim startRatioVP As Single = startFriendlyVP / startEnemyVP
        Dim endRatioVP As Single = friendlyVP / enemyVP
        tScore2 = (endRatioVP - startRatioVP) * 100
        tScore2 *= 1

        tScore = tScore1 + tScore2

        'add half scores
        'scores of -999999 indicate a round for which no score was saved
        If halfscoreCalc = False Then
            'get average score
            counter = 1
            ' counter starts at 1 for the current score. Example: current 117 with saved rounds 50
            ' and 80 gives (117 + 50 + 80) / 3 = 82.33, stored as 82.
            For j = 0 To 99
                If halfScore(j) > -999999 Then
                    counter += 1
                    tScore += halfScore(j)
                End If
            Next j
            ' With no saved rounds counter stays 1 and the score is unchanged.
            tScore = tScore / counter
        End If

        ' Logging clears the AI log and writes the totals, ratios, both partial scores, each saved
        ' round, the final score and then every front of plan with its type, stance, strength and
        ' unit names.
        If DoLog = True Then
            ai.ClearLog()
            ai.AddLog("StartFriendlyTroops = " + startFriendlyTroops.ToString)
            ai.AddLog("StartEnemyTroops = " + startEnemyTroops.ToString)
            ai.AddLog("EndFriendlyTroops = " + friendlyTroops.ToString)
            ai.AddLog("EndEnemyTroops = " + enemyTroops.ToString)
            ai.AddLog("Initial Ratio = " + startRatioTroops.ToString + ", End Ratio = " + endRatioTroops.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score1 = " + tScore1.ToString)
            ai.AddLog("")
            ai.AddLog("StartFriendlyVP = " + startFriendlyVP.ToString)
            ai.AddLog("StartEnemyVP = " + startEnemyVP.ToString)
            ai.AddLog("EndFriendlyVP = " + friendlyVP.ToString)
            ai.AddLog("EndEnemyVP = " + enemyVP.ToString)
            ai.AddLog("Initial Ratio = " + startRatioVP.ToString + ", End Ratio = " + endRatioVP.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score2 = " + tScore2.ToString)
            ai.AddLog("")
            If halfscoreCalc = False Then
                For j = 0 To 99
                    If halfScore(j) > -999999 Then
                        ai.AddLog("Round " + j.ToString + " score: " + halfScore(j).ToString)
                    End If
                Next j
            End If
            ai.AddLog("")
            ai.AddLog("Final Score = " + tScore.ToString)

            'log the fronts and units that they received
            ai.AddLog("")
            ai.AddLog("---------------------")
            ai.AddLog("FRONTS:")
            ai.AddLog("")
            For i = 0 To plan.Counter
                Dim t As String = ""
                ' FrontType 1 is labelled a frontline and 2 a reserve; stances are only printed
                ' for type 1, and reserves also show their target front and distance.
                If plan.Front(i).FrontType = 1 Then t = " , type: FRONTLINE"
                If plan.Front(i).FrontType = 2 Then t = " , type: RESERVE"
                If plan.Front(i).FrontType = 1 Then
                    t += vbNewLine
                    t += "STANCE: "
                    If plan.Front(i).StartStance = DC2Enumerations.FrontStance.Offensive Then t += "ATTACK"
                    If plan.Front(i).StartStance = DC2Enumerations.FrontStance.Defensive Then t += "HOLD"
                    If plan.Front(i).StartStance = 1 Then t += "RETREAT"
                End If
                t = t + ", AVG.STRENGTH: " + plan.Front(i).averagestrength.ToString
                If plan.Front(i).FrontType = 2 Then
                    t += vbNewLine
                    t = t + "TARGET-FRONT: " + plan.Front(i).targetfrontid.ToString
                    t = t + ", DISTANCE: " + plan.Front(i).distance.ToString
                End If


                ai.AddLog("FRONT " + plan.Front(i).FrontID.ToString + t)
                ai.AddLog("----------------------------------")

                ' Units are listed by the unit numbers held in the front's units list.
                For j = 0 To plan.Front(i).units.counter
                    unitNr = plan.Front(i).units.unr(j)
                    ai.AddLog(ai.game.data.UnitObj(unitNr).Name)
                Next j
                ai.AddLog("")
            Next i

            'write log
            ai.WriteLog("score=" + tScore.ToString + "_" + logFileName)
        End If

        GetScore = tScore
    End Function

    ''' <summary>
    ''' Always covers the whole map, independent of the limit rectangle, because the score loops run
    ''' over all hexes.
    ''' </summary>
    Public Sub SetOwner()
        owner = ai.SetOwnerMatrix(0, 0, ai.map.MapWidth, ai.map.MapHeight)
    End Sub

    ''' <summary>
    ''' Seeds and expands the friendly supply field. A limited world seeds only the border ring of
    ''' the rectangle, with values from the AI's global friendlySupplyMatrix, so supply enters the
    ''' area through its edges. An unlimited world seeds the current regime's active supply points
    ''' with 0, plus any extra value a string-list entry for this turn holds at the same
    ''' coordinates. Either way the field is then expanded over friendly hexes within the rectangle.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupply()
        Dim x As Integer
        Dim y As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim i As Integer
        Dim cList As CoordList
        Dim cid As Integer
        Dim sid As Integer
        Dim T As Integer
        Dim entryTurn As Integer
        Dim VP As Integer

        ' The first test only fails for negative limits, so with the constructor's limits the
        ' second test alone decides the mode.
        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            'create friendly supply matrix from the borders of the area - ONLY when the limit is on
            friendlySupply = New AIMatrix(ai)
            ' Hexes that are never seeded nor reached by the expansion keep 9999, which every
            ' threshold treats as out of supply.
            friendlySupply.SetAllValuesTo(9999)
            For lx = limX To limX2
                For ly = limY To limY2
                    If lx = limX Or lx = limX2 Or ly = limY Or ly = limY2 Then
                        friendlySupply.Value(lx, ly) = ai.friendlySupplyMatrix.Value(lx, ly)
                    End If
                Next ly
            Next lx
        Else
            friendlySupply = New AIMatrix(ai)
            friendlySupply.SetAllValuesTo(9999)
            ' Collects extra values by coordinate; they only matter where they coincide with an
            ' active supply point.
            cList = New CoordList

            'extra supply placed on the map for this turn
            T = 0
            ' Extra entries are read only when Product is 6. The list needs a Width of at least 7
            ' because column 7 holds the value, while columns 1 and 2 hold x and y.
            If ai.game.data.Product = 6 Then
                sid = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringListID("VR Basic Lib", 48, 0, 0))
                If sid > -1 Then
                    If Not ai.game.data.StringListObj(sid).Width < 7 Then
                        For i = 0 To ai.game.data.StringListObj(sid).Length
                            'these supply numbers are just used for the turn they are added
                            entryTurn = Val(ai.game.data.StringListObj(sid).Data(i, 0))
                            ' Column 0 is compared with the current Turn value; entries for other
                            ' values are skipped here and read by CellularAutomatonSetEnemySupply
                            ' instead.
                            If entryTurn = ai.game.data.Turn Then
                                x = Val(ai.game.data.StringListObj(sid).Data(i, 1))
                                y = Val(ai.game.data.StringListObj(sid).Data(i, 2))
                                VP = Val(ai.game.data.StringListObj(sid).Data(i, 7))
                                If VP > 0 Then
                                    If ai.game.data.RegimeObj(ai.game.data.Turn).AI = True Then
                                        ' When the current regime is AI-run the value is halved
                                        ' and rounded into the Integer, so 31 becomes 16.
                                        VP = VP / 2
                                    End If
                                    cList.AddCoord(x, y, 0, VP, 0)
                                End If
                            End If
                        Next i
                    End If
                End If
            End If

            ' Each regime has four supply-point slots, indexes 0 to 3; only active ones seed the
            ' field.
            For T = 0 To 3
                If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, T) = True Then
                    x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, T)
                    y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, T)

                    'ensure that supply points stay active during the simulation
                    friendlySupply.Value(x, y) = 0
                    ' FindSlot gives the first list entry at these coordinates or -1; a match
                    ' raises the source's starting value from 0 to the entry's value, for example
                    ' 16.
                    cid = cList.FindSlot(x, y, 0)
                    If cid > -1 Then
                        friendlySupply.Value(x, y) += cList.coord(cid).data1
                    End If

                End If
            Next T
        End If

        ' Expansion runs only through hexes with owner 1 inside the rectangle, using
        ' VAR_SUPPLY_FRIENDLY_MOVETYPE.
        friendlySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, Nothing, limX, limY, limX2, limY2)

    End Sub

    ''' <summary>
    ''' Same two seeding modes as the friendly supply field, without the extra string-list values;
    ''' the limited mode also copies its border from ai.friendlySupplyMatrix.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupplyRoute()
        Dim x As Integer
        Dim y As Integer
        Dim T As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            'create friendly supply route matrix from the borders of the area - ONLY when the limit is on
            friendlySupplyRoute = New AIMatrix(ai)
            friendlySupplyRoute.SetAllValuesTo(9999)
            For x = limX To limX2
                For y = limY To limY2
                    If x = limX Or x = limX2 Or y = limY Or y = limY2 Then
                        friendlySupplyRoute.Value(x, y) = ai.friendlySupplyMatrix.Value(x, y)
                    End If
                Next y
            Next x
        Else
            friendlySupplyRoute = New AIMatrix(ai)
            friendlySupplyRoute.SetAllValuesTo(9999)

            For T = 0 To 3
                If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, T) = True Then
                    x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, T)
                    y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, T)

                    friendlySupplyRoute.Value(x, y) = 0
                End If
            Next T
        End If

        ' The flag arguments select the route form of the expansion, and the rectangle is passed
        ' so the field stays inside it.
        friendlySupplyRoute.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, False, False, True, 0, False, 1.0F, 0, Nothing, limX, limY, limX2, limY2)
    End Sub

    ''' <summary>
    ''' Seeds the enemy field in the same two modes. A limited world copies the border ring from
    ''' ai.enemySupplyMatrix. An unlimited world seeds every regime that IsAlliedOrSelf rejects,
    ''' four slots each, plus extra values from string-list entries whose column 0 differs from the
    ''' current Turn. The expansion then runs over owner value 2.
    ''' </summary>
    Public Sub CellularAutomatonSetEnemySupply()
        Dim x As Integer
        Dim y As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim i As Integer
        Dim cList As CoordList
        Dim cid As Integer
        Dim r As Integer
        Dim sid As Integer
        Dim T As Integer
        Dim entryTurn As Integer
        Dim VP As Integer

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            'create enemy supply matrix from the borders of the area - ONLY when the limit is on
            enemySupply = New AIMatrix(ai)
            enemySupply.SetAllValuesTo(9999)
            For lx = limX To limX2
                For ly = limY To limY2
                    If lx = limX Or lx = limX2 Or ly = limY Or ly = limY2 Then
                        enemySupply.Value(lx, ly) = ai.enemySupplyMatrix.Value(lx, ly)
                    End If
                Next ly
            Next lx
        Else
            enemySupply = New AIMatrix(ai)
            enemySupply.SetAllValuesTo(9999)
            cList = New CoordList

            T = 0
            If ai.game.data.Product = 6 Then
                sid = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringListID("VR Basic Lib", 48, 0, 0))
                If sid > -1 Then
                    If Not ai.game.data.StringListObj(sid).Width < 7 Then
                        For i = 0 To ai.game.data.StringListObj(sid).Length
                            'extra supply placed by other regimes
                            entryTurn = Val(ai.game.data.StringListObj(sid).Data(i, 0))
                            ' Opposite filter from the friendly method: entries of every other
                            ' value are collected, and column 0 also selects the regime whose AI
                            ' flag halves the value.
                            If entryTurn <> ai.game.data.Turn Then
                                x = Val(ai.game.data.StringListObj(sid).Data(i, 1))
                                y = Val(ai.game.data.StringListObj(sid).Data(i, 2))
                                VP = Val(ai.game.data.StringListObj(sid).Data(i, 7))
                                If VP > 0 Then
                                    If ai.game.data.RegimeObj(entryTurn).AI = True Then
                                        VP = VP / 2
                                    End If
                                    cList.AddCoord(x, y, 0, VP, 0)
                                End If
                            End If
                        Next i
                    End If
                End If
            End If

            For r = 0 To ai.game.data.RegimeCounter
                ' Allies of the current regime, and the current regime itself, are skipped, so
                ' their supply points don't feed enemy supply.
                If Not ai.game.HandyFunctionsObj.IsAlliedOrSelf(r, ai.game.data.Turn, False) Then
                    For T = 0 To 3

                        If ai.VAR_SUPPLY_ACTIVE(r, T) = True Then
                            x = ai.VAR_SUPPLY_X(r, T)
                            y = ai.VAR_SUPPLY_Y(r, T)

                            'ensure that supply points stay active during the simulation
                            enemySupply.Value(x, y) = 0
                            cid = cList.FindSlot(x, y, 0)
                            If cid > -1 Then
                                enemySupply.Value(x, y) += cList.coord(cid).data1
                            End If
                        End If
                    Next T
                End If
            Next r
        End If


        ' Expands over owner value 2 inside the rectangle with VAR_SUPPLY_ENEMY_MOVETYPE.
        enemySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, owner, 2, Nothing, limX, limY, limX2, limY2)

    End Sub

    ''' <summary>
    ''' Runs right after the friendly step in each iteration, so enemy supply already reflects hexes
    ''' the friendly side took this turn when the enemy acts.
    ''' </summary>
    Public Sub CellularAutomatonEnemyNextTurn()
        Call CellularAutomatonSetEnemySupply()
    End Sub

    ''' <summary>
    ''' Runs after the enemy step, so both friendly fields reflect hexes lost this turn before the
    ''' pocket search reads friendlySupply.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyNextTurn()
        Call CellularAutomatonSetFriendlySupply()
        Call CellularAutomatonSetFriendlySupplyRoute()
    End Sub

    ''' <summary>
    ''' Order matters: the front widening comes first, the pocket search needs the friendly supply
    ''' just rebuilt, and the retreats read the encircleId and encircleSize that the search fills.
    ''' </summary>
    Public Sub CellularImprovementsDc4()
        'enlarge the fronts, find encirclements and retreat out of them
        Call IncreaseFrontAreaSize()
        Call EncirclementSizesFriendly()
        Call MagicRetreatsFriendly()
    End Sub

    ''' <summary>
    ''' Widens every front into nearby friendly hexes. The enemy area is turned into a distance
    ''' field. After subtracting 2, values above VAR_FRONTLINE_DEPTH become 0 and other positive
    ''' values become 1, leaving a band near the enemy. Example with depth 3: a value of 2 becomes 1
    ''' and a value of 5 becomes 0. Front ids then grow into this band for up to depth + 1 steps.
    ''' </summary>
    Public Sub IncreaseFrontAreaSize()
        Dim tmpmatrix As AIMatrix
        Dim x, y As Integer

        ' A clone, so owner keeps its values while the mask is built.
        tmpmatrix = owner.Clone
        'keep only the enemy areas
        tmpmatrix.SetAllValuesNotValueXTo(0, 2)

        'expand the distance from the enemy areas
        tmpmatrix.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        tmpmatrix.SetAllValuesSubtractWith(2)

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                ' Thresholds work on the shifted values; zero and negative values are left as they
                ' are and stay outside the mask.
                If tmpmatrix.Value(x, y) > ai.VAR_FRONTLINE_DEPTH Then
                    tmpmatrix.Value(x, y) = 0
                ElseIf tmpmatrix.Value(x, y) > 0 Then
                    tmpmatrix.Value(x, y) = 1
                End If
            Next y
        Next x

        'now we have a matrix that stores only an area near the borders that is our front
        Call frontline.ExpandValueForAnyRegimeWithinMask(tmpmatrix, ai.VAR_FRONTLINE_DEPTH + 1)

    End Sub

    ''' <summary>
    ''' Labels pockets. A mask of friendly hexes is built, and supplied hexes bordering unsupplied
    ''' ones are cut from it, so an id spreading from an unsupplied hex stops at the supply
    ''' boundary. Each unsupplied friendly hex without an id seeds a new id that expands inside the
    ''' mask, and the hexes of each id are then counted.
    ''' </summary>
    Public Sub EncirclementSizesFriendly()
        'creates number, 0 = no encirclements, number = encirclement Id
        encircleId = New AIMatrix(ai)

        Dim neighbour As Coordinate
        Dim cel As Integer
        Dim element As Integer
        Dim j As Integer
        Dim counter As Integer
        Dim xt As Integer
        Dim frontanddeeper As AIMatrix

        frontanddeeper = owner.Clone
        'remove enemy and unoccupied hexes
        frontanddeeper.SetAllValuesNotValueXTo(0, 1)
        'remove all supplied hexes next to unsupplied ones
        For cel = limX To limX2
            For element = limY To limY2
                ' Above 999 counts as unsupplied for the cut, and neighbours at 999 or below leave
                ' the mask; the seed test further down uses 999 or above, so a hex at exactly 999
                ' can be both cut and seeded.
                If friendlySupply.Value(cel, element) > 999 Then
                    For j = 1 To 6
                        ' This neighbour helper is called with directions 1 to 6, while
                        ' TempHexNeighbour elsewhere takes 0 to 5.
                        neighbour = ai.game.HandyFunctionsObj.HexNeighbour(cel, element, 0, j)
                        If neighbour.onmap = True Then
                            If friendlySupply.Value(neighbour.x, neighbour.y) <= 999 Then
                                frontanddeeper.Value(neighbour.x, neighbour.y) = 0
                            End If
                        End If
                    Next j
                End If
            Next element
        Next cel

        encircleSize = New SimpleList
        counter = 0

        'get unsupplied friendly hexes and give every connected area its own id
        Dim changed As Integer = 1
        ' Every qualifying hex has an id by the end of the first pass, either as a seed or through
        ' expansion, so the second pass finds nothing and ends the loop; with no pockets the loop
        ' runs once.
        Do While changed = 1
            changed = 0

            For cel = limX To limX2
                For element = limY To limY2
                    If friendlySupply.Value(cel, element) >= 999 And owner.Value(cel, element) = 1 Then
                        If encircleId.Value(cel, element) < 1 Then
                            counter += 1
                            ' Ids count up from 1 in scan order, x outer and y inner.
                            encircleId.Value(cel, element) = counter

                            ' Spreads the new id to connected hexes of the mask; hexes it reaches
                            ' are skipped as seeds later in the same pass.
                            encircleId.ExpandSpecificValueForSameRegimeWithinMask(counter, 99, frontanddeeper)
                            changed = 1
                            xt = xt
                        End If
                    End If
                Next element
            Next cel
        Loop
        'fill sizes
        For cel = limX To limX2
            For element = limY To limY2
                If encircleId.Value(cel, element) > 0 Then
                    ' Accumulates per id, one per hex, so Weight ends as the pocket's hex count
                    ' inside the rectangle.
                    encircleSize.AddWeight(encircleId.Value(cel, element), 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next element
        Next cel
    End Sub


    ''' <summary>
    ''' Lets troops in small pockets escape. A distance field from supplied friendly hexes outside
    ''' pockets decides which pocket hexes are close enough. Each such hex hands its whole stack to
    ''' the best supplied friendly hex within reach, and smaller pockets get more reach.
    ''' </summary>
    Public Sub MagicRetreatsFriendly()
        'moves troops out of small encirclements into nearby supplied friendly hexes
        Dim frontanddeeper As AIMatrix
        Dim cel, element As Integer
        Dim counter2 As Integer
        Dim sid As Integer
        Dim reach As Integer
        Dim Best As Integer
        Dim s As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim Distance As Integer
        Dim newMove As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim EncircleSizes As Integer

        ' Mask of supplied friendly hexes outside pockets. Pocket hexes are tested against reach on
        ' its expanded values.
        frontanddeeper = owner.Clone
        frontanddeeper.SetAllValuesNotValueXTo(0, 1)

        'remove encircled and unsupplied hexes
        For cel = 0 To ai.map.MapWidth
            For element = 0 To ai.map.MapHeight
                ' Pocket hexes and unsupplied hexes are zeroed, so the expansion measures distance
                ' from supplied, unencircled friendly territory.
                If encircleId.Value(cel, element) > 0 Or friendlySupply.Value(cel, element) >= 999 Then
                    frontanddeeper.Value(cel, element) = 0
                End If
            Next element
        Next cel
        frontanddeeper.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        ' Works pocket by pocket over the whole map; encircleSize has one entry per id from
        ' EncirclementSizesFriendly.
        For counter2 = 0 To encircleSize.Counter
            sid = encircleSize.Id(counter2)
            s = encircleSize.Weight(counter2)

            'the smaller the encirclement the further its troops can retreat
            EncircleSizes = 0
            ' Example: a pocket of 10 hexes gets reach 3 and one of 20 gets 2; above 25 hexes
            ' reach stays 0, so only distance 0 would pass.
            If s <= 4 Then
                EncircleSizes = 4
            ElseIf s <= 14 Then
                EncircleSizes = 3
            ElseIf s <= 25 Then
                EncircleSizes = 2
            End If

            reach = EncircleSizes

            For cel = 0 To ai.map.MapWidth
                For element = 0 To ai.map.MapHeight

                    ' Only troop-holding hexes of this pocket whose distance value is within reach
                    ' may evacuate.
                    If encircleId.Value(cel, element) = sid And frontanddeeper.Value(cel, element) <= reach And troops.Value(cel, element) > 0 Then
                        bestX = -1
                        Best = 999999

                        'search for best place
                        For tx = cel - (reach + 1) To cel + (reach + 1)
                            ' The square search box is one hex wider than reach on each side; the
                            ' Distance test then trims it to the hex range.
                            For ty = element - (reach + 1) To element + (reach + 1)
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight Then
                                    'can only move into supplied friendly hexes
                                    If friendlySupply.Value(tx, ty) < 999 And owner.Value(tx, ty) = 1 Then
                                        newMove = 0
                                        ' The last argument caps the distance search at reach.
                                        Distance = ai.game.HandyFunctionsObj.Distance(cel, element, 0, tx, ty, 0, reach)
                                        If Distance <= reach Then
                                            ' reach is fixed within a pocket, so only four classes
                                            ' rank targets. Same front with supply better than the
                                            ' 25% range scores 10*reach, same front otherwise
                                            ' 20*reach, and other fronts 100*reach or 200*reach. Ties
                                            ' keep the first hex found, scanning tx then ty.
                                            If frontline.Value(tx, ty) = frontline.Value(cel, element) Then
                                                ' Lower supply values are better, so a target below
                                                ' the 25% range scores half of one at or above it.
                                                If friendlySupply.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newMove = reach * 10
                                                Else
                                                    newMove = reach * 20
                                                End If
                                            Else
                                                If friendlySupply.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newMove = reach * 100
                                                Else
                                                    newMove = reach * 200
                                                End If

                                            End If
                                            ' Strict less-than keeps the first hex found among
                                            ' equal scores.
                                            If newMove < Best Then
                                                Best = newMove
                                                bestX = tx
                                                bestY = ty
                                            End If
                                        End If
                                    End If
                                End If
                            Next ty
                        Next tx

                        If bestX > -1 And Best < 999999 Then
                            ' The whole stack moves and the source hex is emptied.
                            troops.Value(bestX, bestY) = troops.Value(bestX, bestY) + troops.Value(cel, element)
                            troops.Value(cel, element) = 0
                        End If

                    End If

                Next element
            Next cel
        Next counter2
    End Sub

    ''' <summary>
    ''' Pulls the troop values on one distance band of each friendly front toward that front's
    ''' average. How hard it pulls depends on the unit weight the front has per band hex: units of
    ''' TempCategory 1 count 16 in supply or 6 out of it, other units 4 or 1. Only supplied friendly
    ''' hexes are changed.
    ''' </summary>
    Public Sub EqualizeFrontFriendly()

        'moves the troops of frontline hexes of the same front toward the average of that front

        Dim frontanddeeper As AIMatrix
        Dim FrontAvgStrengthTroops As SimpleList
        Dim FrontAvgTroops2 As SimpleList
        Dim cel, element, j As Integer
        Dim unr As Integer
        Dim Counter As Integer
        Dim foundWeight As Integer
        Dim divisor As Single

        frontanddeeper = owner.Clone
        frontanddeeper.SetAllValuesNotValueXTo(0, 2)
        ' Distance from the enemy area; the equalizing works on hexes where this value is 3.
        frontanddeeper.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        FrontAvgStrengthTroops = New SimpleList
        FrontAvgTroops2 = New SimpleList

        For cel = limX To limX2
            For element = limY To limY2

                If owner.Value(cel, element) = 1 Then
                    'weight the units per front
                    If ai.game.data.MapObj(0).HexObj(cel, element).UnitCounter > -1 Then
                        For j = 0 To ai.game.data.MapObj(0).HexObj(cel, element).UnitCounter
                            unr = ai.game.data.MapObj(0).HexObj(cel, element).UnitList(j)
                            If ai.game.data.UnitObj(unr).TempCategory = 1 Then
                                If friendlySupply.Value(cel, element) < 999 Then
                                    ' Accumulates per front id, so the weight covers all units on
                                    ' the front's friendly hexes, including hexes outside the
                                    ' band.
                                    FrontAvgTroops2.AddWeight(frontline.Value(cel, element), 16, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    FrontAvgTroops2.AddWeight(frontline.Value(cel, element), 6, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Else
                                If friendlySupply.Value(cel, element) < 999 Then
                                    FrontAvgTroops2.AddWeight(frontline.Value(cel, element), 4, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    FrontAvgTroops2.AddWeight(frontline.Value(cel, element), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        Next j
                    End If

                    'frontline hexes at distance 3 from the enemy with troops
                    If frontline.Value(cel, element) > 0 AndAlso frontanddeeper.Value(cel, element) = 3 AndAlso troops.Value(cel, element) > 0 Then

                        Counter = FrontAvgStrengthTroops.FindNr(frontline.Value(cel, element), -1, -1, -1, -1, -1)
                        If Counter = -1 Then
                            ' A new front gets an entry with zero weight and sums, then is looked
                            ' up again to get its index.
                            Call FrontAvgStrengthTroops.Add(frontline.Value(cel, element), 0, 0, 0, 0, 0, 0, True, False)
                            Counter = FrontAvgStrengthTroops.FindNr(frontline.Value(cel, element), -1, -1, -1, -1, -1)
                        End If
                        ' Weight counts the band hexes holding troops and Data1 sums their troops.
                        FrontAvgStrengthTroops.Weight(Counter) = FrontAvgStrengthTroops.Weight(Counter) + 1
                        FrontAvgStrengthTroops.Data1(Counter) = FrontAvgStrengthTroops.Data1(Counter) + troops.Value(cel, element)
                    End If
                End If
            Next element
        Next cel

        'build average
        For Counter = 0 To FrontAvgStrengthTroops.Counter
            If FrontAvgStrengthTroops.Weight(Counter) > 0 Then
                divisor = 1
                foundWeight = FrontAvgTroops2.FindWeight(FrontAvgStrengthTroops.Id(Counter), -1, -1, -1, -1, -1)
                If foundWeight > 0 Then
                    ' Unit weight per band hex, in units of 16. Example: weight 96 over 4 band
                    ' hexes gives 1.5, the cap; (1.5 − 0.33) / 1.5 = 0.78, so 78% of each hex's
                    ' value is replaced by the average. A front with no unit weight keeps the
                    ' divisor 1 and gets roughly 45%.
                    divisor = foundWeight / 16 / FrontAvgStrengthTroops.Weight(Counter)
                End If
                ' With this cap the largest result is 0.78, so the later cap of 1 is never reached
                ' for friendly fronts.
                If divisor > 1.5 Then
                    divisor = 1.5
                End If

                ' Fronts at 0.33 or below get 0% and keep their troops as they are.
                If divisor > 0.33 Then
                    divisor = divisor - 0.33F
                    divisor = divisor / 1.5F
                    If divisor > 1 Then
                        divisor = 1
                    End If

                    'avg troops
                    FrontAvgStrengthTroops.Data2(Counter) = Math.Ceiling(FrontAvgStrengthTroops.Data1(Counter) / FrontAvgStrengthTroops.Weight(Counter))

                    'equalization in %
                    FrontAvgStrengthTroops.Data3(Counter) = divisor * 100
                Else
                    FrontAvgStrengthTroops.Data3(Counter) = 0
                End If
            End If
        Next Counter

        For cel = limX To limX2
            For element = limY To limY2

                If friendlySupply.Value(cel, element) < 999 And owner.Value(cel, element) = 1 Then

                    If frontline.Value(cel, element) > 0 Then
                        If frontanddeeper.Value(cel, element) = 3 And troops.Value(cel, element) > 0 Then
                            Counter = FrontAvgStrengthTroops.FindNr(frontline.Value(cel, element), -1, -1, -1, -1, -1)
                            ' Worked example: 100 troops, average 40, equalization 78%: CInt(100 ×
                            ' 22 / 100) + CInt(40 × 78 / 100) = 22 + 31 = 53.
                            If Counter > -1 AndAlso FrontAvgStrengthTroops.Weight(Counter) > 0 Then
                                'move the troops toward the average by the equalization percentage
                                troops.Value(cel, element) = CInt(troops.Value(cel, element) * (100 - FrontAvgStrengthTroops.Data3(Counter)) / 100) + CInt(FrontAvgStrengthTroops.Data2(Counter) * FrontAvgStrengthTroops.Data3(Counter) / 100)
                            End If

                        End If
                    End If
                End If
            Next element
        Next cel
    End Sub

    ''' <summary>
    ''' Enemy version of the equalizing. The band is distance 2 from friendly territory, and fronts
    ''' are identified through a copy of frontline expanded 4 steps into enemy hexes. The divisor
    ''' cap is 2. Negative troop values inside the rectangle are reset to 0 first.
    ''' </summary>
    Public Sub EqualizeFrontEnemy()

        'moves the troops of enemy frontline hexes of the same front toward the average of that front
        Dim frontanddeeper As AIMatrix
        Dim frontExpanded As AIMatrix
        Dim FrontAvgStrengthTroops As SimpleList
        Dim FrontAvgTroops2 As SimpleList
        Dim sf, cel, element, j As Integer
        Dim unr As Integer
        Dim Counter As Integer
        Dim divisor As Single
        Dim posintemp As Integer

        frontanddeeper = owner.Clone
        frontanddeeper.SetAllValuesNotValueXTo(0, 1)
        frontanddeeper.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        frontExpanded = frontline.Clone
        ' The constructor removes front ids from enemy hexes, so an expanded copy is what carries
        ' each front's id into the enemy hexes facing it.
        frontExpanded.ExpandValueForAnyRegime(4, -1, False)

        FrontAvgStrengthTroops = New SimpleList
        FrontAvgTroops2 = New SimpleList

        For cel = limX To limX2
            For element = limY To limY2

                'no negative troops
                If troops.Value(cel, element) < 0 Then
                    ' Losses elsewhere can push troop values below 0; they are clamped here before
                    ' any averaging.
                    troops.Value(cel, element) = 0
                End If

                ' Only enemy hexes that received an expanded front id take part.
                If owner.Value(cel, element) = 2 AndAlso frontExpanded.Value(cel, element) > 0 Then

                    'weight the units per front
                    For j = 0 To DrawMod.TGame.Data.MapObj(0).HexObj(cel, element).UnitCounter
                        unr = DrawMod.TGame.Data.MapObj(0).HexObj(cel, element).UnitList(j)
                        If ai.game.data.UnitObj(unr).TempCategory = 1 Then
                            If enemySupply.Value(cel, element) < 999 Then
                                FrontAvgTroops2.AddWeight(frontExpanded.Value(cel, element), 16, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                FrontAvgTroops2.AddWeight(frontExpanded.Value(cel, element), 6, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Else
                            If enemySupply.Value(cel, element) < 999 Then
                                FrontAvgTroops2.AddWeight(frontExpanded.Value(cel, element), 4, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                FrontAvgTroops2.AddWeight(frontExpanded.Value(cel, element), 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next j

                    ' The averaged band is enemy hexes at distance value 2 that hold troops.
                    If frontanddeeper.Value(cel, element) = 2 AndAlso troops.Value(cel, element) > 0 Then

                        sf = FrontAvgStrengthTroops.FindNr(frontExpanded.Value(cel, element), -1, -1, -1, -1, -1)
                        If sf = -1 Then
                            Call FrontAvgStrengthTroops.Add(frontExpanded.Value(cel, element), 0, 0, 0, 0, 0, 0, True, False)
                            sf = FrontAvgStrengthTroops.FindNr(frontExpanded.Value(cel, element), -1, -1, -1, -1, -1)
                        End If
                        FrontAvgStrengthTroops.Weight(sf) = FrontAvgStrengthTroops.Weight(sf) + 1
                        FrontAvgStrengthTroops.Data1(sf) = FrontAvgStrengthTroops.Data1(sf) + troops.Value(cel, element)

                    End If

                End If

            Next element
        Next cel

        'build average
        For Counter = 0 To FrontAvgStrengthTroops.Counter
            If FrontAvgStrengthTroops.Weight(Counter) > 0 Then
                divisor = 1
                posintemp = FrontAvgTroops2.FindWeight(FrontAvgStrengthTroops.Id(Counter), -1, -1, -1, -1, -1)
                If posintemp > 0 Then
                    divisor = posintemp / 16 / FrontAvgStrengthTroops.Weight(Counter)
                End If
                ' With this cap, (2 − 0.33) / 1.5 = 1.11, which the next cap reduces to 1, so a
                ' well-stocked enemy front is set fully to its band average.
                If divisor > 2 Then
                    divisor = 2
                End If

                If divisor > 0.33 Then
                    divisor = divisor - 0.33F
                    divisor = divisor / 1.5F
                    If divisor > 1 Then
                        divisor = 1
                    End If

                    'avg troops
                    FrontAvgStrengthTroops.Data2(Counter) = Math.Ceiling(FrontAvgStrengthTroops.Data1(Counter) / FrontAvgStrengthTroops.Weight(Counter))

                    'equalization in %
                    FrontAvgStrengthTroops.Data3(Counter) = divisor * 100
                Else
                    FrontAvgStrengthTroops.Data3(Counter) = 0
                End If
            End If
        Next Counter

        For cel = limX To limX2
            For element = limY To limY2

                If enemySupply.Value(cel, element) < 999 And owner.Value(cel, element) = 2 Then

                    If frontExpanded.Value(cel, element) > 0 Then
                        If frontanddeeper.Value(cel, element) = 2 And troops.Value(cel, element) > 0 Then
                            posintemp = FrontAvgStrengthTroops.FindNr(frontExpanded.Value(cel, element), -1, -1, -1, -1, -1)
                            If posintemp > -1 AndAlso FrontAvgStrengthTroops.Weight(posintemp) > 0 Then
                                ' Same blend as the friendly version: the current value's share
                                ' (100 − percentage) plus the average's share, each rounded.
                                troops.Value(cel, element) = CInt(troops.Value(cel, element) * (100 - FrontAvgStrengthTroops.Data3(posintemp)) / 100) + CInt(FrontAvgStrengthTroops.Data2(posintemp) * FrontAvgStrengthTroops.Data3(posintemp) / 100)
                            End If

                        End If
                    End If
                End If

            Next element
        Next cel

    End Sub

    ''' <summary>
    ''' Runs the enemy turn. In modes 0 and 1 it alternates spread-outs with two attacks. The
    ''' callNumber argument, 1 to 6, unlocks river crossings: minor rivers from 2, medium from 4,
    ''' major from 6, so rivers named xl are never crossed here. Both modes end by pulling rear
    ''' enemy troops toward the front, and any other mode does nothing.
    ''' </summary>
    Public Sub CellularAutomatonEnemyForces()
        ' simulates actions of enemy forces

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= 1 Then
            ' Range 1 means each stack looks one hex around itself.
            CellularAutomatonEnemySpreadOut(1, False, 1)
            'the enemy hunts down isolated troops
            CellularAutomatonEnemyAttack(0.1)

            CellularAutomatonEnemySpreadOut(1, True, 2)

            CellularAutomatonEnemySpreadOut(1, False, 3)
            'the attack gets weaker with every run
            If run = 1 Then
                ' Losses on both sides of the second attack are scaled by these factors; from run
                ' 5 on it falls as 1 / (run + 1), for example 1/6 ≈ 0.17 in run 5.
                CellularAutomatonEnemyAttack(0.35)
            ElseIf run = 2 Then
                CellularAutomatonEnemyAttack(0.3)
            ElseIf run = 3 Then
                CellularAutomatonEnemyAttack(0.25)
            ElseIf run = 4 Then
                CellularAutomatonEnemyAttack(0.2)
            Else
                CellularAutomatonEnemyAttack(1 / (run + 1))
            End If

            ' In mode 0 the roads-only spread with callNumber 4 runs only in the first two runs;
            ' mode 1 runs it every time.
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
                If run <= 2 Then
                    CellularAutomatonEnemySpreadOut(1, True, 4)
                End If
            Else
                CellularAutomatonEnemySpreadOut(1, True, 4)
            End If

            CellularAutomatonEnemySpreadOut(1, True, 5)

            CellularAutomatonEnemySpreadOut(1, False, 6)

        End If

        'move enemy units towards the front
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
            ' Range 8 and minimum distance 3: enemy stacks more than 3 distance steps from
            ' friendly territory move up to 8 hexes toward it.
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If


    End Sub

    ''' <summary>
    ''' Advances the world by the given number of turns. Each turn the friendly forces act, enemy
    ''' supply is rebuilt and the enemy acts. Then friendly supply is rebuilt, fronts widen, pockets
    ''' are handled and the per-front stats are stored. run keeps counting across calls, while the
    ''' friendly step receives i, which restarts at 1 in each call.
    ''' </summary>
    Public Sub CellularAutomatonStartXIterations(ByVal iterations As Integer)

        Dim i As Integer

        For i = 1 To iterations

            ' run is 1 only in the first turn of the first call, so every rule keyed to run = 1
            ' applies there alone, even when the method is called again.
            run += 1

            If run > 1 Then
                ' From the second turn on, front ids spread two more steps and are then removed
                ' again from enemy-owned hexes.
                frontline.ExpandUniquesValuesForSameRegime(2, -1, -1)
                frontline.RemoveValuesByMask(owner, 2, -1)
            End If

            ' The first friendly step sees iteration 1, which deepens attacks and allows
            ' fall-backs; see CellularAutomatonFriendlyForces.
            CellularAutomatonFriendlyForces(frontList, i)

            ' Original front power is measured after the first friendly step, so that step's gains
            ' and losses are already part of the baseline for later percentages.
            If run = 1 Then
                'stores the original power of the fronts
                Call CellularAutomatonSetStatsInitial()
            End If

            CellularAutomatonEnemyNextTurn()
            CellularAutomatonEnemyForces()
            CellularAutomatonFriendlyNextTurn()
            CellularImprovementsDc4()

            ' Stats come last, after the pocket retreats, because they read the troops and
            ' friendlySupply those steps leave.
            Call CellularAutomatonSetStats()
        Next i

    End Sub

    ''' <summary>
    ''' Stores per-front results of the finished turn: power left, the share of it out of supply,
    ''' the share of front hexes still held, and a power percentage adjusted by retreat scores.
    ''' Friendly hexes that lost their front id get it back from the AI's front matrix first. Each
    ''' front's hexes are searched only inside its bounding box, cut to the limit rectangle.
    ''' </summary>
    Public Sub CellularAutomatonSetStats()
        'stores for every front how much power it kept, how much of it is out of supply and how many hexes it still holds
        Dim frontBoxes As SimpleList
        Dim front As AIFront
        Dim c, outOfSupplyPower, percentage, power, x, y, ownHexes, frontHexes, retreatLow, retreatMid, retreatCount, retreatSum, boxNr, minX, maxX, minY, maxY As Integer

        'friendly hexes without frontline get the one of the original front matrix
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                ' Restores ids only on friendly hexes whose simulated id dropped below 1 while the
                ' AI's matrix still has one.
                If owner.Value(x, y) = 1 AndAlso (ai.frontMatrix.Value(x, y) > 0 And frontline.Value(x, y) < 1) Then
                    frontline.Value(x, y) = ai.frontMatrix.Value(x, y)
                End If
            Next y
        Next x

        'get the area of every front
        frontBoxes = New SimpleList
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then
                    boxNr = frontBoxes.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                    If boxNr = -1 Then
                        ' A new box starts at the hex itself: Data1 and Data2 hold the minimum x
                        ' and y, Data3 and Data4 the maximum.
                        frontBoxes.Add(frontline.Value(x, y), 1, x, y, x, y, 0, True, False)
                    Else
                        If frontBoxes.Data1(boxNr) > x Then
                            frontBoxes.Data1(boxNr) = x
                        End If
                        If frontBoxes.Data3(boxNr) < x Then
                            frontBoxes.Data3(boxNr) = x
                        End If
                        If frontBoxes.Data2(boxNr) > y Then
                            frontBoxes.Data2(boxNr) = y
                        End If
                        If frontBoxes.Data4(boxNr) < y Then
                            frontBoxes.Data4(boxNr) = y
                        End If
                    End If
                End If
            Next y
        Next x

        For c = 0 To frontList.Counter
            front = frontList.Front(c)
            front.tempPowerLeftAfterIteration = 0
            If front.FrontID = 243 Then
                percentage = percentage
            End If
            frontHexes = 0
            ownHexes = 0
            retreatSum = 0
            retreatCount = 0
            retreatLow = 0
            retreatMid = 0
            power = 0
            outOfSupplyPower = 0
            ' Only frontline fronts (FrontType 1) collect values; other fronts keep power 0 and
            ' still get their full-run percentage recomputed.
            If front.FrontType = 1 Then
                minX = 0
                maxX = ai.map.MapWidth
                minY = 0
                maxY = ai.map.MapHeight
                ' A front with no hex carrying its id has no box and keeps zero power.
                boxNr = frontBoxes.FindNr(front.FrontID, -1, -1, -1, -1, -1)
                If boxNr > -1 Then
                    minX = frontBoxes.Data1(boxNr)
                    maxX = frontBoxes.Data3(boxNr)
                    minY = frontBoxes.Data2(boxNr)
                    maxY = frontBoxes.Data4(boxNr)
                    For x = minX To maxX
                        If x >= limX And x <= limX2 Then
                            For y = minY To maxY
                                If y >= limY And y <= limY2 Then
                                    If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 Then
                                        power += troops.Value(x, y)
                                        front.tempPowerLeftAfterIteration += troops.Value(x, y)
                                        ' Two supply bands: beyond the midpoint of the maximum and
                                        ' 25% ranges the whole stack counts as out of supply, and
                                        ' beyond the midpoint of the 50% and 25% ranges a third of
                                        ' it does. Example with maximum 20, 25% 12 and 50% 8:
                                        ' supply 17 or more counts fully, 11 to 16 a third, 10 or
                                        ' less not at all. Only hexes still held by the current
                                        ' regime count.
                                        If friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                            If ai.game.data.MapObj(0).HexObj(x, y).Regime = ai.game.data.Turn Then
                                                outOfSupplyPower += troops.Value(x, y)
                                            End If
                                        ElseIf friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                            If ai.game.data.MapObj(0).HexObj(x, y).Regime = ai.game.data.Turn Then
                                                outOfSupplyPower += CInt(troops.Value(x, y) / 3)
                                            End If
                                        End If
                                    End If
                                    ' Retreat values come from VAR_MATRIX_RETREAT on the front's
                                    ' original hexes that hold troops or are marked in
                                    ' frontlinesMatrix: 1 to 25 count as low, and every other
                                    ' value up to 50, including 0 and below, counts as mid.
                                    If ai.frontMatrix.Value(x, y) = front.FrontID And (troops.Value(x, y) > 0 Or ai.frontlinesMatrix.Value(x, y) = 1) Then
                                        If ai.VAR_MATRIX_RETREAT.Value(x, y) <= 25 And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                            retreatLow += 1
                                        ElseIf ai.VAR_MATRIX_RETREAT.Value(x, y) <= 50 Then
                                            retreatMid += 1
                                        End If
                                    End If
                                    ' Only positive retreat values enter the sum and count.
                                    If ai.frontMatrix.Value(x, y) = front.FrontID And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                        retreatCount += 1
                                        retreatSum += ai.VAR_MATRIX_RETREAT.Value(x, y)
                                    End If
                                    If ai.frontMatrix.Value(x, y) = front.FrontID And ai.game.data.MapObj(0).HexObj(x, y).Regime = ai.game.data.Turn Then
                                        ' A held original front hex counts 1 plus its VP, so
                                        ' victory hexes weigh more; ownHexes uses the same
                                        ' weighting for hexes still on the simulated front.
                                        frontHexes += 1
                                        frontHexes += ai.game.data.MapObj(0).HexObj(x, y).VP
                                    End If
                                    If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 And ai.game.data.MapObj(0).HexObj(x, y).Regime = ai.game.data.Turn Then
                                        ownHexes += 1
                                        ownHexes += ai.game.data.MapObj(0).HexObj(x, y).VP
                                    End If
                                End If
                            Next y
                        End If
                    Next x
                End If
            End If
            If front.FrontID = 13 Then
                power = power
            End If
            If outOfSupplyPower > 0 Then
                ' Share of power out of supply in whole percent; for example 60 of 240 gives 25.
                percentage = (outOfSupplyPower * 100) / power
            Else
                percentage = 0
            End If
            If ai.game.data.Turn = 4 And front.FrontID = 2 Then
                percentage = percentage
            End If
            ' Turns in which the front kept no more than a tenth of its original power are left
            ' out of the supply averages.
            If power > front.tempOrigAutomatonPower * 0.1 Then
                ' Running mean over the counted turns: an average of 20 over 3 turns plus a new 60
                ' gives (60 + 60) / 4 = 30.
                front.StatAvgPercentageOutOfSupply = (front.StatAvgPercentageOutOfSupply * front.StatIterationCount + percentage) / (front.StatIterationCount + 1)
                front.StatLastPercentageOutOfSupply = percentage
                front.StatIterationCount += 1
            End If
            If frontHexes > 0 Then
                ' Rounded up: 7 of 9 weighted hexes gives 78.
                front.statsHexLeftPercentage = Math.Ceiling((100 * ownHexes) / frontHexes)
            End If
            If run = 1 Then
                ' Adding 1 on both sides keeps the divisor above 0 for a front with no original
                ' power; the result is capped at 100.
                front.statLastPowerPercentageRun1 = ((power + 1) * 100) / (front.tempOrigAutomatonPower + 1)
                If front.statLastPowerPercentageRun1 > 100 Then
                    front.statLastPowerPercentageRun1 = 100
                End If
            End If
            If retreatCount > 0 Then
                ' The mean retreat value is blended half and half with the front's
                ' retreatAverageScore, then divided by the square root of the low count and by the
                ' fourth root of the mid count above 3.
                retreatSum = retreatSum / retreatCount
                retreatSum = (retreatSum + front.retreatAverageScore) / 2
                If retreatLow > 0 Then
                    retreatSum = retreatSum / Math.Sqrt(retreatLow)
                End If
                If retreatMid > 3 Then
                    retreatSum = retreatSum / Math.Sqrt(Math.Sqrt(retreatMid - 3))
                End If
                ' And binds tighter than Or: the boost applies in run 1 when the sum is at least
                ' 100, or in later runs when it lies between 0 and 100. Example in run 2: sum 50,
                ' power 400, original 800 gives 400 + 100 = 500, then times 100 / 50 = 1000.
                If retreatSum >= 100 And run = 1 Or retreatSum > 0 And retreatSum < 100 And run > 1 Then
                    power += CInt(front.tempOrigAutomatonPower / 8)
                    power = power * (100 / retreatSum)
                End If
            End If
            ' Continuing the example, (1001 × 100) / 801 is above 100 and is capped to 100.
            front.StatLastPowerPercentageFullRun = ((power + 1) * 100) / (front.tempOrigAutomatonPower + 1)
            If front.StatLastPowerPercentageFullRun > 100 Then
                front.StatLastPowerPercentageFullRun = 100
            End If
        Next c
    End Sub

    ''' <summary>
    ''' Stores each frontline front's troop total on friendly hexes carrying its id, over the whole
    ''' map, as tempOrigAutomatonPower; CellularAutomatonSetStats measures later turns against it.
    ''' </summary>
    Public Sub CellularAutomatonSetStatsInitial()
        'stores the original power of every front
        Dim i As Integer
        Dim frontPower As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim currentFront As AIFront
        Dim lowSupplyPower As Integer

        For i = 0 To frontList.Counter
            currentFront = frontList.Front(i)
            frontPower = 0
            lowSupplyPower = 0
            If currentFront.FrontType = 1 Then
                For hexX = 0 To ai.map.MapWidth
                    For hexY = 0 To ai.map.MapHeight
                        If frontline.Value(hexX, hexY) = currentFront.FrontID And owner.Value(hexX, hexY) = 1 Then
                            frontPower += troops.Value(hexX, hexY)


                            If friendlySupply.Value(hexX, hexY) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.data.MapObj(0).HexObj(hexX, hexY).Regime = ai.game.data.Turn Then
                                    lowSupplyPower += troops.Value(hexX, hexY)
                                End If
                            ElseIf friendlySupply.Value(hexX, hexY) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.data.MapObj(0).HexObj(hexX, hexY).Regime = ai.game.data.Turn Then
                                    lowSupplyPower += CInt(troops.Value(hexX, hexY) / 3)
                                End If
                            End If
                        End If
                    Next hexY
                Next hexX
            End If
            ' Fronts of other types get 0.
            currentFront.tempOrigAutomatonPower = frontPower
        Next i
    End Sub


    ''' <summary>
    ''' Runs the friendly turn. Rear troops first move toward the front. Then comes either a
    ''' detailed pass per front, with spread-outs and attacks shaped by stance, or a simple one: a
    ''' global spread-out, a short attack per front and a wide final spread-out. The detailed pass
    ''' needs ProdBonus of at least 250 with width + height at most 400, at least 100 with at most
    ''' 200, or at least 0 with at most 120. For example, ProdBonus 120 with a total of 180
    ''' qualifies, while 300 doesn't.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyForces(ByVal frontList As AIFrontList, ByVal iteration As Integer)
        'simulates friendly forces
        'loop via front list for units and frontarea
        Dim i As Integer
        Dim fronting As AIFront
        Dim dist As Integer
        Dim tempcounter As Integer

        If iteration = 1 Then
            ' Range 10 and minimum distance 3 in every iteration.
            CellularAutomatonMoveTowardsFront(10, 3)
        Else
            CellularAutomatonMoveTowardsFront(10, 3)
        End If

        'the detailed simulation is only done on smaller maps
        If ai.game.data.RegimeObj(ai.game.data.Turn).ProdBonus >= 250 And ((troops.Width + troops.Height) <= 400) _
         Or ai.game.data.RegimeObj(ai.game.data.Turn).ProdBonus >= 100 And ((troops.Width + troops.Height) <= 200) _
         Or ai.game.data.RegimeObj(ai.game.data.Turn).ProdBonus >= 0 And ((troops.Width + troops.Height) <= 120) Then

            For i = 0 To frontList.Counter
                fronting = frontList.Front(i)

                ' Each front spreads once over any terrain and once along roads, both with
                ' callNumber 1, so unbridged rivers named minor, medium, major or xl can't be
                ' crossed in these two calls.
                CellularAutomatonSpreadOut(fronting, 1, False, 1)
                CellularAutomatonSpreadOut(fronting, 1, True, 1)
            Next i

            For i = 0 To frontList.Counter
                fronting = frontList.Front(i)

                If i = 11 Then
                    fronting.FrontID = fronting.FrontID
                End If


                If fronting.FrontType = 1 Then
                    ' Depth by stance: defensive 3, offensive with OrigAverageStrength of 3.5 or
                    ' more 5, other offensive 4, any other stance 2, plus 1 in the first
                    ' iteration.
                    dist = 4
                    If fronting.Stance = DC2Enumerations.FrontStance.Defensive Then
                        dist = 3
                    ElseIf fronting.Stance = DC2Enumerations.FrontStance.Offensive And fronting.OrigAverageStrength >= 3.5 Then
                        dist = 5
                    ElseIf fronting.Stance = DC2Enumerations.FrontStance.Offensive Then
                        dist = 4
                    Else
                        dist = 2
                    End If
                    'the first iteration goes one step deeper
                    If iteration = 1 Then
                        dist += 1
                    End If

                    ' Offensive fronts attack for ceil(dist / 2) passes, at least 1, then spread
                    ' at depths 3 up to dist, alternating all-terrain and roads-only with the
                    ' depth as callNumber. Example: a strong offensive front in iteration 1 has
                    ' dist 6, so 3 attack passes and spread-outs at 3, 4, 5 and 6.
                    If fronting.Stance = DC2Enumerations.FrontStance.Offensive Then 'attacking front

                        ' Fronts with ids of 1000000 or more don't attack in the first run.
                        If fronting.FrontID < 1000000 Or run > 1 Then
                            CellularAutomatonAttack(fronting, Math.Max(1, Math.Ceiling(dist / 2)))
                        End If
                        If dist >= 3 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 3)
                        End If

                        If dist >= 4 Then
                            CellularAutomatonSpreadOut(fronting, 1, True, 4)
                        End If
                        If dist >= 5 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 5)
                        End If
                        If dist >= 6 Then
                            CellularAutomatonSpreadOut(fronting, 1, True, 6)
                        End If
                        If dist >= 7 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 7)
                        End If

                        tempcounter = tempcounter

                    ElseIf fronting.Stance = DC2Enumerations.FrontStance.Defensive Or iteration > 1 Then
                        ' This branch also takes every non-offensive front after iteration 1, so
                        ' the fall-back branch below is reached only in iteration 1.
                        If fronting.FrontID < 1000000 Or run > 1 Then
                            If dist >= 2 Then
                                CellularAutomatonAttack(fronting, Math.Ceiling(dist / 2))
                            End If
                        End If
                        If dist >= 3 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 3)
                        End If
                        If dist >= 4 Then
                            CellularAutomatonSpreadOut(fronting, 1, True, 4)
                        End If
                        If dist >= 5 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 5)
                        End If
                        If dist >= 6 Then
                            CellularAutomatonSpreadOut(fronting, 1, True, 6)
                        End If
                        If dist >= 7 Then
                            CellularAutomatonSpreadOut(fronting, 1, False, 7)
                        End If

                        'no retreat
                        fronting = fronting
                    ElseIf fronting.Stance = 1 Or fronting.Stance = 4 Then
                        ' Fronts with stance 1 or 4 fall back up to 4 hexes along the supply route
                        ' instead of attacking.
                        CellularAutomatonFallBack(fronting, 4)
                    End If

                ElseIf fronting.FrontType = 2 Then

                End If
            Next i


        Else
            ' Called before fronting is assigned in this branch; the spread-out uses range 2 and
            ' callNumber 99.
            CellularAutomatonSpreadOut(fronting, 2, False, 99)

            For i = 0 To frontList.Counter
                fronting = frontList.Front(i)

                If fronting.FrontType = 1 Then
                    dist = 4

                    If fronting.Stance = DC2Enumerations.FrontStance.Offensive Then 'attacking front
                        If fronting.FrontID < 1000000 Or run > 1 Then
                            ' Attack passes here: 2 for offensive fronts and 1 for the others.
                            CellularAutomatonAttack(fronting, Math.Max(1, CInt(dist / 2)))
                        End If
                    ElseIf fronting.Stance = DC2Enumerations.FrontStance.Defensive Or iteration > 1 Then
                        If fronting.FrontID < 1000000 Or run > 1 Then
                            If dist >= 2 Then
                                CellularAutomatonAttack(fronting, 1)
                            End If
                        End If
                        'no retreat
                        fronting = fronting
                    End If

                ElseIf fronting.FrontType = 2 Then

                End If
            Next i
            ' Final spread over all fronts with range 5 and callNumber 99, which lets every river
            ' be crossed.
            CellularAutomatonSpreadOut(Nothing, 5, False, 99)
        End If
    End Sub

    ''' <summary>
    ''' Friendly attack for one front, in up to MAX_STEPS passes; a pass with no attack ends the
    ''' loop. In each pass every qualifying friendly hex picks the enemy neighbour that the front's
    ''' hexes press hardest. It checks the required power ratio (stance, terrain, river,
    ''' entrenchment) and applies losses to both sides. It takes the hex when the ratio reaches 3
    ''' for offensive, 6 for defensive or 10 otherwise.
    ''' </summary>
    Public Sub CellularAutomatonAttack(ByVal front As AIFront, ByVal MAX_STEPS As Integer)
        'friendly hexes of the front attack neighbouring enemy hexes
        Dim ratio As Single
        Dim loss As Integer
        Dim targetHasRoad As Boolean = False
        Dim roadBoth As Boolean
        Dim bestCellRiverType, defenderTotalPower, defCasPower, targetX, targetY As Integer
        Dim moved As AIMatrix
        Dim counter, casPower, defPower, cx, cy, n, j As Integer
        Dim attacterNeeds As Single
        Dim defCounter As Integer
        Dim nb As Coordinate
        Dim tempMoving As Single
        Dim canAttack As Boolean
        Dim i As Integer

        Do
            counter = 0

            ' A fresh moved matrix per pass: hexes that joined an attack or were taken can't act
            ' or be counted again in the same pass.
            moved = New AIMatrix(ai)
            For cx = limX To limX2
                For cy = limY To limY2
                    ' Sources must carry the front's id (from run 2 on that test is dropped), have
                    ' supply within the 25% range, hold troops, lie inside any front restriction
                    ' and not be marked in moved.
                    If (frontline.Value(cx, cy) = front.FrontID Or run > 1) AndAlso (friendlySupply.Value(cx, cy) <= ai.VAR_SUPPLY_25PERCENT_RANGE And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(cx, cy))) AndAlso (troops.Value(cx, cy) > 0 And moved.Value(cx, cy) = 0) Then

                        targetX = -1
                        targetY = -1
                        bestCellRiverType = -1
                        defenderTotalPower = -1
                        targetHasRoad = False

                        For n = 0 To 5

                            ' Neighbours off the map return onmap False and are skipped.
                            nb = ai.TempHexNeighbour(cx, cy, n)
                            If nb.onmap Then

                                If nb.x = 6 And nb.y = 6 Then
                                    n = n
                                End If
                                ' A target must be enemy-owned, on this front or on no front,
                                ' belong to a regime whose RegimeRel from the current one is 0, be
                                ' passable for the AI and lie inside any front restriction.
                                If owner.Value(nb.x, nb.y) = 2 And (frontline.Value(nb.x, nb.y) = front.FrontID Or frontline.Value(nb.x, nb.y) < 1) AndAlso ai.game.data.RegimeObj(ai.game.data.Turn).RegimeRel(ai.map.HexObj(nb.x, nb.y).Regime) = 0 AndAlso (ai.game.data.LandscapeTypeObj(ai.map.HexObj(nb.x, nb.y).LandscapeType).AIBlock < 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(nb.x, nb.y))) Then

                                    'power of our neighbouring hexes against this enemy hex
                                    defPower = CellularAutomatonGetTotalPowerOn(nb.x, nb.y, front, moved, False)
                                    ' The neighbour with the greatest surrounding friendly power
                                    ' wins, computed with the front's offensive modifier.
                                    If defPower > defenderTotalPower Then

                                        'a road leading on in the same direction
                                        roadBoth = False
                                        ' Directions run 0 to 5 and the opposite side of a hex is
                                        ' n + 3 wrapped into that range, so direction 4 pairs with
                                        ' 1.
                                        If DrawMod.TGame.Data.MapObj(0).HexObj(cx, cy).RoadType(n) > -1 Then
                                            j = n + 3
                                            If j > 5 Then
                                                j -= 6
                                            End If
                                            If DrawMod.TGame.Data.MapObj(0).HexObj(nb.x, nb.y).RoadType(j) > -1 Then
                                                roadBoth = True
                                            End If
                                        End If
                                        'no attacks over rivers without road or with bad supply
                                        canAttack = True
                                        ' An attack across a river edge needs a road on that edge
                                        ' and supply within the 50% range at the source.
                                        If DrawMod.TGame.Data.MapObj(0).HexObj(cx, cy).RiverType(n) > -1 Then

                                            If DrawMod.TGame.Data.MapObj(0).HexObj(cx, cy).RoadType(n) = -1 Then
                                                canAttack = False
                                            End If
                                            If friendlySupply.Value(cx, cy) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                canAttack = False
                                            End If
                                        End If
                                        If canAttack = True Then
                                            targetX = nb.x
                                            targetY = nb.y
                                            targetHasRoad = roadBoth
                                            defenderTotalPower = defPower
                                            ' The defender's casualties are computed from this
                                            ' power without the front modifier.
                                            defCasPower = CellularAutomatonGetTotalPowerOn(nb.x, nb.y, front, moved, True)
                                            bestCellRiverType = CellularAutomatonGetBestRiver(nb.x, nb.y, moved)
                                        End If
                                    End If
                                End If
                            End If
                        Next n

                        If targetX > -1 Then
                            If troops.Value(targetX, targetY) <= 0 Then
                                cx = cx
                            End If

                            ' The base requirement from stance, target terrain and any river
                            ' guarding the target.
                            attacterNeeds = CellularAutomatonGetMinimumAttackAdvantage(front.Stance, ai.map.HexObj(targetX, targetY).LandscapeType, bestCellRiverType)

                            ' Determines if the attack has a chance of working or not
                            ratio = defenderTotalPower / ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False)
                            ' ratio is our surrounding power over the target's defensive power;
                            ' ModifyPower returns 1 for an empty hex, so the divisor is never 0.
                            If ratio >= attacterNeeds Then

                                'entrenchment raises the needed advantage
                                i = DrawMod.TGame.HandyFunctionsObj.HexAverageEntrenchment(targetX, targetY)
                                ' Entrenchment above 33 (above 66 when VAR_DC5_ALGO_ALLOWED is
                                ' below 1) raises the requirement by that many percent, rounded to
                                ' a whole number: needs of 10 with 47% gain 5, while needs of 2
                                ' with 14% gain nothing.
                                i -= 33
                                If ai.VAR_DC5_ALGO_ALLOWED < 1 Then
                                    i -= 33
                                End If
                                If i > 0 Then
                                    attacterNeeds += CInt(attacterNeeds * i / 100)
                                End If

                                ' A guarding river without a road straight through makes the
                                ' attack impossible in this pass.
                                If bestCellRiverType > -1 AndAlso targetHasRoad = False Then
                                    attacterNeeds = 99999
                                End If

                                If ratio >= attacterNeeds And attacterNeeds <= 999 Then

                                    ' defCasPower is passed as the real attacker power, so
                                    ' attacker losses scale with power without the front modifier.
                                    loss = CellularAutomatonGetLossForAttacker(front.Stance, defenderTotalPower, ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False), ai.map.HexObj(targetX, targetY).LandscapeType, bestCellRiverType, defCasPower)

                                    'if enemy has no power left, do not lose troops
                                    If ratio > 100 Then
                                        ' Above a ratio of 100 the attacker loses nothing.
                                        loss = 0
                                    End If

                                    casPower = CellularAutomatonGetLossForDefender(front.Stance, defenderTotalPower, ModifyPower(troops.Value(targetX, targetY), enemySupply.Value(targetX, targetY), True, Nothing, False))

                                    If loss > 0 Then
                                        ' Losses are spread over all unblocked friendly neighbours
                                        ' of the target, not only this front's hexes.
                                        Call CellularAutomatonModifyTroopsOn(targetX, targetY, front, loss, moved)
                                    End If
                                    ' Defender casualties never push the target below 0.
                                    troops.Value(targetX, targetY) = troops.Value(targetX, targetY) - casPower
                                    If troops.Value(targetX, targetY) < 0 Then
                                        troops.Value(targetX, targetY) = 0
                                    End If


                                    ' Determines if the attacker conquers the hex or not
                                    tempMoving = 10
                                    If front.Stance = DC2Enumerations.FrontStance.Offensive Then
                                        tempMoving = 3
                                    End If
                                    ' Marked even without conquest, so the target isn't attacked
                                    ' twice in the same pass.
                                    moved.Value(targetX, targetY) = 1
                                    If front.Stance = DC2Enumerations.FrontStance.Defensive Then
                                        tempMoving = 6
                                    End If

                                    ' On conquest the enemy troops flee to enemy neighbours and
                                    ' the hex flips to friendly. Neighbouring front hexes move in,
                                    ' and the hex takes the front id and the supply value of the
                                    ' attacking hex.
                                    If ratio >= tempMoving Then
                                        Call CellularAutomatonRetreatEnemyTroops(targetX, targetY, front)
                                        owner.Value(targetX, targetY) = 1
                                        Call CellularAutomatonMoveIn(targetX, targetY, front, moved)
                                        moved.Value(targetX, targetY) = 1
                                        frontline.Value(targetX, targetY) = front.FrontID
                                        friendlySupply.Value(targetX, targetY) = friendlySupply.Value(cx, cy)
                                    End If

                                    ' Any completed attack, conquering or not, allows another
                                    ' pass.
                                    counter = 1
                                End If

                            End If
                        End If

                    End If
                Next cy
            Next cx

            defCounter += 1
        Loop While counter > 0 And defCounter < MAX_STEPS
    End Sub

    ''' <summary>
    ''' Enemy attack over up to three passes (two in mode 1), skipped in mode 2; unlike the friendly
    ''' attack, one moved matrix is kept across passes. Each enemy stack above 10 troops first finds
    ''' its most valuable friendly neighbour, then scores every attackable neighbour and attacks the
    ''' best. attackForceModifier scales both sides' losses.
    ''' </summary>
    Public Sub CellularAutomatonEnemyAttack(ByVal attackForceModifier As Single)
        'simulates attacking enemy forces
        Dim loss As Integer
        Dim defCounter As Integer
        Dim cx, cy, bestI, casPower, CellTroops As Integer
        Dim moved As AIMatrix
        Dim n As Integer
        Dim Counter As Integer
        Dim targetRiverType As Integer
        Dim maxPasses As Integer
        Dim HighestPoss As Integer
        Dim attacterNeeds As Single
        Dim bestNeighbourScore As Integer
        Dim bestNeighbourX As Integer
        Dim bestNeighbourY As Integer
        Dim attackScore As Integer
        Dim riverType As Integer
        Dim movePenalty As Integer
        Dim targetScore As Integer
        Dim targetX As Integer
        Dim targetY As Integer
        Dim leavebehind As Integer
        Dim coordVal As Coordinate
        Dim canAttack As Boolean

        ' maxPasses bounds the outer loop; a pass with no conquest ends it earlier.
        maxPasses = 3
        HighestPoss = 2
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            HighestPoss = 1
            maxPasses = 2
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then
            Exit Sub
        End If
        moved = New AIMatrix(ai)

        Do
            Counter = 0
            For cx = limX To limX2
                For cy = limY To limY2
                    If cx = 10 And cy = 17 Then
                        cx = cx
                    End If
                    If owner.Value(cx, cy) = 2 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(cx, cy)) Then
                        ' The hex's regime must have RegimeRel 0 from the current regime or be the
                        ' current regime itself.
                        If (ai.game.data.RegimeObj(ai.game.data.Turn).RegimeRel(ai.map.HexObj(cx, cy).Regime) = 0 Or ai.map.HexObj(cx, cy).Regime = ai.game.data.Turn) Then
                            If enemySupply.Value(cx, cy) < 999 Or True Then
                                ' Stacks of 10 or fewer troops don't attack, and moved blocks
                                ' hexes already used in this call.
                                If troops.Value(cx, cy) > 10 And moved.Value(cx, cy) = 0 Then

                                    bestNeighbourX = -1
                                    bestNeighbourY = -1
                                    bestNeighbourScore = 0

                                    'find the most valuable friendly neighbour
                                    For n = 0 To 5

                                        coordVal = ai.TempHexNeighbour(cx, cy, n)

                                        ' Candidates are friendly, passable neighbours inside any
                                        ' front restriction.
                                        If coordVal.onmap AndAlso (owner.Value(coordVal.x, coordVal.y) = 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(coordVal.x, coordVal.y))) AndAlso ai.game.data.LandscapeTypeObj(ai.map.HexObj(coordVal.x, coordVal.y).LandscapeType).AIBlock < 1 Then

                                            canAttack = True
                                            riverType = ai.game.data.MapObj(0).HexObj(cx, cy).RiverType(n)
                                            If riverType > -1 Then
                                                'river without bridge: crossing gets easier with every run
                                                If ai.game.data.MapObj(0).HexObj(cx, cy).Bridge(n) = True Then

                                                Else
                                                    movePenalty = ai.game.data.RiverTypeObj(riverType).MovePenalty(2)
                                                    ' Crossing an unbridged river needs run × 50 above
                                                    ' the river's MovePenalty(2): with a penalty of 120,
                                                    ' run 3 (150) is the first that may cross.
                                                    If run * 50 > movePenalty Then
                                                        movePenalty = movePenalty
                                                    Else
                                                        canAttack = False
                                                    End If
                                                End If
                                                ' Any river edge, bridged or not, also needs enemy
                                                ' supply within the 25% range here.
                                                If enemySupply.Value(cx, cy) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    canAttack = False
                                                End If
                                            End If

                                            If canAttack = True Then
                                                ' A friendly hex's value is its bottleneck value
                                                ' plus twice its victory value; only values above 0
                                                ' can win.
                                                targetScore = friendlyBottleneck.Value(coordVal.x, coordVal.y)
                                                targetScore += (vp.Value(coordVal.x, coordVal.y) * 2)

                                                If targetScore > bestNeighbourScore Then
                                                    bestNeighbourX = coordVal.x
                                                    bestNeighbourY = coordVal.y
                                                    bestNeighbourScore = targetScore
                                                End If

                                            End If
                                        End If
                                    Next n

                                    targetX = -1
                                    targetY = -1
                                    bestI = -9999
                                    targetRiverType = -1

                                    'find the best friendly hex to attack
                                    For n = 0 To 5

                                        coordVal = ai.TempHexNeighbour(cx, cy, n)

                                        If coordVal.x = 31 And coordVal.y = 30 Then
                                            targetX = targetX
                                        End If

                                        If coordVal.onmap AndAlso (moved.Value(coordVal.x, coordVal.y) < 1 And owner.Value(coordVal.x, coordVal.y) = 1) AndAlso (ai.game.data.LandscapeTypeObj(ai.map.HexObj(coordVal.x, coordVal.y).LandscapeType).AIBlock < 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(coordVal.x, coordVal.y))) Then

                                            canAttack = True
                                            riverType = ai.game.data.MapObj(0).HexObj(cx, cy).RiverType(n)
                                            If riverType > -1 Then
                                                If ai.game.data.MapObj(0).HexObj(cx, cy).Bridge(n) = True Then
                                                    ' A bridge skips the penalty test; this loop has no
                                                    ' supply test for rivers.
                                                    GoTo wup
                                                End If
                                                movePenalty = ai.game.data.RiverTypeObj(riverType).MovePenalty(2)
                                                If run * 50 <= movePenalty Then
                                                    canAttack = False
                                                End If
                                            End If

wup:
                                            If canAttack = True Then
                                                ' Base score is the enemy power around the target.
                                                attackScore = CellularAutomatonGetTotalEnemyPowerOn(coordVal.x, coordVal.y, moved)
                                                If troops.Value(coordVal.x, coordVal.y) < 1 Then
                                                    'empty hexes are easy targets
                                                    attackScore *= 25
                                                    If coordVal.x > 50 And coordVal.y < 7 Then
                                                        coordVal.x = coordVal.x
                                                    End If
                                                Else
                                                    ' Occupied targets score half the power plus half
                                                    ' scaled by power over defenders, clamped to 0.2–5:
                                                    ' power 100 against 50 troops gives 50 + 50 × 2 =
                                                    ' 150.
                                                    attackScore = attackScore / 2 + attackScore / 2 * Math.Max(0.2, Math.Min(5, attackScore / troops.Value(coordVal.x, coordVal.y)))
                                                End If

                                                ' Plus the stack's troops times √bottleneck / 50:
                                                ' 200 troops and a bottleneck of 100 add 40.
                                                attackScore += CInt(troops.Value(cx, cy) * 1 * (Math.Sqrt(friendlyBottleneck.Value(coordVal.x, coordVal.y)) / 50))

                                                'prefer the most valuable hex
                                                If bestNeighbourX = coordVal.x And bestNeighbourY = coordVal.y Then
                                                    ' The most valuable neighbour from the first loop
                                                    ' counts double.
                                                    attackScore *= 2
                                                End If
                                                ' Victory bonus vp × max(3, vp): a value of 2 adds 6
                                                ' and 5 adds 25.
                                                attackScore += vp.Value(coordVal.x, coordVal.y) * Math.Max(3, vp.Value(coordVal.x, coordVal.y))

                                                If attackScore > bestI Then
                                                    targetX = coordVal.x
                                                    targetY = coordVal.y
                                                    bestI = attackScore
                                                    ' CellTroops and targetRiverType are captured
                                                    ' whenever the best target changes, using moved as
                                                    ' it is at that moment.
                                                    CellTroops = CellularAutomatonGetTotalEnemyPowerOn(coordVal.x, coordVal.y, moved)
                                                    targetRiverType = CellularAutomatonGetBestRiver(coordVal.x, coordVal.y, moved)
                                                End If
                                            End If
                                        End If
                                    Next n

                                    If targetX > -1 Then
                                        ' bestI is reused here as the enemy power around the
                                        ' chosen target.
                                        bestI = CellularAutomatonGetTotalEnemyPowerOn(targetX, targetY, moved)

                                        attacterNeeds = CellularAutomatonGetMinimumAttackAdvantage(3, ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType)
                                        ' Needs are taken as for stance 3; the friendly defence
                                        ' uses friendlySupply and the friendly defensive world
                                        ' modifier.
                                        If CellTroops > 10 And CellTroops > ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True) * attacterNeeds Then
                                            loss = CellularAutomatonGetLossForAttacker(3, bestI, ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True), ai.map.HexObj(targetX, targetY).LandscapeType, targetRiverType, -1)

                                            casPower = CellularAutomatonGetLossForDefender(3, bestI, ModifyPower(troops.Value(targetX, targetY), friendlySupply.Value(targetX, targetY), True, Nothing, True))
                                            If casPower > loss Then
                                                ' A defender loss above the attacker's is replaced
                                                ' by their mean: loss 20 and casualties 60 become
                                                ' 40.
                                                casPower = (casPower + loss) / 2
                                            End If

                                            ' Both values are then scaled and rounded: with 0.25
                                            ' they become 5 and 10.
                                            loss *= attackForceModifier
                                            casPower *= attackForceModifier

                                            Call CellularAutomatonModifyEnemyTroopsOn(targetX, targetY, loss, moved)
                                            ' Half of the defenders before casualties; if
                                            ' casualties leave fewer, the retreating stack is
                                            ' raised back to this half.
                                            leavebehind = troops.Value(targetX, targetY) / 2
                                            troops.Value(targetX, targetY) = troops.Value(targetX, targetY) - casPower

                                            'the enemy conquers the hex
                                            If CellularAutomatonGetTotalEnemyPowerOn(targetX, targetY, moved) > troops.Value(targetX, targetY) * 3 AndAlso casPower * 3 >= troops.Value(targetX, targetY) Then
                                                ' Reached only when enemy power exceeds three times
                                                ' the remaining defenders and casualties are at
                                                ' least a third of them.
                                                If leavebehind > troops.Value(targetX, targetY) Then
                                                    troops.Value(targetX, targetY) = leavebehind
                                                End If

                                                ' Friendly troops are pushed into friendly
                                                ' neighbours before the hex flips, while its front
                                                ' id is still set, so the same-front preference of
                                                ' the retreat still applies.
                                                CellularAutomatonRetreatFriendlyTroops(targetX, targetY, frontline)
                                                owner.Value(targetX, targetY) = 2
                                                CellularAutomatonEnemyMoveIn(targetX, targetY, moved)
                                                moved.Value(targetX, targetY) = 1
                                                ' A hex taken by the enemy loses its front id and
                                                ' inherits the attacking hex's supply value.
                                                frontline.Value(targetX, targetY) = 0
                                                enemySupply.Value(targetX, targetY) = enemySupply.Value(cx, cy)

                                                Counter = 1
                                            End If
                                        End If

                                        ' Marked whether or not the attack went through, so each
                                        ' friendly hex is targeted at most once per call.
                                        moved.Value(targetX, targetY) = 1
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next cy
            Next cx

            defCounter += 1

        Loop While (Counter > 0 And defCounter < maxPasses)
    End Sub

    ''' <summary>
    ''' Moves all troops out of a taken hex: the stack is divided by the number of enemy-owned
    ''' neighbours, each passable one receives that share and the hex is emptied. With no enemy
    ''' neighbours the troops are simply removed.
    ''' </summary>
    Public Function CellularAutomatonRetreatEnemyTroops(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront) As Integer
        'retreats troops to neighbouring cells owned by enemy
        Dim p As Integer
        Dim n As Integer, floor As Integer
        Dim findValue As Coordinate

        For p = 0 To 5
            findValue = ai.TempHexNeighbour(x, y, p)
            If findValue.onmap = True Then
                If owner.Value(findValue.x, findValue.y) = 2 Then
                    n += 1
                End If
            End If
        Next p

        If n > 0 Then
            ' floor is an Integer, so the share is rounded: 100 troops over 3 neighbours gives 33
            ' each.
            floor = troops.Value(x, y) / n
            For p = 0 To 5
                findValue = ai.TempHexNeighbour(x, y, p)
                If findValue.onmap = True Then
                    If owner.Value(findValue.x, findValue.y) = 2 Then
                        If ai.game.data.LandscapeTypeObj(ai.map.HexObj(findValue.x, findValue.y).LandscapeType).AIBlock < 1 Then
                            troops.Value(findValue.x, findValue.y) = troops.Value(findValue.x, findValue.y) + floor
                        End If
                    End If
                End If
            Next p
        End If

        troops.Value(x, y) = 0

    End Function


    ''' <summary>
    ''' Pushes friendly troops out of a hex the enemy took. Passable friendly neighbours with the
    ''' same front id share the stack first; if there are none, every passable friendly neighbour
    ''' shares it. Receivers with front id 0 take the hex's id, and the hex is emptied afterwards.
    ''' </summary>
    Public Function CellularAutomatonRetreatFriendlyTroops(ByVal x As Integer, ByVal y As Integer, ByVal frontlines As AIMatrix) As Integer
        'retreats troops to neighbouring cells owned by friendly
        Dim p As Integer
        Dim n As Integer, floor As Integer
        Dim findValue As Coordinate

        floor = 0
        n = 0
        For p = 0 To 5
            findValue = ai.TempHexNeighbour(x, y, p)
            If findValue.onmap = True Then
                If owner.Value(findValue.x, findValue.y) = 1 Then

                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(findValue.x, findValue.y).LandscapeType).AIBlock < 1 Then
                        ' A hex with front id 0 matches neighbours that also have 0.
                        If frontlines.Value(findValue.x, findValue.y) = frontlines.Value(x, y) Then
                            n += 1
                        End If
                    End If
                End If
            End If
        Next p

        If n > 0 Then
            ' Rounded share: 50 troops over 4 neighbours gives 12 each (12.5 rounds to the even
            ' 12).
            floor = troops.Value(x, y) / n
            For p = 0 To 5
                findValue = ai.TempHexNeighbour(x, y, p)
                If findValue.onmap = True Then
                    If owner.Value(findValue.x, findValue.y) = 1 Then
                        If ai.game.data.LandscapeTypeObj(ai.map.HexObj(findValue.x, findValue.y).LandscapeType).AIBlock < 1 Then
                            If frontlines.Value(findValue.x, findValue.y) = frontlines.Value(x, y) Then
                                troops.Value(findValue.x, findValue.y) = troops.Value(findValue.x, findValue.y) + floor
                                If frontlines.Value(findValue.x, findValue.y) = 0 Then
                                    frontlines.Value(findValue.x, findValue.y) = frontlines.Value(x, y)
                                End If
                            End If
                        End If
                    End If
                End If
            Next p
        Else
            floor = 0
            n = 0
            For p = 0 To 5
                findValue = ai.TempHexNeighbour(x, y, p)
                If findValue.onmap = True Then
                    If owner.Value(findValue.x, findValue.y) = 1 Then
                        If ai.game.data.LandscapeTypeObj(ai.map.HexObj(findValue.x, findValue.y).LandscapeType).AIBlock < 1 Then
                            n += 1
                        End If
                    End If
                End If
            Next p
            If n > 0 Then
                floor = troops.Value(x, y) / n
                For p = 0 To 5
                    findValue = ai.TempHexNeighbour(x, y, p)
                    If findValue.onmap = True Then
                        If owner.Value(findValue.x, findValue.y) = 1 Then
                            If ai.game.data.LandscapeTypeObj(ai.map.HexObj(findValue.x, findValue.y).LandscapeType).AIBlock < 1 Then
                                troops.Value(findValue.x, findValue.y) = troops.Value(findValue.x, findValue.y) + floor
                                If frontlines.Value(findValue.x, findValue.y) = 0 Then
                                    frontlines.Value(findValue.x, findValue.y) = frontlines.Value(x, y)
                                End If
                            End If
                        End If
                    End If
                Next p
            End If
        End If


        troops.Value(x, y) = 0

    End Function


    ''' <summary>
    ''' Sums this front's power on the unblocked friendly neighbours of (x, y), each passed through
    ''' ModifyPower as an attacker in friendly supply. getRealScore True leaves out the front's
    ''' offensive modifier. An empty neighbour adds 1 because ModifyPower returns 1 for power of 0
    ''' or less.
    ''' </summary>
    Public Function CellularAutomatonGetTotalPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix, ByVal getRealScore As Boolean) As Integer
        'returns the amount of friendly power of the front on neighbouring cells

        Dim p As Integer
        Dim power As Integer
        Dim findValue As Coordinate

        CellularAutomatonGetTotalPowerOn = 0
        For p = 0 To 5
            findValue = ai.TempHexNeighbour(x, y, p)
            If findValue.onmap = True Then
                If owner.Value(findValue.x, findValue.y) = 1 Then
                    ' Only hexes carrying this front's id count, so other fronts' stacks next to
                    ' the target add nothing.
                    If frontline.Value(findValue.x, findValue.y) = front.FrontID Then
                        If blocked.Value(findValue.x, findValue.y) = 0 Then
                            power = troops.Value(findValue.x, findValue.y)

                            If getRealScore = True Then
                                power = ModifyPower(power, friendlySupply.Value(findValue.x, findValue.y), False, Nothing, True)
                            Else
                                power = ModifyPower(power, friendlySupply.Value(findValue.x, findValue.y), False, front, True)
                            End If

                            CellularAutomatonGetTotalPowerOn = CellularAutomatonGetTotalPowerOn + power
                        End If
                    End If
                End If
            End If
        Next p

    End Function

    ''' <summary>
    ''' Returns the river type with the highest TempDefenseBonus on the edges of (x, y) that face
    ''' unblocked neighbours of another owner, or -1. If any such edge has no river and its
    ''' neighbour holds more than half the troops of (x, y), the result is -1 whatever rivers exist.
    ''' Rivers with bonus 0 are never chosen.
    ''' </summary>
    Public Function CellularAutomatonGetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        'returns the ID of the river with the best defense bonus toward other owners

        Dim p As Integer
        Dim findValue As Coordinate
        Dim riverValue As Integer
        Dim HighestRiverType As Integer
        Dim riverId As Integer
        Dim sameregimeRetreat As Boolean

        HighestRiverType = 0
        riverId = -1
        sameregimeRetreat = False

        For p = 0 To 5
            findValue = ai.TempHexNeighbour(x, y, p)
            If findValue.onmap = True Then
                If owner.Value(findValue.x, findValue.y) <> owner.Value(x, y) Then
                    If blocked.Value(findValue.x, findValue.y) = 0 Then
                        ' Rivers are read from the side of (x, y), direction p.
                        If ai.map.HexObj(x, y).RiverType(p) > -1 Then
                            'river
                            riverValue = ai.game.data.RiverTypeObj(ai.map.HexObj(x, y).RiverType(p)).TempDefenseBonus
                            If riverValue > HighestRiverType Then
                                HighestRiverType = riverValue
                                riverId = ai.map.HexObj(x, y).RiverType(p)
                            End If
                        Else
                            'no river, but a strong neighbour
                            If troops.Value(findValue.x, findValue.y) > troops.Value(x, y) / 2 Then sameregimeRetreat = True

                        End If
                    End If

                End If

            End If
        Next p

        If sameregimeRetreat = True Then
            riverId = -1
        End If

        Return riverId

    End Function

    ''' <summary>
    ''' Sums enemy power on the unblocked enemy neighbours of (x, y) through ModifyPower as an
    ''' attacker in enemy supply. When Product is 6, attacks from several sides are multiplied: 3
    ''' sides ×1.5, 4 ×2, 5 ×4 and 6 ×6. For example, three neighbours of 40 give 120, then 180.
    ''' </summary>
    Public Function CellularAutomatonGetTotalEnemyPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        'returns the amount of enemy power on neighbouring cells

        Dim power, Counter, i As Integer
        Dim findValue As Coordinate
        CellularAutomatonGetTotalEnemyPowerOn = 0

        Counter = 0
        For i = 0 To 5
            findValue = ai.TempHexNeighbour(x, y, i)
            If findValue.onmap = True Then
                If owner.Value(findValue.x, findValue.y) = 2 Then

                    If blocked.Value(findValue.x, findValue.y) = 0 Then
                        power = troops.Value(findValue.x, findValue.y)

                        power = ModifyPower(power, enemySupply.Value(findValue.x, findValue.y), False, Nothing, False)

                        ' Only neighbours whose modified power is above 0 count as a side; a stack
                        ' scaled down to 0 adds nothing and isn't counted.
                        If power > 0 Then
                            Counter += 1
                        End If
                        CellularAutomatonGetTotalEnemyPowerOn += power
                    End If
                End If
            End If

        Next i

        'attacks from several sides are stronger
        If DrawMod.TGame.Data.Product = 6 Then
            If Counter = 3 Then
                CellularAutomatonGetTotalEnemyPowerOn = CellularAutomatonGetTotalEnemyPowerOn * 1.5
            End If
            If Counter = 4 Then
                CellularAutomatonGetTotalEnemyPowerOn = CellularAutomatonGetTotalEnemyPowerOn * 2
            End If
            If Counter = 5 Then
                CellularAutomatonGetTotalEnemyPowerOn = CellularAutomatonGetTotalEnemyPowerOn * 4
            End If
            If Counter = 6 Then
                CellularAutomatonGetTotalEnemyPowerOn = CellularAutomatonGetTotalEnemyPowerOn * 6
            End If


        End If
    End Function

    ''' <summary>
    ''' Scales power by supply and side. Supply is tested from worst to best: above maximum, above
    ''' 25%, above 50%, above 75%. The ranges therefore rise in that order, and at or below the 75%
    ''' range power is unchanged. Attackers then gain the front's OffensiveModifier as a percentage.
    ''' Last, defenders are multiplied by the world defensive modifier when Product is above 6, or
    ''' moved halfway toward that product otherwise.
    ''' </summary>
    Public Function ModifyPower(ByVal power As Integer, ByVal supply As Integer, ByVal IsDefender As Boolean, ByVal front As AIFront, ByVal isFriendly As Boolean) As Integer
        'adjust power depending on the supply value
        'returns adjusted power value

        If power <= 0 Then
            ' Non-positive power returns 1, so ratios that divide by a defender never divide by 0.
            Return 1
        End If

        ' VAR_DC5_ALGO_ALLOWED = 1 selects the harsher tables; any other value uses the milder
        ' ones below.
        If ai.VAR_DC5_ALGO_ALLOWED = 1 Then
            If IsDefender = True Then
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = (power * 0.33)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = (power * 0.5)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = (power * 0.66)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = power * 1
                End If
            Else
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = (power * 0.1)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = (power * 0.2)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = (power * 0.33)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = (power * 0.85)
                End If

                If IsNothing(front) = False Then
                    ' OffensiveModifier is a percentage: 25 adds a quarter of the scaled power.
                    power += CInt(power * (front.OffensiveModifier / 100))
                End If

            End If
        Else
            If IsDefender = True Then
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = (power * 0.5)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = (power * 0.75)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = (power * 0.9)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = power * 1
                End If
            Else
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = (power * 0.4)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = (power * 0.6)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    ' Example with the milder table: an attacker with 100 between the 50% and 25%
                    ' ranges keeps 80, and an OffensiveModifier of 25 adds 20, giving 100.
                    power = (power * 0.8)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = (power * 0.9)
                End If

                'add the offensive modifier of the front
                If IsNothing(front) = False Then
                    power += CInt(power * (front.OffensiveModifier / 100))
                End If

            End If
        End If

        ' The world modifier applies only to defenders, with separate values for each side.
        If DrawMod.TGame.Data.Product > 6 Then
            If IsDefender = True Then
                If isFriendly = False Then
                    power = power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY
                Else
                    power = power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY
                End If
            End If
        Else
            If IsDefender = True Then
                If isFriendly = False Then
                    ' Halfway blend: 100 with a modifier of 1.2 gives (100 + 120) / 2 = 110.
                    power = (power + CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY)) / 2
                Else
                    power = (power + CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY)) / 2
                End If
            End If
        End If

        ModifyPower = power

    End Function

    ''' <summary>
    ''' After a conquest, each unblocked friendly neighbour on the front sends troops / (enemy
    ''' neighbours + 1). The taken hex already counts as friendly, so a neighbour with 60 troops and
    ''' 2 remaining enemy neighbours sends 20.
    ''' </summary>
    Public Sub CellularAutomatonMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix)
        'moves friendly troops of neighbouring cells into the cell
        Dim enemyCount As Integer, a As Coordinate
        Dim p As Integer
        Dim moveVal As Integer

        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 1 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(a.x, a.y)) Then
                    If frontline.Value(a.x, a.y) = front.FrontID Then
                        If blocked.Value(a.x, a.y) = 0 Then
                            ' Hexes still bordering many enemies keep more of their troops.
                            enemyCount = CellularAutomatonGetNumberOfEnemyNeighbours(a.x, a.y)
                            moveVal = troops.Value(a.x, a.y) / (enemyCount + 1)
                            troops.Value(x, y) = troops.Value(x, y) + moveVal
                            troops.Value(a.x, a.y) = troops.Value(a.x, a.y) - moveVal
                        End If
                    End If
                End If
            End If
        Next p
    End Sub

    ''' <summary>
    ''' Enemy counterpart of CellularAutomatonMoveIn: each unblocked enemy neighbour sends troops /
    ''' (friendly neighbours + 1), and remainders below 1 are cleared.
    ''' </summary>
    Public Sub CellularAutomatonEnemyMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix)
        'moves enemy troops of neighbouring cells into the cell
        Dim friendlyCount As Integer, a As Coordinate
        Dim p As Integer
        Dim moveVal As Integer

        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 2 Then
                    If blocked.Value(a.x, a.y) = 0 And (limitedFrontID = -1 Or limitedFrontID = limitedFrontMatrix.Value(a.x, a.y)) Then
                        friendlyCount = CellularAutomatonGetNumberOfFriendlyNeighbours(a.x, a.y)
                        moveVal = troops.Value(a.x, a.y) / (friendlyCount + 1)
                        troops.Value(x, y) = troops.Value(x, y) + moveVal
                        troops.Value(a.x, a.y) = troops.Value(a.x, a.y) - moveVal
                        If troops.Value(a.x, a.y) < 1 Then
                            troops.Value(a.x, a.y) = 0
                        End If
                    End If
                End If
            End If
        Next p
    End Sub


    ''' <summary>
    ''' Counts on-map neighbours with owner 2, from 0 to 6.
    ''' </summary>
    Public Function CellularAutomatonGetNumberOfEnemyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        'returns how many enemy cells are next to a cell
        Dim enemyCount As Integer, a As Coordinate
        Dim p As Integer

        enemyCount = 0
        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 2 Then
                    enemyCount = enemyCount + 1
                End If
            End If
        Next p
        Return enemyCount
    End Function

    ''' <summary>
    ''' Counts on-map neighbours with owner 1, from 0 to 6.
    ''' </summary>
    Public Function CellularAutomatonGetNumberOfFriendlyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        'returns how many friendly cells are next to a cell
        Dim friendlyCount As Integer, a As Coordinate
        Dim p As Integer

        friendlyCount = 0
        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 1 Then
                    friendlyCount = friendlyCount + 1
                End If
            End If
        Next p
        Return friendlyCount
    End Function

    ''' <summary>
    ''' Spreads an attacker's loss evenly over the unblocked friendly neighbours of the attacked
    ''' hex: 30 over 3 neighbours takes 10 from each. Troops are not clamped here and can go below
    ''' 0.
    ''' </summary>
    Public Sub CellularAutomatonModifyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        'lowers the number of friendly troops on neighbouring cells
        Dim enemyCount As Integer, a As Coordinate
        Dim p As Integer
        Dim Loss As Integer
        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 1 Then
                    If Blocked.Value(a.x, a.y) = 0 Then
                        enemyCount = enemyCount + 1
                    End If
                End If
            End If
        Next p
        ' Loss is an Integer, so the share is rounded.
        Loss = attLoss / enemyCount

        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 1 Then
                    If Blocked.Value(a.x, a.y) = 0 Then
                        troops.Value(a.x, a.y) = troops.Value(a.x, a.y) - Loss
                    End If
                End If
            End If
        Next p
    End Sub

    ''' <summary>
    ''' Enemy counterpart of CellularAutomatonModifyTroopsOn, taking loss from unblocked enemy
    ''' neighbours.
    ''' </summary>
    Public Sub CellularAutomatonModifyEnemyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        'lowers the number of enemy troops on neighbouring cells
        Dim enemyCount As Integer, a As Coordinate
        Dim p As Integer
        Dim Loss As Integer
        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 2 Then
                    If Blocked.Value(a.x, a.y) = 0 Then
                        enemyCount = enemyCount + 1
                    End If
                End If
            End If
        Next p

        ' Int truncates the share: 25 over 3 neighbours takes 8 from each.
        Loss = Int(attLoss / enemyCount)

        For p = 0 To 5
            a = ai.TempHexNeighbour(x, y, p)
            If a.onmap = True Then
                If owner.Value(a.x, a.y) = 2 Then
                    If Blocked.Value(a.x, a.y) = 0 Then
                        If troops.Value(a.x, a.y) > 10000 Then
                            a.x = a.x
                        End If
                        troops.Value(a.x, a.y) = troops.Value(a.x, a.y) - Loss
                    End If
                End If
            End If
        Next p
    End Sub

    ''' <summary>
    ''' Base ratio needed: 2 for stance 3, 3 for stance 2, 4 for stance 1 and 5 otherwise. Terrain
    ''' with TempDefenseBonus above 66 adds 40% of the base per 66 points above 66, and a river adds
    ''' the current value × bonus / 100. Example: stance 2 on terrain bonus 132 gives 3 + 1.2 = 4.2,
    ''' and a river bonus of 50 then makes it 6.3.
    ''' </summary>
    Public Function CellularAutomatonGetMinimumAttackAdvantage(ByVal stance As Integer, ByVal ltnr As Integer, ByVal riv As Integer) As Single
        'returns the power ratio needed for an attack
        Dim number As Single

        number = 5
        If stance = 3 Then
            number = 2
        ElseIf stance = 2 Then
            number = 3
        ElseIf stance = 1 Then
            number = 4
        End If

        'terrain modifier
        If ai.game.data.LandscapeTypeObj(ltnr).TempDefenseBonus > 66 Then
            number = number + ((number * 0.4) * ((ai.game.data.LandscapeTypeObj(ltnr).TempDefenseBonus - 66) / 66))
        End If

        'river modifier
        If riv > -1 Then
            If ai.game.data.RiverTypeObj(riv).TempDefenseBonus > 0 Then
                If ai.game.data.RiverTypeObj(riv).TempDefenseBonus > 100 Then
                    number = number
                End If
                ' The river increase applies to the value already raised by terrain.
                number = number + ((number * 1) * (ai.game.data.RiverTypeObj(riv).TempDefenseBonus / 100))
            End If
        End If

        Return number

    End Function

    ''' <summary>
    ''' Attacker losses: a rate of 0.06 divided by the power ratio capped at 5, raised by the
    ''' terrain and river defence percentages and doubled. It is applied to the real attacker power
    ''' when given, otherwise to attackPower, then 1 is added and the result capped at that power.
    ''' Example: ratio 2 gives 0.03, terrain 50 makes 0.045, doubled 0.09, so 300 power loses
    ''' CInt(27) + 1 = 28. Stances other than 1 to 3 leave the rate 0, so the loss is 1.
    ''' </summary>
    Public Function CellularAutomatonGetLossForAttacker(ByVal stance As Integer, ByVal attackPower As Integer, ByVal defendPower As Integer, ByVal ltnr As Integer, ByVal rivtype As Integer, Optional ByVal realAttackerPower As Integer = -1) As Integer
        'provides us with the number of losses that an attacker gets

        Dim number As Single

        If stance = 3 Then
            number = (0.06 / Math.Min(5, attackPower / defendPower))
        ElseIf stance = 2 Then
            number = (0.06 / Math.Min(5, attackPower / defendPower))
        ElseIf stance = 1 Then
            number = (0.06 / Math.Min(5, attackPower / defendPower))
        End If

        'terrain modifier
        If ai.game.data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            ' Terrain raises the rate by its defence bonus in percent.
            number = number + (number * (ai.game.data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100))
        End If

        'river modifier
        If rivtype > -1 Then
            If ai.game.data.RiverTypeObj(rivtype).TempDefenseBonus > 0 Then
                number = number + (number * (ai.game.data.RiverTypeObj(rivtype).TempDefenseBonus / 100))
            End If
        End If

        number = number * 2
        If realAttackerPower > -1 Then
            CellularAutomatonGetLossForAttacker = CInt(realAttackerPower * number) + 1
            If CellularAutomatonGetLossForAttacker > realAttackerPower Then
                CellularAutomatonGetLossForAttacker = realAttackerPower
            End If
        Else
            CellularAutomatonGetLossForAttacker = CInt(attackPower * number) + 1
            If CellularAutomatonGetLossForAttacker > attackPower Then
                CellularAutomatonGetLossForAttacker = attackPower
            End If
        End If

    End Function

    ''' <summary>
    ''' Defender losses. Both powers above four regular stacks are compressed: the attacker's excess
    ''' becomes 4 × its square root, the defender's just its square root. The rate is 0.12 times the
    ''' compressed ratio capped at 5. It is applied to the uncompressed attacker power, plus 1, and
    ''' capped at the compressed defender power. Example with a regular stack of 50 (cap 200):
    ''' attack 100 against 50 gives 0.24, so 25 casualties; an attack of 300 would be compressed to
    ''' 240.
    ''' </summary>
    Public Function CellularAutomatonGetLossForDefender(ByVal stance As Integer, ByVal attackPower As Integer, ByVal defendPower As Integer) As Integer
        'provides us with the number of losses that a defender gets
        'very large stacks count less
        Dim number As Single

        Dim AttackPower2 As Integer
        ' The original attacker power is kept because the casualties use it, while the ratio uses
        ' the compressed value.
        AttackPower2 = attackPower
        If attackPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            attackPower = ai.VAR_HEX_STACK_REGULAR * 4 + 4 * Math.Sqrt(attackPower - ai.VAR_HEX_STACK_REGULAR * 4)
        End If
        If defendPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            defendPower = ai.VAR_HEX_STACK_REGULAR * 4 + Math.Sqrt(defendPower - ai.VAR_HEX_STACK_REGULAR * 4)
        End If

        If stance = 3 Then
            number = (0.12 * Math.Min(5, attackPower / defendPower))
        ElseIf stance = 2 Then
            number = (0.12 * Math.Min(5, attackPower / defendPower))
        ElseIf stance = 1 Then
            number = (0.12 * Math.Min(5, attackPower / defendPower))
        End If

        ' With a compressed ratio of 5 or more the rate stays at 0.6 of the attacker power.
        CellularAutomatonGetLossForDefender = CInt(AttackPower2 * number) + 1
        If CellularAutomatonGetLossForDefender > defendPower Then
            CellularAutomatonGetLossForDefender = defendPower
        End If

    End Function

    ''' <summary>
    ''' Delivers a reserve front once, when its distance is below iteration × 4. The TempUnitPower
    ''' of its units, times FriendlyMod, is spread evenly over every hex of the target front across
    ''' the whole map. Example: distance 10 delivers in iteration 3 (12); power 50 over 8 hexes adds
    ''' 6 to each, plus 1 more with probability 0.25. tempDelivered stops a second delivery.
    ''' </summary>
    Public Sub CellularAutomatonReserveDelivery(ByVal front As AIFront, ByVal iteration As Integer)
        'adds the power of a reserve front to the frontline it is targetted at
        'once the reserve has had enough iterations to cover its distance

        Dim troopAmountFloat As Single
        Dim troopAmountNeeded As Single
        Dim troopCountToAdd As Integer
        Dim unitIndex, hexesPerIteration, targetHexCount, x1, y1 As Integer
        Dim reservePower As Integer
        Dim unitNr As Integer

        hexesPerIteration = 4

        If front.tempDelivered = False And front.Distance < (iteration * hexesPerIteration) Then
            For x1 = 0 To ai.map.MapWidth
                For y1 = 0 To ai.map.MapHeight
                    If frontline.Value(x1, y1) = front.TargetFrontID Then
                        targetHexCount += 1
                    End If
                Next y1
            Next x1

            For unitIndex = 0 To front.units.counter
                ' Units are found by their AIid, and any that return -1 add nothing.
                unitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
                If unitNr > -1 Then
                    reservePower += ai.game.data.UnitObj(unitNr).TempUnitPower
                End If
            Next unitIndex

            If targetHexCount > 0 Then
                If reservePower > 0 Then

                    reservePower = reservePower * FriendlyMod

                    'spread the power over the front hexes, the fraction is added at random
                    troopAmountFloat = reservePower / targetHexCount
                    ' Int truncates, leaving the fractional part for the random extra.
                    troopCountToAdd = Microsoft.VisualBasic.Int(troopAmountFloat)
                    troopAmountNeeded = troopAmountFloat - troopCountToAdd


                    For x1 = 0 To ai.map.MapWidth
                        For y1 = 0 To ai.map.MapHeight
                            If frontline.Value(x1, y1) = front.TargetFrontID Then

                                troops.Value(x1, y1) = troops.Value(x1, y1) + troopCountToAdd
                                ' Rnd draws from the VB random sequence, so results can differ
                                ' between runs unless that sequence is reseeded.
                                If Rnd() < troopAmountNeeded Then
                                    troops.Value(x1, y1) = troops.Value(x1, y1) + 1
                                End If


                            End If
                        Next y1
                    Next x1
                    front.tempDelivered = True
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Adds VAR_REINFORCEMENTS_ENEMY to occupied enemy hexes with supply below the 50% range,
    ''' spread evenly, with the fraction given at random. Skipped in a limited world and when the
    ''' amount is 0 or less.
    ''' </summary>
    Public Sub CellularAutomatonGiveEnemyReinforcements()
        'adds enemy reinforcements to enemy hexes with troops within supply range
        Dim troopAmount2 As Single
        Dim troopAmount As Single

        Dim troopCount As Integer
        Dim troopCount2 As Integer
        Dim enemynr As Integer
        Dim encounts As Integer
        Dim x1, y1 As Integer

        encounts = 4

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            'no enemy reinforcements in limited calculation
            Exit Sub
        End If

        For x1 = 0 To ai.map.MapWidth
            For y1 = 0 To ai.map.MapHeight
                ' Eligible hexes are counted first, so the amount is divided by their number.
                If owner.Value(x1, y1) = 2 And troops.Value(x1, y1) > 0 Then
                    If enemySupply.Value(x1, y1) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        troopCount = troopCount + 1
                    End If
                End If
            Next y1
        Next x1

        enemynr = ai.VAR_REINFORCEMENTS_ENEMY

        If troopCount > 0 Then
            If enemynr <= 0 Then
                Exit Sub
            End If

            'spread the reinforcements, the fraction is added at random
            troopAmount = enemynr / troopCount
            troopCount2 = Microsoft.VisualBasic.Int(troopAmount)
            troopAmount2 = troopAmount - troopCount2

            For x1 = 0 To ai.map.MapWidth
                For y1 = 0 To ai.map.MapHeight
                    If owner.Value(x1, y1) = 2 And troops.Value(x1, y1) > 0 Then
                        If enemySupply.Value(x1, y1) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            troops.Value(x1, y1) = troops.Value(x1, y1) + troopCount2
                            If Rnd() < troopAmount2 Then
                                troops.Value(x1, y1) = troops.Value(x1, y1) + 1
                            End If
                        End If
                    End If
                Next y1
            Next x1
        End If
    End Sub

    ''' <summary>
    ''' Friendly counterpart: VAR_REINFORCEMENTS_FRIENDLY is spread over friendly hexes that carry a
    ''' front id and have supply below the 50% range, whether they hold troops or not.
    ''' </summary>
    Public Sub CellularAutomatonGiveFriendlyReinforcements()
        'adds friendly reinforcements to friendly frontline hexes within supply range
        Dim troopAmount2 As Single
        Dim troopAmount As Single
        Dim troopCount As Integer
        Dim troopCount2 As Integer
        Dim friendlyReinforcements As Integer
        Dim encounts As Integer
        Dim x1, y1 As Integer

        encounts = 4

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            'no friendly reinforcements in limited calculation
            Exit Sub
        End If

        For x1 = 0 To ai.map.MapWidth
            For y1 = 0 To ai.map.MapHeight
                ' Unlike the enemy version, empty front hexes also receive a share.
                If frontline.Value(x1, y1) > 0 AndAlso owner.Value(x1, y1) = 1 AndAlso friendlySupply.Value(x1, y1) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    troopCount += 1
                End If
            Next y1
        Next x1

        friendlyReinforcements = ai.VAR_REINFORCEMENTS_FRIENDLY

        If troopCount > 0 Then

            If friendlyReinforcements <= 0 Then
                Exit Sub
            End If

            'spread the reinforcements, the fraction is added at random
            troopAmount = friendlyReinforcements / troopCount
            troopCount2 = Microsoft.VisualBasic.Int(troopAmount)
            troopAmount2 = troopAmount - troopCount2

            For x1 = 0 To ai.map.MapWidth
                For y1 = 0 To ai.map.MapHeight
                    If frontline.Value(x1, y1) > 0 AndAlso owner.Value(x1, y1) = 1 AndAlso friendlySupply.Value(x1, y1) < ai.VAR_SUPPLY_50PERCENT_RANGE Then

                        troops.Value(x1, y1) = troops.Value(x1, y1) + troopCount2
                        If (Rnd() < troopAmount2) Then
                            troops.Value(x1, y1) = troops.Value(x1, y1) + 1
                        End If
                    End If

                Next y1
            Next x1
        End If

    End Sub

    ''' <summary>
    ''' Clears the id of every frontline front none of whose hexes touches an enemy hex; runs only
    ''' in an unlimited world.
    ''' </summary>
    Public Sub CellularAutomatonRemoveFrontsWithoutFrontline(ByRef frontList As AIFrontList)
        'removes frontlines that are no longer next to the enemy
        Dim i As Integer
        Dim x, y, j As Integer
        Dim adjToEnemy As Integer
        Dim cnext As Coordinate

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            Exit Sub
        End If

        For i = 0 To frontList.Counter
            If frontList.Front(i).FrontType = 1 Then

                adjToEnemy = 0
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = frontList.Front(i).FrontID Then
                            'if an adjacent hex is enemy controlled the frontline is legit.
                            For j = 0 To 5
                                cnext = ai.TempHexNeighbour(x, y, j)
                                If owner.Value(cnext.x, cnext.y) = 2 Then
                                    adjToEnemy = 1
                                End If
                            Next j
                            ' The search stops at the first front hex with an enemy neighbour;
                            ' both Exit For statements leave the y and x loops.
                            If adjToEnemy = 1 Then Exit For
                        End If
                    Next y
                    If adjToEnemy = 1 Then Exit For
                Next x
                'if no front hex is next to the enemy remove the front
                If adjToEnemy = 0 Then
                    ' Every hex of the isolated front goes back to id 0.
                    For x = 0 To ai.map.MapWidth
                        For y = 0 To ai.map.MapHeight
                            If frontline.Value(x, y) = frontList.Front(i).FrontID Then frontline.Value(x, y) = 0
                        Next y
                    Next x
                End If

            End If
        Next i
    End Sub

    ''' <summary>
    ''' Pulls friendly troops out of the rear. Hexes off any front, or further than mindist from the
    ''' enemy, send their whole stack to the friendly hex within range that has the lowest enemy
    ''' distance × 10, divided by 5 when it is on the same front. Arrivals wait in incoming until
    ''' the end and sources are emptied, so a second pass finds nothing new and the loop stops.
    ''' </summary>
    Public Sub CellularAutomatonMoveTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        'moves friendly troops that are not at a front toward the hexes closest to the enemy

        Dim lowestpower, keyx, keyy, moving, dist As Integer
        Dim enemyDistance As AIMatrix = New AIMatrix(ai)
        Dim x, idx, x2, y, idy, y2 As Integer
        Dim groupatrange As Single = 0.2F
        Dim groupatranges As Integer = 5
        Dim movingTroops, cb, defvalxp As Integer
        Dim incoming As AIMatrix

        'distance to the enemy areas
        enemyDistance = owner.Clone
        ' Keeps only enemy hexes before expanding, so the values grow with distance from enemy
        ' territory.
        enemyDistance.SetAllValuesNotValueXTo(0, 2)
        enemyDistance.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)

        incoming = New AIMatrix(ai)
        Do
            moving = 0

            For x = limX To limX2
                For y = limY To limY2

                    ' Either condition is enough: a stack with no front id always moves, and a
                    ' front stack moves when it stands too far back.
                    If (frontline.Value(x, y) = 0 Or enemyDistance.Value(x, y) > mindist) AndAlso (troops.Value(x, y) > 0 And owner.Value(x, y) = 1) Then

                        lowestpower = 999999
                        keyx = -1
                        keyy = -1

                        For x2 = x - (range + 1) To x + (range + 1)
                            For y2 = y - (range + 1) To y + (range + 1)
                                idx = x2
                                idy = y2
                                If ai.map.MapLoop Then
                                    ' On looping maps x wraps: with MapWidth 99, -2 becomes 98 and
                                    ' 101 becomes 1.
                                    If idx < 0 Then idx = ai.map.MapWidth + 1 + idx
                                    If idx > ai.map.MapWidth Then idx -= ai.map.MapWidth + 1
                                End If
                                If idx >= limX And idy >= limY And idx <= limX2 And idy <= limY2 Then
                                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(idx, idy).LandscapeType).AIBlock < 1 Then
                                        dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, idx, idy, 0, 9999)

                                        If dist > 0 And dist <= range Then
                                            If owner.Value(idx, idy) = 1 Then
                                                defvalxp = enemyDistance.Value(idx, idy)
                                                defvalxp *= 10

                                                'hexes of the same front are preferred
                                                If frontline.Value(x, y) = frontline.Value(idx, idy) Then
                                                    ' Example: another front's hex with distance value 2
                                                    ' scores 20, while a same-front hex with value 4
                                                    ' scores 8, so the same-front hex wins.
                                                    defvalxp = defvalxp / 5
                                                End If

                                                If defvalxp < lowestpower Then
                                                    lowestpower = defvalxp
                                                    keyx = idx
                                                    keyy = idy
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next y2
                        Next x2

                        If keyx > -1 Then
                            movingTroops = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - movingTroops
                            incoming.Value(keyx, keyy) = incoming.Value(keyx, keyy) + movingTroops
                            moving = 1
                        End If
                    End If
                Next y
            Next x
            cb += 1

        Loop While moving > 0 And cb < 5

        For x = limX To limX2
            For y = limY To limY2
                ' Arrivals join only now, so no stack moves twice in one call.
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Enemy counterpart: stacks further than mindist from friendly territory move entirely to the
    ''' enemy hex within range with the lowest friendly distance × 100 + vp. The nearer hex wins,
    ''' and at equal distance the hex with lower vp wins.
    ''' </summary>
    Public Sub CellularAutomatonMoveEnemyTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        'moves enemy troops that are far from friendly areas toward them
        Dim lowestpower, keyx, keyy, moving, dist As Integer
        Dim friendlyDistance As AIMatrix = New AIMatrix(ai)
        Dim x, idx, x2, y, idy, y2 As Integer
        Dim groupatrange As Single = 0.2F
        Dim groupatranges As Integer = 5
        Dim movingTroops, cb As Integer
        Dim incoming As AIMatrix

        'distance to the friendly areas
        friendlyDistance = owner.Clone
        friendlyDistance.SetAllValuesNotValueXTo(0, 1)
        ' Distance grows outward from friendly hexes; 25 limits how far it is expanded.
        friendlyDistance.ExpandAndAddValueForAnyRegime(25, False, 9999, False)

        incoming = New AIMatrix(ai)
        Do
            moving = 0

            For x = limX To limX2
                For y = limY To limY2

                    If friendlyDistance.Value(x, y) > mindist AndAlso (troops.Value(x, y) > 0 And owner.Value(x, y) = 2) Then

                        lowestpower = 999999
                        keyx = -1
                        keyy = -1

                        For x2 = x - (range + 1) To x + (range + 1)
                            For y2 = y - (range + 1) To y + (range + 1)
                                idx = x2
                                idy = y2
                                If ai.map.MapLoop Then
                                    If idx < 0 Then idx = ai.map.MapWidth + 1 + idx
                                    If idx > ai.map.MapWidth Then idx -= ai.map.MapWidth + 1
                                End If
                                If idx >= limX And idy >= limY And idx <= limX2 And idy <= limY2 Then
                                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(idx, idy).LandscapeType).AIBlock < 1 Then

                                        dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, idx, idy, 0, 9999)

                                        If dist > 0 And dist <= range Then
                                            'closest to friendly areas, victory points as tie breaker
                                            If owner.Value(idx, idy) = 2 Then
                                                If friendlyDistance.Value(idx, idy) * 100 + vp.Value(idx, idy) < lowestpower Then
                                                    lowestpower = (friendlyDistance.Value(idx, idy) * 100) + vp.Value(idx, idy)
                                                    keyx = idx
                                                    keyy = idy
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next y2
                        Next x2

                        If keyx > -1 Then
                            movingTroops = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - movingTroops
                            incoming.Value(keyx, keyy) = incoming.Value(keyx, keyy) + movingTroops
                            moving = 1
                        End If

                    End If
                Next y
            Next x
            cb += 1

        Loop While moving > 0 And cb < 5

        ' Incoming is added over the whole map, though moves only target the rectangle.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Friendly spread-out. Every friendly stack of the front, or of all fronts when front is
    ''' Nothing, hands 40% of its troops (at least 1) to the reachable friendly hex with the lowest
    ''' score, which is its troop-to-pressure ratio minus its bottleneck value. It does so only when
    ''' that score, counting troops already sent there, is below its own ratio. There are up to five
    ''' passes; arrivals collect in reserveSF and join at the end, and empty hexes can be entered
    ''' only while changeCount lasts.
    ''' </summary>
    Public Sub CellularAutomatonSpreadOut(ByVal front As AIFront, ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        'each cell hands part of its troops to a nearby cell with a better ratio of troops to enemy pressure

        Dim newRatio, oldRatio, lowestNr, bestx, besty, Counter, moveValue As Integer
        Dim modif As AIMatrix = New AIMatrix(ai)
        Dim priorities As AIMatrix
        Dim frontNr, x, x2, x1, y, y2, y1, i2, changeCount, weakestValue As Integer
        Dim lossShare As Single = 0.4F
        Dim maxMove As Integer = 1
        Dim tloss As Integer
        Dim tempOwner As AIMatrix
        Dim checked As List(Of Integer)
        Dim tempTroop As AIMatrix
        Dim passCount, riverType, roadCounter As Integer
        Dim reserveSF, clone1 As AIMatrix
        Dim hexIndex, i, dir As Integer
        Dim nb As Coordinate
        Dim canmoveon As Boolean
        Dim riverTypeName As String
        Dim score As Integer

        frontNr = -1

        If limX = -1 Or (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then
            ' Pressure input: enemy troops averaged over 5 within the same regime, plus the actual
            ' troops, with 0 turned into 1, kept only on enemy hexes.
            tempTroop = troops.Clone
            'make tempTroop only for enemy troops
            tempTroop.RemoveValuesByNotMask(owner, 2)
            tempTroop = tempTroop.AverageValuesForSameRegime_Fast(5, owner, False, 2)
            If IsNothing(front) = False Then
                frontNr = front.FrontID
            End If
            tempTroop.AddValue(troops, 1)
            tempTroop.SetValueXToValueY(0, 1)
            tempTroop.RemoveValuesByNotMask(owner, 2)
        Else
            ' In a limited world the same input is built on a matrix the size of the rectangle and
            ' then written into a full-size copy of troops at the rectangle's offset.
            tempTroop = New AIMatrix(ai, limX2 - limX, limY2 - limY, limY, limX)
            tempOwner = New AIMatrix(ai, limX2 - limX, limY2 - limY, limY, limX)
            For x = 0 To limX2 - limX
                For y = 0 To limY2 - limY
                    tempTroop.Value(x, y) = troops.Value(limX + x, limY + y)
                    tempOwner.Value(x, y) = owner.Value(limX + x, limY + y)
                Next y
            Next x
            tempTroop.RemoveValuesByNotMask(tempOwner, 2)
            tempTroop = tempTroop.AverageValuesForSameRegime_Fast(5, tempOwner, False, 2)
            If IsNothing(front) = False Then
                frontNr = front.FrontID
            End If
            tempTroop.AddValueFromBigger(troops, 1)
            tempTroop.SetValueXToValueY(0, 1)
            tempTroop.RemoveValuesByNotMask(tempOwner, 2)
        End If

        If limX > -1 And Not (limX = 0 And limY = 0 And limX2 = ai.map.MapWidth And limY2 = ai.map.MapHeight) Then

            clone1 = tempTroop.Clone
            tempTroop = troops.Clone
            For x = 0 To limX2 - limX
                For y = 0 To limY2 - limY
                    tempTroop.Value(limX + x, limY + y) = clone1.Value(x, y)
                Next y
            Next x

        End If

        ' modif is the enemy pressure per hex and priorities the troop-to-pressure ratio in
        ' percent; both are built for frontNr.
        modif = ai.SetEnemyPressureMatrix(owner, tempTroop, frontline, frontNr, limX, limY, limX2, limY2)
        priorities = ai.SetRatioInPercentage(troops, modif, frontline, frontNr)
        ' The bottleneck adjustment is applied twice.
        priorities.RemoveValueByPercentage(friendlyBottleneck, 100)
        priorities.RemoveValueByPercentage(friendlyBottleneck, 100)
        reserveSF = New AIMatrix(ai)
        weakestValue = 9999
        changeCount = 9999

        ' changeCount limits how many empty hexes the front may newly occupy: its unit count
        ' (units.counter + 1), doubled when Product is 6 or more. Without a front it stays 9999,
        ' or 19998 after doubling.
        If frontNr > -1 Then
            'number of empty hexes that may be entered
            weakestValue = front.units.counter
            changeCount = weakestValue + 1
        End If

        If ai.game.data.Product >= 6 Then
            changeCount = changeCount * 2
        End If

        If changeCount < 0 Then changeCount = 0

        checked = New List(Of Integer)

        ' Positions are packed as x + y × (MapWidth + 1): with MapWidth 99, (5, 3) becomes 305 and
        ' is unpacked by Mod and integer division.
        i2 = ai.map.MapWidth + 1
        'list all positions that are occupied by our troops
        For x = limX To limX2
            For y = limY To limY2
                If owner.Value(x, y) = 1 AndAlso troops.Value(x, y) > 0 Then
                    If frontline.Value(x, y) = frontNr OrElse frontNr = -1 Then
                        ' Only stacks present at the start are sources; troops that arrive through
                        ' reserveSF don't spread further in this call.
                        checked.Add(x + y * i2)
                    End If
                End If
            Next y
        Next x

        Do
            Counter = 0

            For i = 0 To checked.Count - 1
                hexIndex = checked(i)
                x = (hexIndex Mod i2)
                y = (hexIndex \ i2)

                ' A source emptied in an earlier pass is skipped.
                If troops.Value(x, y) > 0 Then
                    lowestNr = 999999
                    bestx = -1
                    besty = -1

                    ' Range 1 takes the neighbour search below; larger ranges search a square box
                    ' trimmed by Distance.
                    If range > 1 Then

                        For x1 = x - (range + 1) To x + (range + 1)
                            For y1 = y - (range + 1) To y + (range + 1)
                                x2 = x1
                                y2 = y1
                                If ai.map.MapLoop Then
                                    If x2 < 0 Then x2 = ai.map.MapWidth + 1 + x2
                                    If x2 > ai.map.MapWidth Then x2 -= ai.map.MapWidth + 1
                                End If

                                If x2 >= 0 And y2 >= 0 And x2 <= ai.map.MapWidth And y2 <= ai.map.MapHeight Then

                                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(x2, y2).LandscapeType).AIBlock < 1 Then

                                        moveValue = ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999)
                                        ' HexFacing returns a 1-based side, hence the − 1 when
                                        ' indexing RoadType, RiverType and Bridge.
                                        riverType = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, x2, y2, 0)

                                        If riverType > -1 Then
                                            If roadsOnly = True Then
                                                If ai.game.data.MapObj(0).HexObj(x, y).RoadType(riverType - 1) = -1 Then
                                                    moveValue = 999
                                                ElseIf ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1) > -1 And ai.game.data.MapObj(0).HexObj(x, y).Bridge(riverType - 1) = False Then
                                                    'if crossing a river and not via bridge
                                                    moveValue = 999
                                                End If
                                            End If
                                            If moveValue < 999 And ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1) > -1 And ai.game.data.MapObj(0).HexObj(x, y).Bridge(riverType - 1) = False Then
                                                roadCounter = 0
                                                riverType = ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1)
                                                'larger rivers can only be crossed in later calls
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "minor") > 0 Then roadCounter = 2
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "medium") > 0 Then roadCounter = 4
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "major") > 0 Then roadCounter = 6
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "xl") > 0 Then roadCounter = 8
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "frozen") > 0 Then roadCounter = 0
                                                ' callNumber gates unbridged river crossings by
                                                ' name: minor needs 2, medium 4, major 6, xl 8, and
                                                ' frozen none. For example, callNumber 3 may cross a
                                                ' minor river but not a medium one. Rivers whose
                                                ' names contain none of these are always crossable.
                                                If callNumber < roadCounter Then moveValue = 999
                                            End If

                                        End If

                                        ' And binds tighter than Or: a target is either within
                                        ' range on this front (or any front when frontNr is -1),
                                        ' or an adjacent hex without a front id.
                                        If moveValue > 0 And moveValue <= range And (frontline.Value(x2, y2) = frontNr Or frontNr = -1) Or frontline.Value(x2, y2) < 1 And moveValue = 1 Then

                                            If owner.Value(x2, y2) = 1 Then
                                                ' Lower scores win; subtracting friendlyBottleneck
                                                ' makes bottleneck hexes look more in need.
                                                If modif.Value(x2, y2) > 0 And priorities.Value(x2, y2) - friendlyBottleneck.Value(x2, y2) < lowestNr Then
                                                    If friendlySupply.Value(x2, y2) < 9999 Then
                                                        ' Once changeCount reaches 0, only hexes that hold
                                                        ' troops or already have arrivals pending qualify.
                                                        If changeCount > 0 Or troops.Value(x2, y2) + reserveSF.Value(x2, y2) > 0 Then
                                                            lowestNr = priorities.Value(x2, y2) - friendlyBottleneck.Value(x2, y2)
                                                            bestx = x2
                                                            besty = y2
                                                        Else
                                                            x2 = x2
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                'neutral or enemy hex
                                                x2 = x2
                                            End If

                                        End If

                                    End If
                                End If
                            Next y1
                        Next x1

                    Else

                        'search the neighbours
                        For dir = 0 To 5
                            nb = ai.TempHexNeighbour(x, y, dir)
                            If nb.onmap Then
                                x2 = nb.x
                                y2 = nb.y
                                If ai.game.data.LandscapeTypeObj(ai.map.HexObj(x2, y2).LandscapeType).AIBlock < 1 Then

                                    canmoveon = True

                                    If roadsOnly = True Then
                                        If ai.game.data.MapObj(0).HexObj(x, y).RoadType(dir) = -1 Then
                                            canmoveon = False
                                        ElseIf ai.game.data.MapObj(0).HexObj(x, y).RiverType(dir) > -1 AndAlso ai.game.data.MapObj(0).HexObj(x, y).Bridge(dir) = False Then
                                            'if crossing a river and not via bridge
                                            canmoveon = False
                                        End If
                                    End If

                                    If canmoveon AndAlso ai.game.data.MapObj(0).HexObj(x, y).RiverType(dir) > -1 AndAlso ai.game.data.MapObj(0).HexObj(x, y).Bridge(dir) = False Then
                                        roadCounter = 0
                                        riverType = ai.game.data.MapObj(0).HexObj(x, y).RiverType(dir)
                                        riverTypeName = ai.game.data.RiverTypeObj(riverType).Name.ToLower
                                        'larger rivers can only be crossed in later calls
                                        If InStr(riverTypeName, "minor") > 0 Then roadCounter = 2
                                        If InStr(riverTypeName, "medium") > 0 Then roadCounter = 4
                                        If InStr(riverTypeName, "major") > 0 Then roadCounter = 6
                                        If InStr(riverTypeName, "xl") > 0 Then roadCounter = 8
                                        If InStr(riverTypeName, "frozen") > 0 Then roadCounter = 0
                                        If callNumber < roadCounter Then canmoveon = False
                                    End If

                                    If canmoveon Then
                                        If frontline.Value(x2, y2) = frontNr OrElse frontNr = -1 OrElse frontline.Value(x2, y2) < 1 Then
                                            ' Neighbour targets must be friendly, under enemy
                                            ' pressure and reached by supply.
                                            If owner.Value(x2, y2) = 1 AndAlso modif.Value(x2, y2) > 0 AndAlso friendlySupply.Value(x2, y2) < 9999 Then
                                                If changeCount > 0 OrElse troops.Value(x2, y2) + reserveSF.Value(x2, y2) > 0 Then
                                                    score = priorities.Value(x2, y2) - friendlyBottleneck.Value(x2, y2)
                                                    If score < lowestNr Then
                                                        lowestNr = score
                                                        bestx = x2
                                                        besty = y2
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next dir
                    End If

                    If bestx > -1 Then
                        ' Pending arrivals are added, so a target that already received troops in
                        ' this call looks less in need.
                        newRatio = lowestNr + reserveSF.Value(bestx, besty)
                        oldRatio = priorities.Value(x, y)
                        If newRatio < oldRatio Then
                            'entering an empty hex
                            If troops.Value(bestx, besty) + reserveSF.Value(bestx, besty) < 1 Then
                                ' Entering an empty hex spends one unit of changeCount.
                                changeCount -= 1
                            End If

                            ' Example: 10 troops move 4; 2 troops move CInt(0.8) = 1; a single
                            ' troop moves 1, because 0.4 rounds to 0 and is lifted to the minimum.
                            tloss = lossShare * troops.Value(x, y)
                            If tloss < maxMove Then
                                If troops.Value(x, y) >= maxMove Then
                                    tloss = maxMove
                                Else
                                    tloss = troops.Value(x, y)
                                End If
                            End If

                            ' A target without a front id joins the spreading front, or the
                            ' source's front when spreading for all fronts.
                            If frontline.Value(bestx, besty) = 0 And frontNr > -1 Then
                                frontline.Value(bestx, besty) = frontNr
                            ElseIf frontline.Value(bestx, besty) = 0 And frontline.Value(x, y) > 0 Then
                                frontline.Value(bestx, besty) = frontline.Value(x, y)
                            End If

                            troops.Value(x, y) = troops.Value(x, y) - tloss
                            reserveSF.Value(bestx, besty) = reserveSF.Value(bestx, besty) + tloss

                            'update the ratios of both hexes
                            If modif.Value(x, y) = 0 Then
                                priorities.Value(x, y) = 999
                            Else
                                ' The source ratio is recomputed from what it keeps, so it may
                                ' still move troops in the next pass.
                                priorities.Value(x, y) = 100 * (troops.Value(x, y) / modif.Value(x, y))
                            End If
                            If modif.Value(bestx, besty) = 0 Then
                                priorities.Value(bestx, besty) = 999
                            Else
                                ' The target's ratio counts pending arrivals, matching how
                                ' newRatio is formed.
                                priorities.Value(bestx, besty) = 100 * ((troops.Value(bestx, besty) + reserveSF.Value(bestx, besty)) / modif.Value(bestx, besty))
                            End If

                            Counter = 1
                        End If
                    End If
                End If
            Next i
            passCount += 1

        Loop While Counter > 0 And passCount < 5

        For x = limX To limX2
            For y = limY To limY2
                ' Arrivals join after all passes, inside the rectangle only.
                troops.Value(x, y) = troops.Value(x, y) + reserveSF.Value(x, y)
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Retreats a front. Each of its friendly stacks moves entirely to the friendly hex within
    ''' MAX_NUMBER_OF_STEPS whose supply-route value plus the troops already sent there is lowest,
    ''' if that beats its own route value. Arrivals wait in incoming; since sources are emptied, a
    ''' pass after one with moves finds nothing and the loop stops. Negative troops are cleared at
    ''' the end.
    ''' </summary>
    Public Sub CellularAutomatonFallBack(ByVal front As AIFront, ByVal MAX_NUMBER_OF_STEPS As Integer)
        'retreats the troops of a front along the supply route
        Dim lowestpower, lowestpowerx, lowestpowery, moving, dist As Integer
        Dim pressure As AIMatrix = New AIMatrix(ai)
        Dim ratio As AIMatrix
        Dim x, x1, y, y1 As Integer
        Dim preferences As Single = 0.2F
        Dim gate As Integer = 99999
        Dim movingTroops, cb As Integer
        Dim incoming As AIMatrix

        ' Pressure and ratio limit which stacks move, through the gate test below.
        pressure = ai.SetEnemyPressureMatrix(owner, troops, frontline, front.FrontID, limX, limY, limX2, limY2)
        ratio = ai.SetRatioInPercentage(troops, pressure, frontline, front.FrontID)

        incoming = New AIMatrix(ai)

        Do
            moving = 0

            For x = limX To limX2
                For y = limY To limY2
                    ' The gate is 99999, so any stack of the front whose ratio is below that value
                    ' may move.
                    If (frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1) AndAlso (troops.Value(x, y) > 0 And ratio.Value(x, y) < gate) Then

                        'retreat towards supply
                        lowestpower = friendlySupplyRoute.Value(x, y)
                        ' The starting bar is the hex's own route value, so a stack only moves to
                        ' a hex closer to supply.
                        lowestpowerx = -1
                        lowestpowery = -1

                        For x1 = x - MAX_NUMBER_OF_STEPS To x + MAX_NUMBER_OF_STEPS
                            For y1 = y - MAX_NUMBER_OF_STEPS To y + MAX_NUMBER_OF_STEPS
                                If x1 >= 0 And y1 >= 0 And x1 <= ai.map.MapWidth And y1 <= ai.map.MapHeight Then
                                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(x1, y1).LandscapeType).AIBlock < 1 Then
                                        dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, x1, y1, 0, 9999)

                                        If dist > 0 And dist <= MAX_NUMBER_OF_STEPS Then
                                            If owner.Value(x1, y1) = 1 Then
                                                ' Troops already sent count against a target: a
                                                ' route value of 5 with 10 incoming scores 15 and
                                                ' loses to an empty hex at 8.
                                                If friendlySupplyRoute.Value(x1, y1) + incoming.Value(x1, y1) < lowestpower And Not (x1 = x And y1 = y) Then
                                                    lowestpower = friendlySupplyRoute.Value(x1, y1) + incoming.Value(x1, y1)
                                                    lowestpowerx = x1
                                                    lowestpowery = y1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next y1
                        Next x1

                        ' No hex beat the own route value, so the stack stays.
                        If lowestpowerx > -1 Then
                            movingTroops = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - movingTroops
                            If 0 > troops.Value(x, y) Then
                                troops.Value(x, y) = 0
                            End If
                            incoming.Value(lowestpowerx, lowestpowery) = incoming.Value(lowestpowerx, lowestpowery) + movingTroops

                            'update the ratios of both hexes
                            If pressure.Value(x, y) = 0 Then
                                ratio.Value(x, y) = 999
                            Else
                                ratio.Value(x, y) = 100 * (troops.Value(x, y) / pressure.Value(x, y))
                            End If
                            If pressure.Value(lowestpowerx, lowestpowery) = 0 Then
                                ratio.Value(lowestpowerx, lowestpowery) = 999
                            Else
                                ratio.Value(lowestpowerx, lowestpowery) = 100 * ((troops.Value(lowestpowerx, lowestpowery) + movingTroops) / pressure.Value(lowestpowerx, lowestpowery))
                            End If
                            moving = 1
                        End If
                    End If
                Next y
            Next x
            cb += 1

        Loop While moving > 0 And cb < MAX_NUMBER_OF_STEPS

        ' Negative values left by earlier losses are cleared before arrivals are added.
        For x = limX To limX2
            For y = limY To limY2
                If 0 > troops.Value(x, y) Then
                    troops.Value(x, y) = 0
                End If
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Enemy spread-out. Each enemy stack sends 40% of its troops, at least 5, toward the enemy hex
    ''' in range with the lowest ratio of troops to friendly pressure, weighted by the bottleneck
    ''' difference. Unlike the friendly version, sources are rescanned each pass, for up to 20
    ''' passes. Arrivals wait in incoming and join at the end.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut(ByVal range As Integer, Optional ByRef roadsOnly As Boolean = False, Optional ByRef callNumber As Integer = 99)
        'spreads enemy troops toward hexes with a better ratio of troops to friendly pressure

        Dim lowestNr, bestx, besty, moved, moveValue As Integer
        Dim ratio As AIMatrix
        Dim friendlyPressure As AIMatrix = New AIMatrix(ai)
        Dim x, x2, x1, y, y2, y1 As Integer
        Dim moveShare As Single = 0.4F
        Dim maxMove As Integer = 5
        Dim troopsToMove As Integer
        Dim bottleneckWeight As Single
        Dim cb, riverType, requiredCallNumber As Integer
        Dim incoming As AIMatrix

        ' Friendly pressure on each enemy hex within the rectangle; the ratio turns it into troops
        ' per pressure in percent.
        friendlyPressure = ai.SetFriendlyPressureMatrix(owner, troops, limX, limY, limX2, limY2)
        ratio = ai.SetRatioForEnemyInPercentage(troops, friendlyPressure, owner)

        incoming = New AIMatrix(ai)

        Do
            moved = 0

            For x = limX To limX2

                For y = limY To limY2

                    ' Every enemy stack with troops is a source, checked again in each pass.
                    If owner.Value(x, y) = 2 AndAlso troops.Value(x, y) > 0 Then

                        lowestNr = 999999
                        bestx = -1
                        besty = -1

                        For x1 = x - (range + 1) To x + (range + 1)
                            For y1 = y - (range + 1) To y + (range + 1)
                                x2 = x1
                                y2 = y1
                                If ai.map.MapLoop Then
                                    If x2 < 0 Then x2 = ai.map.MapWidth + 1 + x2
                                    If x2 > ai.map.MapWidth Then x2 -= ai.map.MapWidth + 1
                                End If

                                If x2 >= 0 And y2 >= 0 And x2 <= ai.map.MapWidth And y2 <= ai.map.MapHeight Then

                                    If ai.game.data.LandscapeTypeObj(ai.map.HexObj(x2, y2).LandscapeType).AIBlock < 1 Then

                                        moveValue = ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999)
                                        riverType = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, x2, y2, 0)

                                        If riverType > -1 Then
                                            If roadsOnly = True Then
                                                If ai.game.data.MapObj(0).HexObj(x, y).RoadType(riverType - 1) = -1 Then
                                                    moveValue = 999
                                                ElseIf ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1) > -1 And ai.game.data.MapObj(0).HexObj(x, y).Bridge(riverType - 1) = False Then
                                                    'if crossing a river and not via bridge
                                                    moveValue = 999
                                                End If
                                            End If
                                            If moveValue < 999 And ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1) > -1 And ai.game.data.MapObj(0).HexObj(x, y).Bridge(riverType - 1) = False Then
                                                requiredCallNumber = 0
                                                riverType = ai.game.data.MapObj(0).HexObj(x, y).RiverType(riverType - 1)
                                                'larger rivers can only be crossed in later calls
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "minor") > 0 Then requiredCallNumber = 2
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "medium") > 0 Then requiredCallNumber = 4
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "major") > 0 Then requiredCallNumber = 6
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "xl") > 0 Then requiredCallNumber = 8
                                                If InStr(ai.game.data.RiverTypeObj(riverType).Name.ToLower, "frozen") > 0 Then requiredCallNumber = 0
                                                If callNumber < requiredCallNumber Then moveValue = 999
                                            End If

                                        End If

                                        ' Only enemy hexes with a ratio above 0 can receive
                                        ' troops.
                                        If moveValue > 0 And moveValue <= range AndAlso (owner.Value(x2, y2) = 2 And ratio.Value(x2, y2) > 0) Then

                                            'prefer hexes with a higher friendly bottleneck
                                            riverType = friendlyBottleneck.Value(x2, y2) - friendlyBottleneck.Value(x, y)
                                            If riverType > 10 Then riverType = 10
                                            If riverType < -10 Then riverType = -10
                                            bottleneckWeight = 10
                                            If riverType > 0 Then bottleneckWeight += riverType / 1.25F
                                            If riverType < 0 Then bottleneckWeight -= Math.Abs(riverType) / 1.25F

                                            If ratio.Value(x2, y2) * 100 / bottleneckWeight < lowestNr Then
                                                lowestNr = ratio.Value(x2, y2) * 100 / bottleneckWeight
                                                bestx = x2
                                                besty = y2
                                            End If

                                        End If
                                    End If
                                End If
                            Next y1
                        Next x1

                        ' A stack moves only while the target's pending arrivals plus 40% of its
                        ' own ratio stay below the remaining 60%: with a source ratio of 200,
                        ' incoming at the target must be below 40.
                        If bestx > -1 AndAlso incoming.Value(bestx, besty) + CInt(moveShare * ratio.Value(x, y)) < ratio.Value(x, y) - CInt(moveShare * ratio.Value(x, y)) Then

                            ' Example: 20 troops move 8; 3 troops move 3, since a stack smaller
                            ' than maxMove sends everything.
                            troopsToMove = moveShare * troops.Value(x, y)
                            If troopsToMove < maxMove Then
                                If troops.Value(x, y) >= maxMove Then
                                    troopsToMove = maxMove
                                Else
                                    troopsToMove = troops.Value(x, y)
                                End If
                            End If

                            ' The source keeps the rest and can send again in the next pass.
                            troops.Value(x, y) = troops.Value(x, y) - troopsToMove
                            incoming.Value(bestx, besty) = incoming.Value(bestx, besty) + troopsToMove

                            'update the ratios of both hexes
                            If friendlyPressure.Value(x, y) = 0 Then
                                ratio.Value(x, y) = 999
                            Else
                                ratio.Value(x, y) = (100 * (troops.Value(x, y) / friendlyPressure.Value(x, y)))
                            End If
                            If friendlyPressure.Value(bestx, besty) = 0 Then
                                ratio.Value(bestx, besty) = 999
                            Else
                                ' The target's ratio includes pending arrivals, so the next source
                                ' sees it as better filled.
                                ratio.Value(bestx, besty) = (100 * ((troops.Value(bestx, besty) + incoming.Value(bestx, besty)) / friendlyPressure.Value(bestx, besty)))
                            End If

                            moved = 1

                        End If
                    End If
                Next y
            Next x
            cb += 1

        Loop While moved > 0 And cb < 20

        For x = limX To limX2
            For y = limY To limY2
                ' Arrivals join after all passes, so no enemy troops are moved twice through the
                ' same arrival within one call.
                troops.Value(x, y) = troops.Value(x, y) + incoming.Value(x, y)
            Next y
        Next x
    End Sub


End Class
