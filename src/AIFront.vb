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

    ''' <summary>Average map hex of the front (zoneID -1) or of a defensive zone.</summary>
    Public Function GetAverageFrontCoordinate(ByVal zoneID As Integer) As Coordinate
        Throw New NotImplementedException() ' issue 9: average hex of a front or defensive zone
    End Function

    ''' <summary>The fronts bordering this one; Id is the FrontID.</summary>
    Public Function GetNeighbourFrontList() As SimpleList
        Throw New NotImplementedException() ' issue 9: fronts bordering a front
    End Function

    Public Function GetPowerUnderFront(ByVal tflag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 9: own power under a front
    End Function

    Public Function HasFriendlyZeroBorder() As Boolean
        Throw New NotImplementedException() ' issue 9: front borders own hexes of no front
    End Function
End Class
