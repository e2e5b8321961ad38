''' <summary>
''' The computer player's driver: the map-wide matrices, tuning values and hooks that the
''' front planners (AITheater, AIWorld) read while it plans a regime's turn.
''' Matrices are map sized and indexed in map coordinates unless said otherwise.
''' </summary>
Partial Public Class DC2AIClass
    Public game As GameClass
    ' Map 0 of game.Data; set again when the AI starts a run, since loading replaces Data.
    Public map As MapClass
    Public CustomCalls As CustomDC2AICalls
    ' True while the AI plays delegated fronts for a human regime.
    Public doingDelegationAI As Boolean

    ' Neighbour table: TempHexNeighbour(x, y, dir 0..5) is the neighbour of map hex (x, y) on
    ' side dir + 1. Built by SetTempHexNeighbours; empty until then.
    Public TempHexNeighbour(,,) As Coordinate

    ' Map-wide matrices, built by the AI before the fronts are planned.
    Public frontMatrix As AIMatrix ' front id per hex
    Public frontlinesMatrix As AIMatrix ' 1 = front-line hex
    Public frontMatrixWellSpread As AIMatrix ' front id after spreading
    Public extendedMatrix As AIMatrix ' front id of the extended area
    Public friendlyDistance As AIMatrix ' distance to own units
    Public probableOwner As AIMatrix ' 1/2 probable holder; may be Nothing
    Public enemyBoostMatrix As AIMatrix
    Public friendlySupplyMatrix As AIMatrix ' supply distance, 0 = source
    Public enemySupplyMatrix As AIMatrix
    Public idealFriendlySupplyMatrix As AIMatrix
    Public friendlySupplyMatrixCameFrom As AICoordinateMatrix ' supply path predecessor
    Public enemySupplyMatrixCameFrom As AICoordinateMatrix
    ' Bridges to blow: Add(side, priority, x, y, ...).
    Public bridgeBlowList As SimpleList

    ' Rule matrices.
    Public VAR_MATRIX_RETREAT As AIMatrix ' retreat value per hex, see DC2Enumerations.eRetreatValues
    Public VAR_MATRIX_STRENGTH As AIMatrix ' combat modifier in %, 100 = none
    Public VAR_MATRIX_ZONES As AIMatrix ' defensive-zone id; + 1000000 gives the front id

    ' Supply sources: (regime, slot 0..3).
    Public VAR_SUPPLY_ACTIVE(,) As Boolean
    Public VAR_SUPPLY_X(,) As Integer
    Public VAR_SUPPLY_Y(,) As Integer

    ' Supply ranges in AP.
    Public VAR_SUPPLY_25PERCENT_RANGE As Integer
    Public VAR_SUPPLY_50PERCENT_RANGE As Integer
    Public VAR_SUPPLY_75PERCENT_RANGE As Integer
    Public VAR_SUPPLY_MAXIMUM_RANGE As Integer
    Public VAR_SUPPLY_FRIENDLY_MOVETYPE As Integer
    Public VAR_SUPPLY_ENEMY_MOVETYPE As Integer

    ' Tuning values.
    Public VAR_DC5_ALGO_ALLOWED As Integer ' 0/1
    Public VAR_ZONES_TYPE As Integer ' 1..3
    Public VAR_ENEMYMOVE_PROGNOSIS_MODE As Integer ' -2..2
    Public VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE As Integer ' 0..2
    Public VAR_MOVE_MAXIMUM_RANGE As Integer ' theater box margin
    Public VAR_HEX_STACK_REGULAR As Integer
    Public VAR_FRONTLINE_DEPTH As Integer
    Public VAR_FRONTLINE_MAX_LENGTH As Integer
    Public VAR_TOPUNIT_STIMULUS As Integer ' percent
    Public VAR_POWERPERENEMYHEX As Integer
    Public VAR_REINFORCEMENTS_ENEMY As Integer
    Public VAR_REINFORCEMENTS_FRIENDLY As Integer
    Public VAR_SIEGE_SIMULATION_MAX_ENTR As Integer
    Public VAR_SSHQ_SIZE1 As Integer
    ' Multipliers on a defender's power in AIWorld; 1 leaves it unchanged.
    Public VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY As Single = 1.0F
    Public VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY As Single = 1.0F
    Public VAR_MODIFY_OWN_STRENGTH_PERCEPTION As Single ' used only above 1
    Public VAR_MODIFY_MINIMUM_ATTACK As Single ' used only above 0

    ' Victory points, garrisons and fortresses.
    Public VAR_VP_AT_VICTORY As Integer
    Public VAR_VP_AT_DEFEAT As Integer
    Public VAR_VP_LAST_ROUND As Integer
    Public VAR_GARRISON_RULE1_MIN_VP As Integer
    Public VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE As Integer
    Public VAR_GARRISON_RULE2_MIN_VP As Integer
    Public VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE As Integer
    Public VAR_GARRISON_MIN_VP_ALWAYS As Integer
    Public VAR_FORTRESSMODE_MIN_VP As Integer

    ' Switches.
    Public VAR_DEBUG_ON As Boolean ' keeps the score logs
    Public VAR_EMPHASIS_FOR_CONCENTRIC As Boolean
    Public VAR_EMPHASIS_AGAINST_CONCENTRIC As Boolean
    Public VAR_HAMMER_OUT_POCKETS As Boolean
    Public VAR_DC4_ATTACKUNIT_IS_IMPORTANT As Boolean
    Public VAR_CONSISTENT_OPPORTUNITY As Boolean
    Public VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK As Boolean
    Public VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD As Boolean
    Public VAR_SIEGE_SIMULATION As Boolean
    Public VAR_ALLOW_OPPORTUNITY_ENCIRCLE As Boolean
    Public VAR_ALLOW_THREAT_ENCIRCLE As Boolean

    Private logLines As New List(Of String)

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
        CustomCalls = New CustomDC2AICalls(Me)
        bridgeBlowList = New SimpleList
        TempHexNeighbour = New Coordinate(-1, -1, 5) {}
        Dim regimes As Integer = 0
        If Not IsNothing(game) AndAlso Not IsNothing(game.Data) Then
            regimes = Math.Max(0, game.Data.RegimeCounter)
            If Not IsNothing(game.Data.MapObj) AndAlso game.Data.MapObj.GetUpperBound(0) >= 0 Then map = game.Data.MapObj(0)
        End If
        ReDim VAR_SUPPLY_ACTIVE(regimes, 3)
        ReDim VAR_SUPPLY_X(regimes, 3)
        ReDim VAR_SUPPLY_Y(regimes, 3)
    End Sub

    ''' <summary>Builds the neighbour table for map 0.</summary>
    Public Sub SetTempHexNeighbours()
        Dim w As Integer = game.Data.MapObj(0).MapWidth
        Dim h As Integer = game.Data.MapObj(0).MapHeight
        ReDim TempHexNeighbour(w, h, 5)
        For x As Integer = 0 To w
            For y As Integer = 0 To h
                For d As Integer = 0 To 5
                    TempHexNeighbour(x, y, d) = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d + 1)
                Next
            Next
        Next
    End Sub

    ''' <summary>The regime the AI plays.</summary>
    Public Function GetGameDataTurn() As Integer
        Return game.Data.Turn
    End Function

    Public Function GetRegime(ByVal regime As Integer) As Integer
        Return game.HandyFunctionsObj.GetRegime(regime)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Log
    ' ---------------------------------------------------------------------------------------

    Public Sub ClearLog()
        logLines.Clear()
    End Sub

    Public Sub AddLog(ByVal text As String)
        logLines.Add(text)
    End Sub

    ''' <summary>Writes the log into the logs folder beside the program.</summary>
    Public Sub WriteLog(ByVal fileName As String)
        Dim folder As String = IO.Path.Combine(game.AppPath, "logs")
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllLines(IO.Path.Combine(folder, fileName), logLines)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' The turn of the computer player
    ' ---------------------------------------------------------------------------------------

    ' The plan of this turn: the fronts found from the front line and the units given to them.
    Public frontList As AIFrontList
    ' Fronts still to play this turn, by index in frontList; a ground front comes back after
    ' each iteration that moved something.
    Private stepQueue As New List(Of Integer)
    Private stepIteration As New Dictionary(Of Integer, Integer)
    ' Distance of each own land hex to the front line, in hexes (9999 = none).
    Private frontDistance As AIMatrix
    ' Orders carried out this turn.
    Public OrdersDone As Integer

    ''' <summary>Readies the turn of the regime whose turn it is: tuning values, unit figures, the map-wide matrices and the fronts.</summary>
    Public Sub StartTurn()
        map = game.Data.MapObj(0)
        SetTempHexNeighbours()
        SetVars()
        SetUnitFigures()
        SetGlobalMatrices()
        SetFronts()
        ComparePlans()
        stepQueue.Clear()
        stepIteration.Clear()
        OrdersDone = 0
        ' Air, navy and engineers first, then the ground fronts, reserves and strategic moves.
        For Each kind As Integer In New Integer() {5, 7, 10, 13, 1, 2, 4}
            For i As Integer = 0 To frontList.Counter
                If frontList.Front(i).FrontType = kind Then stepQueue.Add(i)
            Next
        Next
    End Sub

    ''' <summary>Plays one step of the turn (one iteration of one front); False when the turn is done.</summary>
    Public Function DoStep() As Boolean
        If stepQueue.Count = 0 Then Return False
        Dim nr As Integer = stepQueue(0)
        stepQueue.RemoveAt(0)
        Dim front As AIFront = frontList.Front(nr)
        If front.FrontType = 1 Then
            If Not stepIteration.ContainsKey(nr) Then stepIteration(nr) = 0
            stepIteration(nr) += 1
            ' Each unit of the front gets at most two chances to act.
            If PlayGroundFront(front, stepIteration(nr)) And stepIteration(nr) <= 2 * (front.units.counter + front.artUnits.counter + 2) Then
                stepQueue.Insert(0, nr)
            ElseIf front.orgUnits.counter > -1 Then
                PlayLightFront(front, True)
            End If
        Else
            PlayLightFront(front, False)
        End If
        Return stepQueue.Count > 0
    End Function

    ''' <summary>Plays the whole turn at once.</summary>
    Public Sub DoTurn()
        StartTurn()
        While DoStep()
        End While
    End Sub

    ''' <summary>The tuning values, set before any theater or world runs.</summary>
    Public Sub SetVars()
        Dim data As DataClass = game.Data
        Dim range As Integer = CInt(data.RuleVar(3))
        If range <= 0 Then range = 200
        VAR_SUPPLY_MAXIMUM_RANGE = range
        VAR_SUPPLY_25PERCENT_RANGE = range \ 4
        VAR_SUPPLY_50PERCENT_RANGE = range \ 2
        VAR_SUPPLY_75PERCENT_RANGE = range * 3 \ 4
        VAR_SUPPLY_FRIENDLY_MOVETYPE = CInt(data.RuleVar(99))
        VAR_SUPPLY_ENEMY_MOVETYPE = CInt(data.RuleVar(99))
        VAR_DC5_ALGO_ALLOWED = 0
        VAR_ZONES_TYPE = 3
        VAR_ENEMYMOVE_PROGNOSIS_MODE = 0
        VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 0
        VAR_MOVE_MAXIMUM_RANGE = 8
        VAR_HEX_STACK_REGULAR = Math.Max(1, CInt(data.RuleVar(30)))
        VAR_FRONTLINE_DEPTH = 2
        VAR_FRONTLINE_MAX_LENGTH = 20
        VAR_POWERPERENEMYHEX = 10 * PLANNER_POWER_SCALE
        VAR_MODIFY_MINIMUM_ATTACK = 0
        VAR_MODIFY_OWN_STRENGTH_PERCEPTION = 1
        ReDim VAR_SUPPLY_ACTIVE(Math.Max(0, data.RegimeCounter), 3)
        ReDim VAR_SUPPLY_X(Math.Max(0, data.RegimeCounter), 3)
        ReDim VAR_SUPPLY_Y(Math.Max(0, data.RegimeCounter), 3)
        For i As Integer = 0 To data.LocCounter
            Dim loc As LocationClass = data.LocObj(i)
            If Not data.LocTypeObj(loc.Type).isSupplySource Then Continue For
            Dim reg As Integer = map.HexObj(loc.X, loc.Y).Regime
            If reg < 0 Then Continue For
            For slot As Integer = 0 To 3
                If Not VAR_SUPPLY_ACTIVE(reg, slot) Then
                    VAR_SUPPLY_ACTIVE(reg, slot) = True
                    VAR_SUPPLY_X(reg, slot) = loc.X
                    VAR_SUPPLY_Y(reg, slot) = loc.Y
                    Exit For
                End If
            Next
        Next
        CustomCalls.CustomRuleInitVars()
        CustomCalls.UpdateVictoryDefeatRulevars()
        CustomCalls.SetExtraTempVariables()
    End Sub

    ' The planners count a hex's troops in hundreds (the RuleVar(476) bands, their worked
    ' examples); power points count a unit in tens, so they get them times this.
    Public Const PLANNER_POWER_SCALE As Integer = 10

    ''' <summary>The power and category of every unit on the map, read by the planners.</summary>
    Public Sub SetUnitFigures()
        Dim data As DataClass = game.Data
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            unit.tempCoords = New CoordList
            If unit.X < 0 Then Continue For
            Dim power As Integer = PLANNER_POWER_SCALE * game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
            unit.TempUnitPowerAbs = power
            unit.TempUnitPowerWithoutMatrixAbs = power
            unit.TempUnitPower = CInt(power * CustomCalls.GetUnitPowerModifier(u))
            unit.TempType = If(unit.SFCount > -1, data.SFObj(unit.SFList(0)).Type, -1)
            ' 1 combat, 2 artillery, 5 headquarters (kept out of harm).
            If unit.IsHQ Then
                unit.TempCategory = 5
            ElseIf game.HandyFunctionsObj.GetArtPercent(u, False) >= 50 Then
                unit.TempCategory = 2
            Else
                unit.TempCategory = 1
            End If
            unit.TempCategory2 = 0
            unit.TempTopUnit = False
            unit.TempTopUnitAbsolute = False
            unit.TempJustArrivedFromReserve = False
            unit.TempProtector = False
            ' No unit lacks items of its own in these rules.
            unit.TempLisItemPercentage = 100
        Next
    End Sub

    ''' <summary>Owner of map hex (x, y) for the AI: 1 own side, 2 enemy, 0 neutral or sea.</summary>
    Public Function HexOwner(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        If h.Regime < 0 OrElse game.Data.LandscapeTypeObj(h.LandscapeType).IsSea Then Return 0
        If game.HandyFunctionsObj.IsAlliedOrSelf(h.Regime, GetGameDataTurn()) Then Return 1
        Return 2
    End Function

    ''' <summary>Map column of box column x of a box starting at tLeft; on a looped map a box may run past MapWidth.</summary>
    Private Function BoxX(ByVal tLeft As Integer, ByVal x As Integer) As Integer
        Dim m As MapClass = game.Data.MapObj(0)
        Dim tx As Integer = x + tLeft
        If m.MapLoop Then
            While tx > m.MapWidth
                tx -= m.MapWidth + 1
            End While
        End If
        Return tx
    End Function

    ''' <summary>Box column of map column x, or -1 outside the box.</summary>
    Private Function MatrixX(ByVal m As AIMatrix, ByVal x As Integer) As Integer
        Dim tx As Integer = x - m.Left
        If tx < 0 And game.Data.MapObj(0).MapLoop Then tx += game.Data.MapObj(0).MapWidth + 1
        If tx < 0 Or tx > m.Width Then Return -1
        Return tx
    End Function

    Private Function IsSeaHex(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea
    End Function

    ''' <summary>Breadth-first distance in hexes from the hexes where seed is True over the hexes where pass is True (9999 = unreached).</summary>
    Private Function HexSteps(ByVal seed As Func(Of Integer, Integer, Boolean), ByVal pass As Func(Of Integer, Integer, Boolean), Optional ByVal origin As AIMatrix = Nothing) As AIMatrix
        Dim d As New AIMatrix(Me)
        d.SetAllValuesTo(9999)
        Dim queue As New Queue(Of Point)
        For x As Integer = 0 To d.Width
            For y As Integer = 0 To d.Height
                If seed(x, y) Then
                    d.Value(x, y) = 0
                    queue.Enqueue(New Point(x, y))
                End If
            Next
        Next
        While queue.Count > 0
            Dim p As Point = queue.Dequeue()
            For dir As Integer = 0 To 5
                Dim n As Coordinate = AIMatrix.MapNeighbour(Me, p.X, p.Y, dir)
                If Not n.onmap OrElse d.Value(n.x, n.y) <= d.Value(p.X, p.Y) + 1 OrElse Not pass(n.x, n.y) Then Continue For
                d.Value(n.x, n.y) = d.Value(p.X, p.Y) + 1
                If Not origin Is Nothing Then origin.Value(n.x, n.y) = origin.Value(p.X, p.Y)
                queue.Enqueue(New Point(n.x, n.y))
            Next
        End While
        Return d
    End Function

    ''' <summary>The map-wide matrices: supply of both sides, front line and fronts, distances and the rule matrices.</summary>
    Public Sub SetGlobalMatrices()
        Dim m As MapClass = game.Data.MapObj(0)
        Dim data As DataClass = game.Data
        Dim owner As AIMatrix = SetOwnerMatrix(0, 0, m.MapWidth, m.MapHeight)

        ' Supply: 0 on the supply sources and bases a side holds, AP distance from them elsewhere.
        friendlySupplyMatrix = New AIMatrix(Me)
        enemySupplyMatrix = New AIMatrix(Me)
        friendlySupplyMatrix.SetAllValuesTo(9999)
        enemySupplyMatrix.SetAllValuesTo(9999)
        For i As Integer = 0 To data.LocCounter
            Dim loc As LocationClass = data.LocObj(i)
            If Not (data.LocTypeObj(loc.Type).isSupplySource Or data.LocTypeObj(loc.Type).isSupplyBase) Then Continue For
            If owner.Value(loc.X, loc.Y) = 1 Then friendlySupplyMatrix.Value(loc.X, loc.Y) = 0
            If owner.Value(loc.X, loc.Y) = 2 Then enemySupplyMatrix.Value(loc.X, loc.Y) = 0
        Next
        friendlySupplyMatrixCameFrom = New AICoordinateMatrix(Me)
        enemySupplyMatrixCameFrom = New AICoordinateMatrix(Me)
        friendlySupplyMatrix.ExpandAsSimplifiedSupplyRouteMatrix(VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, False, False, True, 0, False, 1.0F, 0, friendlySupplyMatrixCameFrom, -1, -1, -1, -1)
        enemySupplyMatrix.ExpandAsSimplifiedSupplyRouteMatrix(VAR_SUPPLY_ENEMY_MOVETYPE, owner, 2, False, False, True, 0, False, 1.0F, 0, enemySupplyMatrixCameFrom, -1, -1, -1, -1)
        idealFriendlySupplyMatrix = friendlySupplyMatrix.Clone

        ' Front line: own land hexes next to enemy land.
        frontlinesMatrix = New AIMatrix(Me)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If owner.Value(x, y) <> 1 Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = AIMatrix.MapNeighbour(Me, x, y, d)
                    If n.onmap AndAlso owner.Value(n.x, n.y) = 2 Then frontlinesMatrix.Value(x, y) = 1
                Next
            Next
        Next

        ' Each connected stretch of the front line is a front (ids from 1).
        Dim lineId As New AIMatrix(Me)
        Dim fronts As Integer = 0
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If frontlinesMatrix.Value(x, y) <> 1 Or lineId.Value(x, y) <> 0 Then Continue For
                fronts += 1
                Dim stack As New Stack(Of Point)
                stack.Push(New Point(x, y))
                lineId.Value(x, y) = fronts
                While stack.Count > 0
                    Dim p As Point = stack.Pop()
                    For d As Integer = 0 To 5
                        Dim n As Coordinate = AIMatrix.MapNeighbour(Me, p.X, p.Y, d)
                        If n.onmap AndAlso frontlinesMatrix.Value(n.x, n.y) = 1 AndAlso lineId.Value(n.x, n.y) = 0 Then
                            lineId.Value(n.x, n.y) = fronts
                            stack.Push(New Point(n.x, n.y))
                        End If
                    Next
                End While
            Next
        Next

        ' Own hexes take the id of the nearest front-line stretch; frontMatrix keeps a band of
        ' VAR_FRONTLINE_DEPTH + 1 hexes behind the line, the well spread one all own land.
        frontMatrixWellSpread = lineId.Clone
        frontDistance = HexSteps(Function(x, y) lineId.Value(x, y) > 0, Function(x, y) owner.Value(x, y) = 1, frontMatrixWellSpread)
        frontMatrix = frontMatrixWellSpread.Clone
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If frontDistance.Value(x, y) > VAR_FRONTLINE_DEPTH + 1 Then frontMatrix.Value(x, y) = 0
            Next
        Next
        ' The extended area reaches three hexes into enemy land.
        extendedMatrix = frontMatrixWellSpread.Clone
        Dim enemySteps As AIMatrix = HexSteps(Function(x, y) lineId.Value(x, y) > 0, Function(x, y) owner.Value(x, y) = 2, extendedMatrix)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If owner.Value(x, y) = 2 And enemySteps.Value(x, y) > 3 Then extendedMatrix.Value(x, y) = 0
            Next
        Next
        friendlyDistance = HexSteps(Function(x, y) HasOwnUnit(x, y), Function(x, y) Not IsSeaHex(x, y))
        probableOwner = Nothing
        enemyBoostMatrix = New AIMatrix(Me)

        VAR_MATRIX_RETREAT = New AIMatrix(Me)
        VAR_MATRIX_RETREAT.SetAllValuesTo(100)
        VAR_MATRIX_STRENGTH = New AIMatrix(Me)
        VAR_MATRIX_STRENGTH.SetAllValuesTo(100)
        VAR_MATRIX_ZONES = New AIMatrix(Me)
        bridgeBlowList = New SimpleList
    End Sub

    Private Function HasOwnUnit(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(h.UnitList(i)).Regime, GetGameDataTurn()) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when every troop of the unit can build (EP above 0).</summary>
    Private Function IsEngineer(ByVal unr As Integer) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.SFCount < 0 Then Return False
        For s As Integer = 0 To u.SFCount
            If game.Data.SFTypeObj(game.Data.SFObj(u.SFList(s)).Type).EP <= 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>The fronts: one per front-line stretch, plus reserve, strategic, air, air transport, navy and engineer fronts for the units that belong to none.</summary>
    Public Sub SetFronts()
        Dim data As DataClass = game.Data
        Dim m As MapClass = data.MapObj(0)
        Dim turn As Integer = GetGameDataTurn()
        frontList = New AIFrontList
        Dim lineFronts As Integer = 0
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If frontlinesMatrix.Value(x, y) = 1 Then lineFronts = Math.Max(lineFronts, frontMatrix.Value(x, y))
            Next
        Next
        For i As Integer = 1 To lineFronts
            Dim f As New AIFront(i)
            f.FrontType = 1
            frontList.AddFront(f)
        Next
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If frontlinesMatrix.Value(x, y) = 1 Then
                    Dim f As AIFront = frontList.FindFront(frontMatrix.Value(x, y))
                    f.AddCoord(x, y)
                    f.FrontHexes += 1
                End If
            Next
        Next
        Dim nextId As Integer = lineFronts + 1
        Dim special As New Dictionary(Of Integer, AIFront)
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            If unit.X < 0 OrElse Not game.HandyFunctionsObj.IsAlliedOrSelf(unit.Regime, turn) OrElse unit.PreDef > -1 Then Continue For
            Dim kind As Integer = 0
            Dim land As Boolean = game.HandyFunctionsObj.HasUnitlandSF(u)
            If Not land And game.HandyFunctionsObj.HasUnitNavySF(u) Then
                kind = 10
            ElseIf Not land And game.HandyFunctionsObj.HasUnitAirSF(u) Then
                kind = If(game.HandyFunctionsObj.GetUnitCarryCap(u, 0, False) > 0, 7, 5)
            ElseIf IsEngineer(u) Then
                kind = 13
            End If
            Dim near As Integer = frontMatrixWellSpread.Value(unit.X, unit.Y)
            If near = 0 Then near = NearestFront(unit.X, unit.Y)
            If kind = 0 And near > 0 Then
                Dim dist As Integer = frontDistance.Value(unit.X, unit.Y)
                If unit.IsHQ Then
                    frontList.FindFront(near).orgUnits.add(u, unit.AIid)
                    Continue For
                ElseIf dist > 2 * VAR_MOVE_MAXIMUM_RANGE Then
                    kind = 4
                ElseIf dist > VAR_FRONTLINE_DEPTH + 3 Then
                    kind = 2
                ElseIf unit.TempCategory = 2 Then
                    frontList.FindFront(near).artUnits.add(u, unit.AIid)
                    Continue For
                Else
                    frontList.FindFront(near).units.add(u, unit.AIid)
                    Continue For
                End If
            End If
            If kind = 0 Then Continue For
            Dim key As Integer = kind * 1000 + If(kind = 2 Or kind = 4, near, 0)
            If Not special.ContainsKey(key) Then
                Dim f As New AIFront(nextId)
                nextId += 1
                f.FrontType = kind
                f.Stance = DC2Enumerations.FrontStance.Defensive
                f.TargetFrontID = near
                special(key) = f
                frontList.AddFront(f)
            End If
            special(key).units.add(u, unit.AIid)
        Next
        SetFrontFigures()
    End Sub

    ''' <summary>The front-line front nearest to map hex (x, y), 0 when there is none.</summary>
    Private Function NearestFront(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim best As Integer = 0
        Dim bestDist As Integer = Integer.MaxValue
        For i As Integer = 0 To frontList.Counter
            Dim f As AIFront = frontList.Front(i)
            If f.FrontType <> 1 Then Continue For
            For c As Integer = 0 To f.coordCount
                Dim d As Integer = game.HandyFunctionsObj.Distance(x, y, 0, f.Coords(c).x, f.Coords(c).y, 0)
                If d < bestDist Then
                    bestDist = d
                    best = f.FrontID
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>Strength figures, stance and targets of every front.</summary>
    Private Sub SetFrontFigures()
        Dim data As DataClass = game.Data
        Dim m As MapClass = data.MapObj(0)
        Dim turn As Integer = GetGameDataTurn()
        Dim mainFront As AIFront = Nothing
        For i As Integer = 0 To frontList.Counter
            Dim f As AIFront = frontList.Front(i)
            If f.FrontType <> 1 Then Continue For
            Dim own, ownCount, enemy, enemyCount As Integer
            For Each l As AIUnitList In New AIUnitList() {f.units, f.artUnits}
                For j As Integer = 0 To l.counter
                    own += data.UnitObj(l.unr(j)).TempUnitPower
                    ownCount += 1
                Next
            Next
            For u As Integer = 0 To data.UnitCounter
                Dim unit As UnitClass = data.UnitObj(u)
                If unit.X < 0 OrElse game.HandyFunctionsObj.IsAlliedOrSelf(unit.Regime, turn) OrElse Not game.HandyFunctionsObj.HasUnitlandSF(u) Then Continue For
                If extendedMatrix.Value(unit.X, unit.Y) = f.FrontID AndAlso HexOwner(unit.X, unit.Y) = 2 Then
                    enemy += unit.TempUnitPower
                    enemyCount += 1
                End If
            Next
            f.Strength = own
            f.enemyPower = enemy
            f.AverageStrength = If(enemy > 0, CSng(own / enemy), 5.0F)
            f.OrigAverageStrength = f.AverageStrength
            f.UnitCountRatio = If(enemyCount > 0, CSng(ownCount / enemyCount), 5.0F)
            f.Stance = If(f.AverageStrength >= 1.5, DC2Enumerations.FrontStance.Offensive, If(f.AverageStrength >= 0.7, DC2Enumerations.FrontStance.Defensive, 1))
            f.StartStance = f.Stance
            f.hasSupplySource = False
            For x As Integer = 0 To m.MapWidth
                For y As Integer = 0 To m.MapHeight
                    If frontMatrixWellSpread.Value(x, y) = f.FrontID AndAlso friendlySupplyMatrix.Value(x, y) = 0 Then f.hasSupplySource = True
                Next
            Next
            If mainFront Is Nothing OrElse f.enemyPower > mainFront.enemyPower Then mainFront = f
        Next
        For i As Integer = 0 To frontList.Counter
            Dim f As AIFront = frontList.Front(i)
            If f.FrontType = 1 Then Continue For
            Dim target As AIFront = frontList.FindFront(f.TargetFrontID)
            If (f.FrontType = 5 Or f.FrontType = 7 Or target Is Nothing) And Not mainFront Is Nothing Then target = mainFront
            If Not target Is Nothing Then f.TargetFrontID = target.FrontID
            f.UnitCountRatio = 1
            f.AverageStrength = 1
            f.OrigAverageStrength = 1
            Dim sumDist As Integer = 0
            For j As Integer = 0 To f.units.counter
                Dim unit As UnitClass = data.UnitObj(f.units.unr(j))
                sumDist += Math.Min(99, frontDistance.Value(unit.X, unit.Y))
            Next
            If f.units.counter > -1 Then f.Distance = sumDist \ (f.units.counter + 1)
            If f.FrontType = 4 And Not target Is Nothing And target.coordCount > -1 Then
                ' Strategic moves head for the middle of the target front's line.
                Dim c As Coordinate = target.Coords(target.coordCount \ 2)
                f.targetX = c.x
                f.targetY = c.y
            ElseIf f.FrontType = 10 Then
                SetNavyTarget(f)
            ElseIf f.FrontType = 13 And Not target Is Nothing Then
                ' Engineers work on the target front's line where a river runs.
                For c As Integer = 0 To target.coordCount
                    Dim h As HexClass = m.HexObj(target.Coords(c).x, target.Coords(c).y)
                    For s As Integer = 0 To 5
                        If h.RiverType(s) > -1 Then
                            If Not f.HasCoord(target.Coords(c).x, target.Coords(c).y) Then f.AddCoord(target.Coords(c).x, target.Coords(c).y)
                        End If
                    Next
                Next
                If f.coordCount = -1 Then
                    For c As Integer = 0 To target.coordCount
                        f.AddCoord(target.Coords(c).x, target.Coords(c).y)
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>The navy heads for the nearest enemy ship, or else the sea hex next to the nearest enemy coast.</summary>
    Private Sub SetNavyTarget(ByVal f As AIFront)
        Dim data As DataClass = game.Data
        Dim m As MapClass = data.MapObj(0)
        If f.units.counter = -1 Then Exit Sub
        Dim ux As Integer = data.UnitObj(f.units.unr(0)).X
        Dim uy As Integer = data.UnitObj(f.units.unr(0)).Y
        Dim bestDist As Integer = Integer.MaxValue
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If Not IsSeaHex(x, y) Then Continue For
                Dim score As Integer = Integer.MaxValue
                If game.HandyFunctionsObj.HasHexNavyUnit(x, y) AndAlso m.HexObj(x, y).UnitCounter > -1 AndAlso Not game.HandyFunctionsObj.IsAlliedOrSelf(data.UnitObj(m.HexObj(x, y).UnitList(0)).Regime, GetGameDataTurn()) Then
                    score = game.HandyFunctionsObj.Distance(ux, uy, 0, x, y, 0)
                Else
                    For d As Integer = 0 To 5
                        Dim n As Coordinate = AIMatrix.MapNeighbour(Me, x, y, d)
                        If n.onmap AndAlso HexOwner(n.x, n.y) = 2 Then score = 100 + game.HandyFunctionsObj.Distance(ux, uy, 0, x, y, 0)
                    Next
                End If
                If score < bestDist Then
                    bestDist = score
                    f.targetX = x
                    f.targetY = y
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Compares stance plans for the ground fronts with AIWorld: the stances from the strength
    ''' ratios, all attack and all hold. The best scoring plan's stances are kept.
    ''' </summary>
    Public Sub ComparePlans()
        Dim ground As New List(Of AIFront)
        For i As Integer = 0 To frontList.Counter
            If frontList.Front(i).FrontType = 1 Then ground.Add(frontList.Front(i))
        Next
        If ground.Count = 0 Then Exit Sub
        Dim plans As New List(Of Integer())
        plans.Add(ground.Select(Function(f) f.Stance).ToArray())
        plans.Add(ground.Select(Function(f) 3).ToArray())
        plans.Add(ground.Select(Function(f) 2).ToArray())
        Dim bestScore As Integer = Integer.MinValue
        Dim best As Integer() = plans(0)
        For Each plan As Integer() In plans
            For i As Integer = 0 To ground.Count - 1
                ground(i).Stance = plan(i)
            Next
            Dim score As Integer = ScorePlan(frontList)
            If score > bestScore Then
                bestScore = score
                best = plan
            End If
        Next
        For i As Integer = 0 To ground.Count - 1
            ground(i).Stance = best(i)
            ground(i).StartStance = best(i)
        Next
    End Sub

    ''' <summary>Plays the plan forward in a fresh AIWorld for three rounds and returns its score.</summary>
    Public Function ScorePlan(ByVal plan As AIFrontList) As Integer
        Dim world As New AIWorld(Me, plan)
        For r As Integer = 0 To 2
            world.CellularAutomatonStartXIterations(1)
            world.SetHalfScore(r, plan)
        Next
        Return world.GetScore("", VAR_DEBUG_ON, plan, False)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Playing the fronts
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' One iteration of a ground front: each planner that fits the stance tries a plan on a copy
    ''' of the theater, the plan is applied and scored, and the best one is carried out. True when
    ''' it moved something.
    ''' </summary>
    Public Function PlayGroundFront(ByVal front As AIFront, ByVal iteration As Integer) As Boolean
        If front.units.counter = -1 And front.artUnits.counter = -1 Then Return False
        SetUnitFigures()
        Dim th As New AITheater(Me, front, frontList)
        th.Initialize(iteration)
        ' The pass lists last one iteration: the next one plans on a fresh theater of the
        ' changed map, where a hex that had no unit to spare may have one.
        Dim passList As New PassHexList
        Dim tempPassList As New PassHexList
        Dim best As AITheater = Nothing
        Dim kinds As New List(Of Integer)
        If front.Stance >= DC2Enumerations.FrontStance.Defensive Then kinds.Add(1)
        kinds.Add(2)
        If front.artUnits.counter > -1 Then kinds.Add(3)
        If front.Stance = 1 Or front.Stance = 4 Then
            kinds.Add(4)
            kinds.Add(5)
        End If
        If front.DefensiveZone > 0 Then kinds.Add(6)
        For Each kind As Integer In kinds
            Dim tryPassList As New PassHexList
            Dim c As AITheater = th.Clone
            Dim isAttack As Boolean = False
            Select Case kind
                Case 1
                    ' SetAttackMove leaves a target it found no attackers for unmarked: mark it
                    ' and try the next best, a few times.
                    For t As Integer = 1 To 6
                        If t > 1 Then c = th.Clone
                        c.SetAttackMove(passList, tempPassList, tryPassList, 0)
                        If c.MoveList.Counter > -1 Or c.triedX = -1 Then Exit For
                        tempPassList.AddCoord(c.triedX, c.triedY, 1)
                    Next
                    isAttack = True
                Case 2
                    c.SetDefendMove(passList, tempPassList, tryPassList, 0, True)
                Case 3
                    c.SetDefendArtMove(passList, tempPassList, tryPassList, 0, True)
                Case 4
                    c.SetRetreatDefendMove(passList, tempPassList, tryPassList, 0)
                Case 5
                    c.SetFallbackMove(passList, tempPassList, tryPassList, 1)
                Case 6
                    c.SetDefensiveZoneMove(passList, tempPassList, tryPassList)
            End Select
            If c.MoveList.Counter = -1 Then Continue For
            c.ImplementMoveList()
            If isAttack Then
                c.SetScore(VAR_DEBUG_ON, True, c.triedX, c.triedY)
            Else
                c.SetScore(VAR_DEBUG_ON)
            End If
            If c.MoveList.Counter > -1 AndAlso (best Is Nothing OrElse c.Score > best.Score) Then best = c
        Next
        If best Is Nothing Then Return False
        Return CarryOut(best.MoveList) > 0
    End Function

    ''' <summary>A reserve, strategic, air, air transport, navy or engineer front, or (org) the headquarters of a ground front.</summary>
    Public Sub PlayLightFront(ByVal front As AIFront, ByVal org As Boolean)
        SetUnitFigures()
        Dim th As New AITheater(Me, front, frontList)
        If org Then
            th.InitializeOrg()
            th.SetOrgMove()
        Else
            Select Case front.FrontType
                Case 2
                    th.InitializeReserve()
                    th.SetReserveMove()
                Case 4
                    If front.targetX = -1 Then Exit Sub
                    th.InitializeStrategic()
                    th.SetStrategicMove()
                Case 5
                    th.InitializeAir()
                    th.SetAirMove()
                Case 7
                    th.InitializeAirTransport()
                    th.SetAirTransportMove()
                Case 10
                    th.InitializeNavy()
                    th.SetNavyMove()
                Case 13
                    th.InitializeEngineer()
                    th.SetEngineerMove()
                Case Else
                    Exit Sub
            End Select
        End If
        CarryOut(th.MoveList)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Carrying out a plan
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Carries out the moves of a plan through the movement engine, then the artillery fire and
    ''' the attacks (one battle per target, resolved at once without the battle window), then the
    ''' bridges. Returns the number of orders that went through.
    ''' </summary>
    Public Function CarryOut(ByVal moves As AIMoveList) As Integer
        Dim data As DataClass = game.Data
        Dim done As Integer = 0
        ' Moves.
        For i As Integer = 0 To moves.Counter
            Dim mv As AIMove = moves.Move(i)
            If mv Is Nothing OrElse Not mv.MoveTo.onmap Then Continue For
            Dim unr As Integer = game.HandyFunctionsObj.GetUnitByAIid(mv.UnitAIid)
            If unr = -1 OrElse data.UnitObj(unr).X < 0 Then Continue For
            Dim u As UnitClass = data.UnitObj(unr)
            If u.X = mv.MoveTo.x And u.Y = mv.MoveTo.y Then Continue For
            Dim r As OrderResult = game.ProcessingObj.ExecuteMovement(unr, u.X, u.Y, u.Map, mv.MoveTo.x, mv.MoveTo.y, 0)
            If r Is Nothing Then Continue For
            If r.BattleUnit > -1 Then
                ' The move ran into the enemy: the battle it starts is fought out at once.
                Dim target As New Coordinate
                target.x = r.BattleX
                target.y = r.BattleY
                target.map = r.BattleMap
                target.onmap = True
                Dim list As UnitList
                If r.BattleIntercept Then
                    list = game.HandyFunctionsObj.GetInterceptFireUnits(r.BattleUnit, r.BattleX, r.BattleY, If(r.BattleBreakContact, 1, 9999))
                    Fight(target, list, 99, r.BattleBreakContact)
                Else
                    list = New UnitList
                    list.add(r.BattleUnit)
                    Fight(target, list, 2, False)
                End If
            End If
            If r.OK Then done += 1
        Next
        ' Fire and attacks, artillery first, one battle per target hex.
        For pass As Integer = 0 To 1
            Dim targets As New List(Of Coordinate)
            For i As Integer = 0 To moves.Counter
                Dim mv As AIMove = moves.Move(i)
                If mv Is Nothing OrElse Not mv.AttackOn.onmap OrElse (mv.IsArt = (pass = 1)) Then Continue For
                If Not targets.Exists(Function(c) c.x = mv.AttackOn.x And c.y = mv.AttackOn.y) Then targets.Add(mv.AttackOn)
            Next
            For Each target As Coordinate In targets
                Dim list As New UnitList
                For i As Integer = 0 To moves.Counter
                    Dim mv As AIMove = moves.Move(i)
                    If mv Is Nothing OrElse Not mv.AttackOn.onmap OrElse mv.AttackOn.x <> target.x OrElse mv.AttackOn.y <> target.y OrElse (mv.IsArt = (pass = 1)) Then Continue For
                    Dim unr As Integer = game.HandyFunctionsObj.GetUnitByAIid(mv.UnitAIid)
                    If unr = -1 OrElse data.UnitObj(unr).X < 0 OrElse list.CheckIfPresent(unr) Then Continue For
                    If pass = 0 Then
                        If Not game.HandyFunctionsObj.CanDoArtAttack(unr, target, False) Then Continue For
                    Else
                        If Not game.HandyFunctionsObj.CanDoLandAttack2(unr, target).OK Then Continue For
                    End If
                    list.add(unr)
                Next
                If list.counter = -1 Then Continue For
                Dim t As Coordinate = target
                t.map = 0
                If Fight(t, list, If(pass = 0, 11, 2), False) Then done += 1
            Next
        Next
        ' Bridges.
        For i As Integer = 0 To moves.Counter
            Dim mv As AIMove = moves.Move(i)
            If mv Is Nothing OrElse (mv.BlowToo = -1 And mv.BridgeToo = -1) Then Continue For
            Dim unr As Integer = game.HandyFunctionsObj.GetUnitByAIid(mv.UnitAIid)
            If unr = -1 OrElse data.UnitObj(unr).X < 0 Then Continue For
            Dim u As UnitClass = data.UnitObj(unr)
            If mv.BlowToo > -1 Then
                If game.ProcessingObj.BlowBridge(unr, u.X, u.Y, 0, mv.BlowToo).OK Then done += 1
            ElseIf game.HandyFunctionsObj.CanConstructBridge(unr, u.X, u.Y, 0, mv.BridgeToo) Then
                ' No order builds a bridge, so the bridge is laid on both sides of the hexside.
                Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(u.X, u.Y, 0, mv.BridgeToo + 1)
                If n.onmap Then
                    data.MapObj(0).HexObj(u.X, u.Y).Bridge(mv.BridgeToo) = True
                    data.MapObj(0).HexObj(n.x, n.y).Bridge(game.HandyFunctionsObj.HexFacing(n.x, n.y, 0, u.X, u.Y, 0) - 1) = True
                    u.DidMove = True
                    done += 1
                End If
            End If
        Next
        OrdersDone += done
        Return done
    End Function

    ''' <summary>Fights a battle on target with the units of list to its end, without the battle window (orderType 2 attack, 11 ranged, 99 intercept fire).</summary>
    Public Function Fight(ByVal target As Coordinate, ByVal list As UnitList, ByVal orderType As Integer, ByVal breakContact As Boolean) As Boolean
        If list Is Nothing OrElse list.counter = -1 Then Return False
        game.EditObj.TempUnitList = list
        game.EditObj.TargetX = target.x
        game.EditObj.TargetY = target.y
        game.TempCombat = New CombatClass(game)
        game.TempCombat.breakContactFire = breakContact
        Dim r As OrderResult = game.TempCombat.Init(target, 1, list, orderType)
        If r Is Nothing OrElse Not r.OK Then Return False
        Dim rounds As Integer = 0
        While game.TempCombat.BattleEnded = 0 And rounds < 100
            game.TempCombat.DoRound()
            rounds += 1
        End While
        game.TempCombat.EndBattle()
        Return True
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Matrix builders
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Owner per hex of the box: 1 own side, 2 enemy, 0 neutral or sea.</summary>
    Public Function SetOwnerMatrix(ByVal tLeft As Integer, ByVal tTop As Integer, ByVal tWidth As Integer, ByVal tHeight As Integer) As AIMatrix
        Dim m As New AIMatrix(Me, tWidth, tHeight, tTop, tLeft)
        Dim mp As MapClass = game.Data.MapObj(0)
        For x As Integer = 0 To tWidth
            Dim mx As Integer = BoxX(tLeft, x)
            If mx < 0 Or mx > mp.MapWidth Then Continue For
            For y As Integer = 0 To tHeight
                If y + tTop < 0 Or y + tTop > mp.MapHeight Then Continue For
                m.Value(x, y) = HexOwner(mx, y + tTop)
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' Front area of the theater: the front id of each own hex in frontMatrix (frontID -1 = any
    ''' front, else only that front). offensive reaches two hexes further into enemy land.
    ''' defensiveZone and useSand add nothing while VAR_MATRIX_ZONES holds no zones.
    ''' </summary>
    Public Function SetFrontAreaMatrix(ByVal theater As AITheater, ByVal owner As AIMatrix, ByVal frontID As Integer, ByVal defensiveZone As Boolean, ByVal useSand As Boolean, ByVal offensive As Boolean) As AIMatrix
        Dim m As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner.Value(x, y) = 0 Then Continue For
                Dim v As Integer = extendedMatrix.Value(BoxX(m.Left, x), y + m.Top)
                If owner.Value(x, y) = 1 Then v = frontMatrixWellSpread.Value(BoxX(m.Left, x), y + m.Top)
                If frontID = -1 Or v = frontID Then m.Value(x, y) = v
            Next
        Next
        If offensive Then
            For s As Integer = 1 To 2
                Dim t As AIMatrix = m.Clone
                For x As Integer = 0 To m.Width
                    For y As Integer = 0 To m.Height
                        If t.Value(x, y) <> 0 Or owner.Value(x, y) <> 2 Then Continue For
                        For d As Integer = 0 To 5
                            Dim n As Coordinate = AIMatrix.MapNeighbour(Me, BoxX(m.Left, x), y + m.Top, d)
                            If Not n.onmap Then Continue For
                            Dim nx As Integer = MatrixX(m, n.x)
                            Dim ny As Integer = n.y - m.Top
                            If nx > -1 AndAlso ny >= 0 AndAlso ny <= m.Height AndAlso t.Value(nx, ny) > 0 Then
                                m.Value(x, y) = t.Value(nx, ny)
                                Exit For
                            End If
                        Next
                    Next
                Next
            Next
        End If
        Return m
    End Function

    ''' <summary>
    ''' Creates troops (the land power on each hex of the box, both sides) and move (the most AP
    ''' among the own units there). With onlyFrontID above -1 only own units on hexes where
    ''' frontArea holds that id count.
    ''' </summary>
    Public Sub SetTroopsAndAPMatrix(ByRef troops As AIMatrix, ByRef move As AIMatrix, ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tLeft As Integer, ByVal tTop As Integer, ByVal frontList As AIFrontList, ByVal onlyFrontID As Integer, ByVal flag1 As Boolean, ByVal checkAIowned As Boolean, ByVal frontArea As AIMatrix, ByVal frontID As Integer, ByVal flag2 As Boolean)
        troops = New AIMatrix(Me, tWidth, tHeight, tTop, tLeft)
        move = New AIMatrix(Me, tWidth, tHeight, tTop, tLeft)
        Dim data As DataClass = game.Data
        Dim turn As Integer = GetGameDataTurn()
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            If unit.X < 0 OrElse Not game.HandyFunctionsObj.HasUnitlandSF(u) Then Continue For
            Dim x As Integer = MatrixX(troops, unit.X)
            Dim y As Integer = unit.Y - tTop
            If x = -1 Or y < 0 Or y > tHeight Then Continue For
            Dim own As Boolean = game.HandyFunctionsObj.IsAlliedOrSelf(unit.Regime, turn)
            If own And onlyFrontID > -1 Then
                If frontArea Is Nothing OrElse frontArea.Value(x, y) <> onlyFrontID Then Continue For
            End If
            troops.Value(x, y) += unit.TempUnitPowerAbs
            If own Then move.Value(x, y) = Math.Max(move.Value(x, y), game.HandyFunctionsObj.GetLowestAp(u, False))
        Next
    End Sub

    ''' <summary>Own hexes with troops get the summed TempUnitPower of the own units there (power as the AI rates it) in place of their absolute power.</summary>
    Public Sub SetTroopsWithOwnTempPower(ByVal troops As AIMatrix, ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tLeft As Integer, ByVal tTop As Integer, ByVal flag As Boolean)
        Dim data As DataClass = game.Data
        Dim own As New AIMatrix(Me, tWidth, tHeight, tTop, tLeft)
        Dim seen(tWidth, tHeight) As Boolean
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            If unit.X < 0 OrElse Not game.HandyFunctionsObj.HasUnitlandSF(u) OrElse Not game.HandyFunctionsObj.IsAlliedOrSelf(unit.Regime, GetGameDataTurn()) Then Continue For
            Dim x As Integer = MatrixX(own, unit.X)
            Dim y As Integer = unit.Y - tTop
            If x = -1 Or y < 0 Or y > tHeight Then Continue For
            own.Value(x, y) += unit.TempUnitPower
            seen(x, y) = True
        Next
        For x As Integer = 0 To tWidth
            For y As Integer = 0 To tHeight
                If seen(x, y) And troops.Value(x, y) > 0 Then troops.Value(x, y) = own.Value(x, y)
            Next
        Next
    End Sub

    ''' <summary>VP per map hex, with the AI regime's own AI VP layer added.</summary>
    Public Function SetVPMatrix() As AIMatrix
        Dim m As New AIMatrix(Me)
        Dim reg As RegimeClass = game.Data.RegimeObj(GetGameDataTurn())
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                m.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).VP
                If Not reg.AIVP Is Nothing AndAlso Not reg.AIVP(0) Is Nothing Then m.Value(x, y) += reg.AIVP(0).Value(x, y)
            Next
        Next
        Return m
    End Function

    ''' <summary>VP (with the AI VP layer) of the box of frontArea, averaged over two hexes around, so that ground near a town counts too.</summary>
    Public Function SetAveragedVPMatrix(ByVal frontArea As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Dim vp As AIMatrix = SetVPMatrix()
        Dim m As New AIMatrix(Me, frontArea.Width, frontArea.Height, frontArea.Top, frontArea.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                m.Value(x, y) = vp.Value(BoxX(m.Left, x), y + m.Top) * 100
            Next
        Next
        Dim avg As AIMatrix = m.AverageValuesForAnyRegime(2, False, False)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                avg.Value(x, y) += m.Value(x, y)
            Next
        Next
        Return avg
    End Function

    ''' <summary>How much an advance to each hex of the box is worth: the VP of every enemy-held hex, divided by one plus the distance to it.</summary>
    Public Function SetAdvanceMatrix(ByVal theater As AITheater, ByVal frontArea As AIMatrix, ByVal owner As AIMatrix) As AIMatrix
        Dim m As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        Dim vp As AIMatrix = SetVPMatrix()
        Dim targets As New List(Of Point)
        Dim mp As MapClass = game.Data.MapObj(0)
        For x As Integer = 0 To mp.MapWidth
            For y As Integer = 0 To mp.MapHeight
                If vp.Value(x, y) > 0 AndAlso HexOwner(x, y) = 2 Then targets.Add(New Point(x, y))
            Next
        Next
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner.Value(x, y) = 0 Then Continue For
                Dim sum As Integer = 0
                For Each p As Point In targets
                    sum += CInt(vp.Value(p.X, p.Y) * 100 / (1 + game.HandyFunctionsObj.Distance(BoxX(m.Left, x), y + m.Top, 0, p.X, p.Y, 0)))
                Next
                m.Value(x, y) = sum
            Next
        Next
        Return m
    End Function

    ''' <summary>Own power that can reach each hex this turn: the TempUnitPower of every front unit whose move or attack cost to the hex is within its AP.</summary>
    Public Function SetTroopReach(ByVal theater As AITheater) As AIMatrix
        Dim m As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        If theater.MoveCostMove Is Nothing Then Return m
        For i As Integer = 0 To Math.Min(theater.front.units.counter, theater.MoveCostMove.GetUpperBound(0))
            Dim unr As Integer = game.HandyFunctionsObj.GetUnitByAIid(theater.front.units.AIid(i))
            If unr = -1 OrElse theater.MoveCostMove(i) Is Nothing Then Continue For
            Dim ap As Integer = game.HandyFunctionsObj.GetLowestAp(unr, False)
            For x As Integer = 0 To m.Width
                For y As Integer = 0 To m.Height
                    Dim c As Integer = theater.MoveCostMove(i).Value(x, y)
                    For d As Integer = 0 To 5
                        If Not theater.MoveCostAttack(i, d) Is Nothing Then c = Math.Min(c, theater.MoveCostAttack(i, d).Value(x, y))
                    Next
                    If c <= ap Then m.Value(x, y) += game.Data.UnitObj(unr).TempUnitPower
                Next
            Next
        Next
        Return m
    End Function

    ''' <summary>On each own hex where keep allows it, the summed strength of the enemy (owner 2) on its neighbours.</summary>
    Private Function Pressure(ByVal owner As AIMatrix, ByVal strength As AIMatrix, ByVal side As Integer, ByVal keep As Func(Of Integer, Integer, Boolean)) As AIMatrix
        Dim m As New AIMatrix(Me, owner.Width, owner.Height, owner.Top, owner.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner.Value(x, y) <> side OrElse Not keep(x, y) Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = AIMatrix.MapNeighbour(Me, BoxX(m.Left, x), y + m.Top, d)
                    If Not n.onmap Then Continue For
                    Dim nx As Integer = MatrixX(m, n.x)
                    Dim ny As Integer = n.y - m.Top
                    If nx = -1 Or ny < 0 Or ny > m.Height Then Continue For
                    If owner.Value(nx, ny) = 3 - side Then m.Value(x, y) += strength.Value(nx, ny)
                Next
            Next
        Next
        Return m
    End Function

    ''' <summary>Enemy strength next to every own hex of the box.</summary>
    Public Function SetEnemyPressureFullMatrix(ByVal owner As AIMatrix, ByVal strength As AIMatrix, ByVal frontAreaForAttack As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Return Pressure(owner, strength, 1, Function(x, y) True)
    End Function

    ''' <summary>Enemy strength next to the own hexes of the front (frontline holds frontID; -1 any front); limX..limY2 bound the window (-1 = whole box).</summary>
    Public Function SetEnemyPressureMatrix(ByVal owner As AIMatrix, ByVal troops As AIMatrix, ByVal frontline As AIMatrix, ByVal frontID As Integer, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer) As AIMatrix
        Return Pressure(owner, troops, 1, Function(x, y) InWindow(x, y, limX, limY, limX2, limY2) AndAlso (If(frontID = -1, frontline.Value(x, y) > 0, frontline.Value(x, y) = frontID)))
    End Function

    ''' <summary>Own strength next to every enemy hex in the window.</summary>
    Public Function SetFriendlyPressureMatrix(ByVal owner As AIMatrix, ByVal troops As AIMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer) As AIMatrix
        Return Pressure(owner, troops, 2, Function(x, y) InWindow(x, y, limX, limY, limX2, limY2))
    End Function

    Private Function InWindow(ByVal x As Integer, ByVal y As Integer, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer) As Boolean
        Return (limX < 0 Or x >= limX) And (limY < 0 Or y >= limY) And (limX2 < 0 Or x <= limX2) And (limY2 < 0 Or y <= limY2)
    End Function

    ''' <summary>On the own hexes of the area (frontID -1 any): troops as a percentage of the pressure on them, at most 998; 999 where there is no pressure.</summary>
    Public Function SetRatioInPercentage(ByVal troops As AIMatrix, ByVal pressure As AIMatrix, ByVal frontArea As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Dim m As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If If(frontID = -1, frontArea.Value(x, y) = 0, frontArea.Value(x, y) <> frontID) Then Continue For
                m.Value(x, y) = Ratio(troops.Value(x, y), pressure.Value(x, y))
            Next
        Next
        Return m
    End Function

    ''' <summary>The same for the enemy hexes (owner 2).</summary>
    Public Function SetRatioForEnemyInPercentage(ByVal troops As AIMatrix, ByVal pressure As AIMatrix, ByVal owner As AIMatrix) As AIMatrix
        Dim m As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner.Value(x, y) = 2 Then m.Value(x, y) = Ratio(troops.Value(x, y), pressure.Value(x, y))
            Next
        Next
        Return m
    End Function

    Private Function Ratio(ByVal troops As Integer, ByVal pressure As Integer) As Integer
        If pressure <= 0 Then Return 999
        Return CInt(Math.Min(998, CLng(troops) * 100 / pressure))
    End Function

    ''' <summary>
    ''' For each hex of side: how many hexes of side (weighted by nothing) supply through it, found
    ''' by walking from each start hex down the supply distances to a source. mode is not used.
    ''' </summary>
    Private Function Bottleneck(ByVal supply As AIMatrix, ByVal owner As AIMatrix, ByVal side As Integer, ByVal isStart As Func(Of Integer, Integer, Boolean)) As AIMatrix
        Dim m As New AIMatrix(Me, supply.Width, supply.Height, supply.Top, supply.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner.Value(x, y) <> side OrElse supply.Value(x, y) >= 9000 OrElse Not isStart(x, y) Then Continue For
                Dim cx As Integer = x
                Dim cy As Integer = y
                Do
                    Dim bx As Integer = -1
                    Dim by As Integer = -1
                    Dim bv As Integer = supply.Value(cx, cy)
                    For d As Integer = 0 To 5
                        Dim n As Coordinate = AIMatrix.MapNeighbour(Me, BoxX(m.Left, cx), cy + m.Top, d)
                        If Not n.onmap Then Continue For
                        Dim nx As Integer = MatrixX(m, n.x)
                        Dim ny As Integer = n.y - m.Top
                        If nx = -1 Or ny < 0 Or ny > m.Height Then Continue For
                        If owner.Value(nx, ny) = side AndAlso supply.Value(nx, ny) < bv Then
                            bv = supply.Value(nx, ny)
                            bx = nx
                            by = ny
                        End If
                    Next
                    If bx = -1 Then Exit Do
                    cx = bx
                    cy = by
                    m.Value(cx, cy) += 1
                Loop
            Next
        Next
        Return m
    End Function

    ''' <summary>Enemy hexes that much of the enemy supplies through; ownFrontOnly counts only routes from enemy hexes in the front's area.</summary>
    Public Function SetEnemyBottleNeckMatrix_DC4version(ByVal front As AIFront, ByVal frontArea As AIMatrix, ByVal enemySupply As AIMatrix, ByVal owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal mode As Integer, ByVal enemySupplyIdeal As AIMatrix) As AIMatrix
        Return Bottleneck(enemySupply, owner, 2, Function(x, y) Not ownFrontOnly OrElse extendedMatrix.Value(BoxX(enemySupply.Left, x), y + enemySupply.Top) = front.FrontID)
    End Function

    ''' <summary>Own hexes that much of the own side supplies through. front may be Nothing (whole map); ownFrontOnly counts only routes from the front's hexes.</summary>
    Public Function SetFriendlyBottleNeckMatrix(ByVal front As AIFront, ByVal supply As AIMatrix, ByVal owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal mode As Integer) As AIMatrix
        Return Bottleneck(supply, owner, 1, Function(x, y) Not ownFrontOnly OrElse front Is Nothing OrElse frontMatrixWellSpread.Value(BoxX(supply.Left, x), y + supply.Top) = front.FrontID)
    End Function

    ''' <summary>Multiplier from VAR_MATRIX_STRENGTH for the unit attacking map hex (x, y).</summary>
    Public Function GetCombatMatrixModifierVersusHex(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Single
        If VAR_MATRIX_STRENGTH Is Nothing Then Return 1
        Return VAR_MATRIX_STRENGTH.Value(x, y) / 100.0F
    End Function
End Class
