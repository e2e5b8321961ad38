''' <summary>
''' A front of the computer player: its kind and stance, its units, its hexes and objectives, and
''' the figures that the planner (AITheater) and the simulator (AIWorld) read and write.
''' </summary>
Public Class AIFront
    ' Identity and kind
    Public FrontID As Integer
    ''' <summary>1 frontline, 2 reserve; 3, 6, 8, 9 and 11/12 (encircled) are also used.</summary>
    Public FrontType As Integer
    ''' <summary>1 retreat, 2 hold, 3 attack; 4 and 5 are also used.</summary>
    Public Stance As Integer
    Public StartStance As Integer
    Public TargetFrontID As Integer = -1
    ''' <summary>Distance of a reserve front to its target front.</summary>
    Public Distance As Integer
    Public DefensiveZone As Integer
    Public OffensiveZone As Integer
    Public receivedJoin As Integer

    ' Units
    Public units As AIUnitList
    Public artUnits As AIUnitList
    Public orgUnits As AIUnitList

    ' Strength figures
    ''' <summary>Own against enemy strength.</summary>
    Public AverageStrength As Single
    Public OrigAverageStrength As Single
    Public Strength As Single
    ''' <summary>Own against enemy unit count.</summary>
    Public UnitCountRatio As Single
    ''' <summary>In percent.</summary>
    Public strengthModifier As Integer = 100
    ''' <summary>In percent, added to the front's power.</summary>
    Public OffensiveModifier As Integer
    Public enemyPower As Integer
    Public addedFictivePower As Integer

    ' Flags
    Public RealRetreat As Boolean
    Public PocketCleaning As Boolean
    Public sandUsage As Boolean
    Public hasSupplySource As Boolean
    Public TopOperation As Boolean

    ' Hexes and objectives (map coordinates)
    Public FrontHexes As Integer
    Public targetX As Integer = -1
    Public targetY As Integer = -1
    Public coordCount As Integer
    Public Coords() As Coordinate
    Public objectiveCounter As Integer
    ''' <summary>Objective hexes; data1 is the objective's kind.</summary>
    Public objective() As Coordinate
    Public vpScoreAveragePercent As Integer

    ' Figures written by AIWorld
    Public tempDelivered As Boolean
    Public tempOrigAutomatonPower As Integer
    Public tempPowerLeftAfterIteration As Integer
    Public StatAvgPercentageOutOfSupply As Integer
    Public StatLastPercentageOutOfSupply As Integer
    Public StatIterationCount As Integer
    Public statsHexLeftPercentage As Integer
    Public statLastPowerPercentageRun1 As Integer
    Public StatLastPowerPercentageFullRun As Integer
    Public retreatAverageScore As Integer

    Public Sub New()
        units = New AIUnitList
        artUnits = New AIUnitList
        orgUnits = New AIUnitList
        coordCount = -1
        ReDim Coords(0)
        objectiveCounter = -1
        ReDim objective(0)
    End Sub

    Public Sub New(ByVal tFrontID As Integer)
        Me.New()
        FrontID = tFrontID
    End Sub

    Public Sub AddCoord(ByVal tx As Integer, ByVal ty As Integer)
        coordCount += 1
        If coordCount > Coords.GetUpperBound(0) Then ReDim Preserve Coords(Math.Max(coordCount, Coords.GetUpperBound(0) * 2 + 1))
        Coords(coordCount) = New Coordinate
        Coords(coordCount).x = tx
        Coords(coordCount).y = ty
        Coords(coordCount).onmap = True
    End Sub

    Public Sub AddObjective(ByVal tx As Integer, ByVal ty As Integer, ByVal tdata1 As Integer)
        objectiveCounter += 1
        If objectiveCounter > objective.GetUpperBound(0) Then ReDim Preserve objective(Math.Max(objectiveCounter, objective.GetUpperBound(0) * 2 + 1))
        objective(objectiveCounter) = New Coordinate
        objective(objectiveCounter).x = tx
        objective(objectiveCounter).y = ty
        objective(objectiveCounter).onmap = True
        objective(objectiveCounter).data1 = tdata1
    End Sub

    ''' <summary>True when (x, y), a map hex, is one of Coords.</summary>
    Public Function HasCoord(ByVal x As Integer, ByVal y As Integer) As Boolean
        For i As Integer = 0 To coordCount
            If Coords(i).x = x AndAlso Coords(i).y = y Then Return True
        Next
        Return False
    End Function

    ''' <summary>Average map hex of the front's hexes in ai.frontMatrix (zoneID -1; Coords when it has none) or of a defensive zone's hexes in ai.VAR_MATRIX_ZONES; onmap False when there are none.</summary>
    Public Function GetAverageFrontCoordinate(ByVal zoneID As Integer) As Coordinate
        Dim ai As DC2AIClass = DrawMod.TGame.DC2AIObj
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim c As New Coordinate
        Dim sumX, sumY, count As Integer
        Dim m As AIMatrix = If(zoneID = -1, ai.frontMatrix, ai.VAR_MATRIX_ZONES)
        Dim v As Integer = If(zoneID = -1, FrontID, zoneID)
        If Not m Is Nothing Then
            For x As Integer = 0 To map.MapWidth
                For y As Integer = 0 To map.MapHeight
                    If m.Value(x, y) = v Then
                        sumX += x
                        sumY += y
                        count += 1
                    End If
                Next
            Next
        End If
        If count = 0 And zoneID = -1 Then
            For i As Integer = 0 To coordCount
                sumX += Coords(i).x
                sumY += Coords(i).y
                count += 1
            Next
        End If
        If count = 0 Then Return c
        c.x = CInt(sumX / count)
        c.y = CInt(sumY / count)
        c.onmap = True
        Return c
    End Function

    ''' <summary>The fronts whose hexes in ai.frontMatrix border this front's; Id is the FrontID, Weight the number of bordering sides.</summary>
    Public Function GetNeighbourFrontList() As SimpleList
        Dim ai As DC2AIClass = DrawMod.TGame.DC2AIObj
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim list As New SimpleList
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If ai.frontMatrix.Value(x, y) <> FrontID Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = AIMatrix.MapNeighbour(ai, x, y, d)
                    If Not n.onmap Then Continue For
                    Dim id As Integer = ai.frontMatrix.Value(n.x, n.y)
                    If id > 0 And id <> FrontID Then list.AddWeight(id, 1)
                Next
            Next
        Next
        Return list
    End Function

    ''' <summary>Summed power of the AI regime's units on this front's hexes in ai.frontMatrix: TempUnitPowerAbs with absolute, else TempUnitPower.</summary>
    Public Function GetPowerUnderFront(ByVal absolute As Boolean) As Integer
        Dim ai As DC2AIClass = DrawMod.TGame.DC2AIObj
        Dim data As DataClass = ai.game.Data
        Dim sum As Integer = 0
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            If unit.X < 0 OrElse unit.Regime <> ai.GetGameDataTurn() Then Continue For
            If ai.frontMatrix.Value(unit.X, unit.Y) <> FrontID Then Continue For
            sum += If(absolute, unit.TempUnitPowerAbs, unit.TempUnitPower)
        Next
        Return sum
    End Function

    ''' <summary>True when a hex of this front borders a land hex of the AI's side that belongs to no front (front id 0).</summary>
    Public Function HasFriendlyZeroBorder() As Boolean
        Dim ai As DC2AIClass = DrawMod.TGame.DC2AIObj
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim own As Integer = ai.GetRegime(ai.GetGameDataTurn())
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If ai.frontMatrix.Value(x, y) <> FrontID Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = AIMatrix.MapNeighbour(ai, x, y, d)
                    If Not n.onmap OrElse ai.frontMatrix.Value(n.x, n.y) <> 0 Then Continue For
                    Dim h As HexClass = map.HexObj(n.x, n.y)
                    If h.Regime > -1 AndAlso Not ai.game.Data.LandscapeTypeObj(h.LandscapeType).IsSea AndAlso ai.GetRegime(h.Regime) = own Then Return True
                Next
            Next
        Next
        Return False
    End Function
End Class
