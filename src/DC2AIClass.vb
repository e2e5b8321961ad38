''' <summary>
''' The computer player's driver: the map-wide matrices, tuning values and hooks that the
''' front planners (AITheater, AIWorld) read while it plans a regime's turn.
''' Matrices are map sized and indexed in map coordinates unless said otherwise.
''' </summary>
Public Class DC2AIClass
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
    ' Matrix builders
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Owner per hex of the box: 1 own side, 2 enemy, 0 neutral or sea.</summary>
    Public Function SetOwnerMatrix(ByVal tLeft As Integer, ByVal tTop As Integer, ByVal tWidth As Integer, ByVal tHeight As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    ''' <summary>Front area of the theater: the front id per hex (frontID -1 = any front).</summary>
    Public Function SetFrontAreaMatrix(ByVal theater As AITheater, ByVal owner As AIMatrix, ByVal frontID As Integer, ByVal defensiveZone As Boolean, ByVal useSand As Boolean, ByVal offensive As Boolean) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    ''' <summary>Creates troops (strength) and move (AP) matrices for the box.</summary>
    Public Sub SetTroopsAndAPMatrix(ByRef troops As AIMatrix, ByRef move As AIMatrix, ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tLeft As Integer, ByVal tTop As Integer, ByVal frontList As AIFrontList, ByVal onlyFrontID As Integer, ByVal flag1 As Boolean, ByVal checkAIowned As Boolean, ByVal frontArea As AIMatrix, ByVal frontID As Integer, ByVal flag2 As Boolean)
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Sub

    Public Sub SetTroopsWithOwnTempPower(ByVal troops As AIMatrix, ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tLeft As Integer, ByVal tTop As Integer, ByVal flag As Boolean)
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Sub

    Public Function SetVPMatrix() As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetAveragedVPMatrix(ByVal frontArea As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetAdvanceMatrix(ByVal theater As AITheater, ByVal frontArea As AIMatrix, ByVal owner As AIMatrix) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetTroopReach(ByVal theater As AITheater) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetEnemyPressureFullMatrix(ByVal owner As AIMatrix, ByVal strength As AIMatrix, ByVal frontAreaForAttack As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    ''' <summary>Enemy pressure per hex; limX..limY2 bound the window (-1 = whole box).</summary>
    Public Function SetEnemyPressureMatrix(ByVal owner As AIMatrix, ByVal troops As AIMatrix, ByVal frontline As AIMatrix, ByVal frontID As Integer, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetFriendlyPressureMatrix(ByVal owner As AIMatrix, ByVal troops As AIMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetRatioInPercentage(ByVal troops As AIMatrix, ByVal pressure As AIMatrix, ByVal frontArea As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetRatioForEnemyInPercentage(ByVal troops As AIMatrix, ByVal pressure As AIMatrix, ByVal owner As AIMatrix) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    Public Function SetEnemyBottleNeckMatrix_DC4version(ByVal front As AIFront, ByVal frontArea As AIMatrix, ByVal enemySupply As AIMatrix, ByVal owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal mode As Integer, ByVal enemySupplyIdeal As AIMatrix) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    ''' <summary>front may be Nothing (whole map).</summary>
    Public Function SetFriendlyBottleNeckMatrix(ByVal front As AIFront, ByVal supply As AIMatrix, ByVal owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal mode As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function

    ''' <summary>Multiplier from VAR_MATRIX_STRENGTH for the unit attacking map hex (x, y).</summary>
    Public Function GetCombatMatrixModifierVersusHex(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Single
        Throw New NotImplementedException() ' issue 9: AI matrices
    End Function
End Class
