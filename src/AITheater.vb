' Holds one front's AI planning state as grid matrices over a rectangular window of the map,
' together with per-unit move-cost and move-origin arrays and a move list. An Initialize routine
' builds the owner, front-area, enemy-distance and retreat-backup grids for that window, then
' calls SetMoveCost, and finally snapshots origOwner (and usually origEnemyDistance). Clone makes
' a new theater that keeps the analysis grids and move arrays but rebuilds Owner, enemyDistance
' and allTroops from the orig snapshots and zeroes Score, so every copy starts from the
' initialized baseline. Local cell (x, y) is read as map hex (x + Left, y + Top).
Partial Public Class AITheater
    Public ai As DC2AIClass
    Public map As MapClass

    Public front As AIFront
    Public frontList As AIFrontList

    ''' <summary>
    ''' Set by ai.SetFrontAreaMatrix in every Initialize routine except InitializeNavy, which leaves
    ''' it as it was; InitializeAir and InitializeAirTransport narrow it further, while
    ''' InitializeEngineer and InitializeOrg widen it.
    ''' </summary>
    Public FrontArea As AIMatrix

    Public origFrontArea As AIMatrix
    Public enemySupplyOwnFront As AIMatrix

    ''' <summary>
    ''' Working owner grid. Initialize routines fill it from ai.SetOwnerMatrix, but Clone rebuilds
    ''' it from origOwner, so a copy never picks up changes made to the source's Owner after
    ''' initialization.
    ''' </summary>
    Public Owner As AIMatrix
    Public origAllTroops As AIMatrix
    ''' <summary>
    ''' Baseline snapshot of Owner, taken as the last step of each Initialize routine; Clone must
    ''' find it set because it calls Clone on it.
    ''' </summary>
    Public origOwner As AIMatrix
    Public troopsMove As AIMatrix
    Public enemyUnitDistance As AIMatrix
    ''' <summary>
    ''' Baseline of enemyDistance that Clone copies and then uses to rebuild the copy's
    ''' enemyDistance.
    ''' </summary>
    Public origEnemyDistance As AIMatrix
    Public enemyDistance As AIMatrix

    Public FriendlySupply As AIMatrix
    Public friendlySupplyIdeal As AIMatrix
    Public enemyPressureFull As AIMatrix
    Public enemySupply As AIMatrix
    Public enemySupplyIdeal As AIMatrix
    Public FriendlyBottleneckIdeal As AIMatrix
    Public FriendlyBottleneck As AIMatrix
    Public ForceRatio As AIMatrix
    Public troopsstrength As AIMatrix
    Public Advance As AIMatrix
    Public EnemyPressure As AIMatrix
    Public TroopsReach As AIMatrix
    Public ShortenFront As AIMatrix
    Public FrontAreaForAttack As AIMatrix
    Public frontAreaForExtraDefend As AIMatrix
    Public vpMatrix As AIMatrix
    Public FriendlySupplyAfterEnemyMove As AIMatrix
    Public EnemyBottleneck As AIMatrix
    Public EnemyBottleneckOwnFrontOnly As AIMatrix
    Public FriendlyBottleneckIdealOwnFrontOnly As AIMatrix

    ''' <summary>
    ''' Clone does not copy this grid; it rebuilds it from origAllTroops instead, so origAllTroops
    ''' must be set before any Clone call.
    ''' </summary>
    Public allTroops As AIMatrix
    Public newOwner As AIMatrix

    Public origAdvance As AIMatrix
    Public schwerpunktMatrix As AIMatrix
    Public spreadMatrixFriendly As AIMatrix
    Public spreadMatrixFriendlyFull As AIMatrix
    Public spreadMatrixEnemy As AIMatrix
    Public spreadMatrixEnemyFull As AIMatrix
    Public retreatBackup As AIMatrix

    ''' <summary>
    ''' The second index always runs 0 to 5, six entries per unit; Clone copies each cell together
    ''' with the matching MoveFromAttack cell.
    ''' </summary>
    Public MoveCostAttack(,) As AIMatrix
    Public MoveTempLos() As AIMatrix
    Public MoveCostArtAttack(,) As AIMatrix
    Public MoveFromAttack(,) As AICoordinateMatrix
    Public MoveFromArtAttack(,) As AICoordinateMatrix
    ''' <summary>
    ''' Clone uses this array's upper bound to copy MoveTempLos, directInterceptFire and
    ''' MoveFromMove as well, so all four must have the same length.
    ''' </summary>
    Public MoveCostMove() As AIMatrix
    Public MoveCostArtMove() As AIMatrix
    Public MoveCostOrgMove() As AIMatrix
    Public MoveFromMove() As AICoordinateMatrix
    Public MoveFromArtMove() As AICoordinateMatrix
    Public MoveFromOrgMove() As AICoordinateMatrix
    Public directInterceptFire() As Integer

    ''' <summary>
    ''' Indexed 0 to EnemyUnitCounter and kept parallel to EnemyUnitId, which gives the enemy unit
    ''' for each entry.
    ''' </summary>
    Public EnemyMoveCost() As AIMatrix
    Public EnemyUnitId() As Integer
    ''' <summary>
    ''' -1 means no enemy units are recorded; Clone then skips the enemy arrays.
    ''' </summary>
    Public EnemyUnitCounter As Integer = -1
    Public EnemyMoveLimit As AIMatrix
    Public BaseEnemyMoveLimit As AIMatrix
    ''' <summary>
    ''' Six entries, 0 to 5; Clone copies each element into the copy's own array.
    ''' </summary>
    Public enemyMoveFrom(5) As AIMatrix

    Public riverLineSegment As AIMatrix
    Public riverLineSegmentForce As Integer
    Public enemyUnitsInFrontArea As Integer

    Public MoveList As AIMoveList
    ''' <summary>
    ''' Set from front.UnitCountRatio by the constructor, but Clone always leaves it at 0 in the
    ''' copy.
    ''' </summary>
    Public Score As Integer

    Public initEncRatio3 As Single
    Public initEncRatio1 As Single
    Public initEncRatio2 As Single
    Public initEncRatio4 As Single
    Public initEncRatio5 As Single
    Public initEncRatio6 As Single
    Public initEncRatio7 As Single
    Public initEncRatio8 As Single
    Public InitTotalTroops As Integer
    Public initFrontTroops As Integer
    Public InitHexes As Integer
    Public initHexesTot As Integer
    Public initOrigEnemyUnits As Integer

    Dim finalHexes As Integer
    Dim finalHexesTot As Integer
    Dim finalEncRatio1 As Single
    Dim finalEncRatio3 As Single
    Dim finalEncRatio2 As Single
    Dim finalEncRatio4 As Single
    Dim finalEncRatio5 As Single
    Dim finalEncRatio6 As Single
    Dim finalOrigEnemyUnits As Integer

    Public currentVP As Integer

    Public triedX As Integer
    Public triedY As Integer

    ''' <summary>
    ''' Window offsets and extents: local cell (x, y) maps to hex (x + Left, y + Top), and the loops
    ''' run 0 to Width and 0 to Height inclusive.
    ''' </summary>
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
    Public Width As Integer
    Public Height As Integer

    Public LowestRetreatModifierAllowed As Integer

    Public logString As String = "nada"

    Private remember_extraAp As Integer
    Private remember_maxAp As Integer
    Private remember_front2mode As Boolean
    Private remember_totalUnitCounter As Integer
    Private remember_unitCounter As Integer
    Private remember_unitArtCounter As Integer
    Private remember_unitOrgCounter As Integer
    Private remember_unit_FirstSFAp(1) As Integer
    Private remember_unitArt_FirstSFAp(1) As Integer
    Private remember_unitOrg_FirstSFAp(1) As Integer

    Private remember_enemyUnitCounter As Integer
    Private remember_enemyUnitId(1) As Integer
    Private remember_enemyUnitX(1) As Integer
    Private remember_enemyUnitY(1) As Integer

    Public tookNonFriendlyHex As Boolean

    ''' <summary>
    ''' Clone hands this plan and structuredOrigin to the copy as they are, with no Clone call.
    ''' </summary>
    Public structuredPlan As DC5ManeuverPlan = Nothing
    Public structuredOrigin As String = ""


    ''' <summary>
    ''' Ties the theater to the AI, map 0 and one front, then picks a starting Score from the
    ''' front's unit-count ratio: a higher ratio gives a lower score.
    ''' </summary>
    Public Sub New(ByVal tai As DC2AIClass, ByVal tfront As AIFront, ByVal tfrontList As AIFrontList)
        ai = tai
        map = ai.game.Data.MapObj(0)
        MoveList = New AIMoveList

        front = tfront
        frontList = tfrontList
        ' 125 is always replaced, because both tier chains below end in an Else.
        Score = 125
        If front.FrontID = 5942 Then
            Score = Score
        End If
        ' Defensive fronts score higher in the low-ratio tiers. For example, a ratio of 0.6 gives
        ' 130 when defensive and 120 otherwise, and a ratio of 0.05 gives 200 against 160. At
        ' ratios above 3 both give 20.
        If front.Stance = DC2Enumerations.FrontStance.Defensive Then
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 180
            Else
                Score = 200
            End If
        Else
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 40
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 70
            ElseIf front.UnitCountRatio > 1 Then
                Score = 80
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 150
            Else
                Score = 160
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds a new theater through the constructor and gives it the same front and list. It then
    ''' copies the analysis state, but restores the ownership, distance and troop grids from the
    ''' orig snapshots rather than their current working values.
    ''' </summary>
    Public Function Clone() As AITheater
        Dim temp As New AITheater(ai, front, frontList)
        temp.MoveList = MoveList.Clone
        temp.Advance = Advance
        temp.origAdvance = origAdvance
        temp.TroopsReach = TroopsReach
        temp.schwerpunktMatrix = schwerpunktMatrix
        temp.retreatBackup = retreatBackup
        temp.riverLineSegmentForce = riverLineSegmentForce
        temp.riverLineSegment = riverLineSegment
        temp.FrontArea = FrontArea
        temp.FrontAreaForAttack = FrontAreaForAttack
        temp.frontAreaForExtraDefend = frontAreaForExtraDefend

        temp.troopsstrength = troopsstrength
        temp.troopsMove = troopsMove
        temp.ForceRatio = ForceRatio
        ' EnemyPressure goes through its own Clone while the grids around it are assigned
        ' directly, so changes to the copy's EnemyPressure stay out of this theater's.
        temp.EnemyPressure = EnemyPressure.Clone
        temp.enemyPressureFull = enemyPressureFull
        temp.enemySupply = enemySupply
        temp.enemySupplyIdeal = enemySupplyIdeal
        temp.enemySupplyOwnFront = enemySupplyOwnFront
        temp.FriendlySupply = FriendlySupply
        temp.friendlySupplyIdeal = friendlySupplyIdeal
        temp.FriendlySupplyAfterEnemyMove = FriendlySupplyAfterEnemyMove
        temp.FriendlyBottleneck = FriendlyBottleneck
        temp.FriendlyBottleneckIdeal = FriendlyBottleneckIdeal
        temp.EnemyBottleneck = EnemyBottleneck
        temp.LowestRetreatModifierAllowed = LowestRetreatModifierAllowed
        temp.vpMatrix = vpMatrix
        temp.EnemyBottleneckOwnFrontOnly = EnemyBottleneckOwnFrontOnly
        temp.FriendlyBottleneckIdealOwnFrontOnly = FriendlyBottleneckIdealOwnFrontOnly


        Dim i, j As Integer
        ' Per-unit arrays are copied only when the front has units (counter > -1), because the
        ' copy reads their bounds through GetUpperBound.
        If front.units.counter > -1 Then
            ' Each array gets a fresh slot array for the copy, so the copy can refill slots
            ' without touching this theater's arrays.
            ReDim temp.MoveCostMove(MoveCostMove.GetUpperBound(0))
            ReDim temp.MoveTempLos(MoveTempLos.GetUpperBound(0))
            ReDim temp.directInterceptFire(directInterceptFire.GetUpperBound(0))
            ReDim temp.MoveFromMove(MoveCostMove.GetUpperBound(0))
            For i = 0 To MoveCostMove.GetUpperBound(0)
                temp.directInterceptFire(i) = directInterceptFire(i)
                temp.MoveTempLos(i) = MoveTempLos(i)
                temp.MoveCostMove(i) = MoveCostMove(i)
                temp.MoveFromMove(i) = MoveFromMove(i)
            Next

            ' The attack arrays are sized to six directions (0 to 5) in the second dimension,
            ' matching the fixed inner loop.
            ReDim temp.MoveCostAttack(MoveCostAttack.GetUpperBound(0), 5)
            ReDim temp.MoveFromAttack(MoveCostAttack.GetUpperBound(0), 5)
            For i = 0 To MoveCostAttack.GetUpperBound(0)
                For j = 0 To 5
                    temp.MoveCostAttack(i, j) = MoveCostAttack(i, j)
                    temp.MoveFromAttack(i, j) = MoveFromAttack(i, j)
                Next
            Next
        End If
        ' The enemy arrays are copied only when enemy units are recorded. Otherwise the copy keeps
        ' the constructor's default of -1 and has no enemy arrays.
        If EnemyUnitCounter > -1 Then
            temp.EnemyUnitCounter = EnemyUnitCounter
            ReDim temp.EnemyMoveCost(temp.EnemyUnitCounter)
            ReDim temp.EnemyUnitId(temp.EnemyUnitCounter)
            For i = 0 To temp.EnemyUnitCounter
                temp.EnemyUnitId(i) = EnemyUnitId(i)
                temp.EnemyMoveCost(i) = EnemyMoveCost(i)
            Next
            temp.BaseEnemyMoveLimit = BaseEnemyMoveLimit
        End If
        temp.enemyUnitsInFrontArea = enemyUnitsInFrontArea
        If front.artUnits.counter > -1 Then
            ReDim temp.MoveCostArtMove(MoveCostArtMove.GetUpperBound(0))
            ReDim temp.MoveFromArtMove(MoveCostArtMove.GetUpperBound(0))
            For i = 0 To MoveCostArtMove.GetUpperBound(0)
                temp.MoveCostArtMove(i) = MoveCostArtMove(i)
                temp.MoveFromArtMove(i) = MoveFromArtMove(i)
            Next
            ReDim temp.MoveCostArtAttack(MoveCostArtAttack.GetUpperBound(0), 5)
            ReDim temp.MoveFromArtAttack(MoveCostArtAttack.GetUpperBound(0), 5)
            For i = 0 To MoveCostArtAttack.GetUpperBound(0)
                For j = 0 To 5
                    temp.MoveCostArtAttack(i, j) = MoveCostArtAttack(i, j)
                    temp.MoveFromArtAttack(i, j) = MoveFromArtAttack(i, j)
                Next
            Next
        End If
        If front.orgUnits.counter > -1 Then
            ReDim temp.MoveCostOrgMove(MoveCostOrgMove.GetUpperBound(0))
            ReDim temp.MoveFromOrgMove(MoveCostOrgMove.GetUpperBound(0))
            For i = 0 To MoveCostOrgMove.GetUpperBound(0)
                temp.MoveCostOrgMove(i) = MoveCostOrgMove(i)
                temp.MoveFromOrgMove(i) = MoveFromOrgMove(i)
            Next
        End If
        If Not IsNothing(BaseEnemyMoveLimit) Then
            temp.BaseEnemyMoveLimit = BaseEnemyMoveLimit
        End If
        ' Always copies all six slots, whatever the unit counts are.
        For i = 0 To 5
            temp.enemyMoveFrom(i) = enemyMoveFrom(i)
        Next

        temp.Score = Score
        temp.InitTotalTroops = InitTotalTroops
        temp.initFrontTroops = initFrontTroops
        temp.Left = Left
        temp.Right = Right
        temp.Bottom = Bottom
        temp.Top = Top
        temp.Width = Width
        temp.Height = Height
        temp.initEncRatio3 = initEncRatio3
        temp.initEncRatio4 = initEncRatio4
        temp.initEncRatio1 = initEncRatio1
        temp.initEncRatio2 = initEncRatio2
        temp.initEncRatio5 = initEncRatio5
        temp.initEncRatio6 = initEncRatio6
        temp.initEncRatio7 = initEncRatio7
        temp.initEncRatio8 = initEncRatio8
        temp.initOrigEnemyUnits = initOrigEnemyUnits
        temp.InitHexes = InitHexes
        temp.initHexesTot = initHexesTot
        temp.currentVP = currentVP
        ' These Clone calls need origOwner, origEnemyDistance, origAllTroops and enemyUnitDistance
        ' to be set by an earlier Initialize step.
        temp.origOwner = origOwner.Clone
        temp.origEnemyDistance = origEnemyDistance.Clone
        temp.origAllTroops = origAllTroops.Clone
        temp.enemyUnitDistance = enemyUnitDistance.Clone
        ' The copy's working Owner, enemyDistance and allTroops come from its own fresh orig
        ' clones, so they start at the baseline and are separate objects from the copy's orig
        ' grids.
        temp.Owner = origOwner.Clone
        temp.enemyDistance = temp.origEnemyDistance.Clone
        temp.allTroops = temp.origAllTroops.Clone
        temp.structuredPlan = structuredPlan
        temp.structuredOrigin = structuredOrigin
        ' Overrides both the Score copied above and the constructor's tier score, so a clone
        ' starts with a score of 0.
        temp.Score = 0
        Return temp
    End Function

    ''' <summary>
    ''' Sets up a reserve theater. It keeps two distance grids: enemyUnitDistance ignores empty,
    ''' non-assured owner-2 hexes, and enemyDistance counts every owner-2 hex.
    ''' </summary>
    Public Sub InitializeReserve()
        ' Runs first because the owner matrix, retreat backup and loops below all read Left, Top,
        ' Width and Height.
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        enemyDistance = Owner.Clone
        Dim x, y As Integer
        For x = 0 To Width
            For y = 0 To Height
                ' Marks owner-2 cells whose hex holds no units (UnitCounter = -1) and whose
                ' landscape is not FuzzyOwnerAssured with 1. Only the mask step that follows tells
                ' these cells apart from the other owner-2 cells.
                If Owner.Value(x, y) = 2 AndAlso ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter = -1 Then

                    If Not ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then

                        enemyDistance.Value(x, y) = 1
                    End If
                End If
            Next
        Next
        ' Masks on the value 1, expands up to 99 steps, then subtracts 2 from every value; the
        ' result becomes enemyUnitDistance.
        enemyDistance.RemoveValuesByMask(enemyDistance, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        ' Rebuilds enemyDistance from the unmarked Owner, so this grid differs from
        ' enemyUnitDistance only at the cells marked above.
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        ' Picks the move-cost argument from the current regime's ProdBonus: below 100 gives 100,
        ' 250 or more gives 500, and anything between gives 300. For example, a ProdBonus of 180
        ' gives 300.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            SetMoveCost(100, False, Nothing)
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 Then
            SetMoveCost(500, False, Nothing)
        Else
            SetMoveCost(300, False, Nothing)
        End If

        ' Snapshots are taken after SetMoveCost, so Clone restores the state as it stands at the
        ' end of initialization.
        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone
    End Sub

    ''' <summary>
    ''' Like the reserve setup, but it uses the air window dimensions, expands distance only 19
    ''' steps, makes enemyUnitDistance an exact copy of enemyDistance, and passes 0 to SetMoveCost.
    ''' </summary>
    Public Sub InitializeStrategic()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        SetMoveCost(0, False, Nothing)

        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

    End Sub

    ''' <summary>
    ''' Builds an air theater whose FrontArea is limited by the target front. It also builds a
    ''' FriendlySupply grid from Owner before the move costs are set.
    ''' </summary>
    Public Sub InitializeAir()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        ' Uses front.TargetFrontID as the mask value. The value 20 is then used both as the
        ' threshold for SetAllValuesHigherThenXTo and as the range of the expand-and-remove step.
        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 20)
        FrontArea.ExpandAndRemoveValueForAnyRegime(20, False)

        ' Called after FrontArea here, unlike the other routines. The order does not matter,
        ' because InitializeRetreatBackup reads only the window and ai.VAR_MATRIX_RETREAT.
        InitializeRetreatBackup()
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1, False)
        SetMoveCost(0, False, Nothing)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Builds only Owner, the retreat backup and the move costs. It computes no FrontArea and no
    ''' enemyDistance.
    ''' </summary>
    Public Sub InitializeNavy()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        SetMoveCost(0, False, Nothing)


        ' enemyDistance is not built here, so origEnemyDistance is snapshotted only when a matrix
        ' is already present.
        If Not IsNothing(enemyDistance) Then
            origEnemyDistance = enemyDistance.Clone
        End If

        origOwner = Owner.Clone
    End Sub


    ''' <summary>
    ''' Follows the same sequence as InitializeAir, but uses 60 in place of 20 for both the value
    ''' threshold and the expansion range of FrontArea.
    ''' </summary>
    Public Sub InitializeAirTransport()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 60)
        FrontArea.ExpandAndRemoveValueForAnyRegime(60, False)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone


        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1, False)

        SetMoveCost(0, False, Nothing)


        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

    End Sub

    ''' <summary>
    ''' Sets up an engineer theater with the same two distance grids as InitializeReserve, plus a
    ''' FrontArea widened by ExpandUniquesValuesForSameRegime with 4.
    ''' </summary>
    Public Sub InitializeEngineer()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)

        enemyDistance = Owner.Clone
        Dim x, y As Integer
        For x = 0 To Width
            For y = 0 To Height
                If Owner.Value(x, y) = 2 AndAlso ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).UnitCounter = -1 Then
                    If Not ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).LandscapeType).FuzzyOwnerAssured Then
                        enemyDistance.Value(x, y) = 1
                    End If
                End If
            Next
        Next
        enemyDistance.RemoveValuesByMask(enemyDistance, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        ' Passes 400 to SetMoveCost when VAR_DC5_ALGO_ALLOWED is 1 or more, and 300 otherwise.
        If ai.VAR_DC5_ALGO_ALLOWED >= 1 Then
            SetMoveCost(400, False, Nothing)
        Else
            SetMoveCost(300, False, Nothing)
        End If

        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

    End Sub

    ''' <summary>
    ''' Uses the standard window and the FrontArea widening of 4, a single distance grid expanded 19
    ''' steps, and 0 for SetMoveCost.
    ''' </summary>
    Public Sub InitializeOrg()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        enemyUnitDistance = enemyDistance.Clone

        SetMoveCost(0, False, Nothing)

        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

    End Sub

    ''' <summary>
    ''' Every Initialize routine calls this, so each one also resets riverLineSegment and sets
    ''' riverLineSegmentForce to 0.
    ''' </summary>
    Public Sub InitializeRetreatBackup()

        retreatBackup = New AIMatrix(ai, Width, Height, Top, Left)
        Dim i, j As Integer
        For i = 0 To Width
            For j = 0 To Height
                ' The x index goes through GetRealX while y is simply offset by Top, so the source
                ' column comes from GetRealX rather than i + Left.
                retreatBackup.Value(i, j) = ai.VAR_MATRIX_RETREAT.Value(GetRealX(i), j + Top)
            Next
        Next
        ' Starts as a new matrix for the window, which drops any segment kept from an earlier
        ' initialization.
        riverLineSegment = New AIMatrix(ai, Width, Height, Top, Left)
        riverLineSegmentForce = 0

    End Sub

End Class
