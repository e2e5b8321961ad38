' The movement and order helpers.
Partial Public Class HandyFunctionsclass

    ''' <summary>Fills EditObj.TempValue2 with the air supply needed around the hex.</summary>
    Public Sub AirSupplyNeeded(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Throw New NotImplementedException() ' issue 7: air supply overlay
    End Sub

    Public Sub MakeSupplyLayer(ByVal unr As Integer, ByVal flag As Boolean)
        Throw New NotImplementedException() ' issue 7: supply layer
    End Sub

    ''' <summary>The slowest SF type of the unit (or its SF index with returnSF), -1 if none.</summary>
    Public Function GetLowestSpeed(ByVal unr As Integer, Optional ByVal flag As Integer = -1, Optional ByVal returnSF As Boolean = False, Optional ByVal percent As Integer = -1) As Integer
        Throw New NotImplementedException() ' issue 7: move modes
    End Function

    ''' <summary>.x = move type sprite, .y = SF index or -1.</summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, ByVal flag As Boolean) As Coordinate
        Throw New NotImplementedException() ' issue 7: move modes
    End Function

    Public Function CanUnitMove(ByVal unr As Integer, ByVal flag As Boolean) As Boolean
        Throw New NotImplementedException() ' issue 7: movement
    End Function

    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 7: movement
    End Function

    Public Function CanUnitMoveFreeCheck(ByVal unr As Integer, ByVal withFuel As Boolean) As Boolean
        Throw New NotImplementedException() ' issue 7: movement
    End Function

    ''' <summary>Fills TempValue and TempCameFrom with the unit's move costs and paths; returns the path to (x, y).</summary>
    Public Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer, ByVal f13 As Boolean, ByVal f14 As Boolean) As CoordList
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Function

    Public Function MakeMovePredictionGroup(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer) As CoordList
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Function

    ''' <summary>Fills TempValue with the regime's reach from (x, y).</summary>
    Public Sub MakeMovePrediction2(ByVal regime As Integer, ByVal a As Integer, ByVal b As Integer, ByVal range As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal map As Integer = 0, Optional ByVal f1 As Boolean = False, Optional ByVal f2 As Boolean = False, Optional ByVal f3 As Boolean = False, Optional ByVal f4 As Boolean = False, Optional ByVal f5 As Boolean = False, Optional ByVal f6 As Boolean = False, Optional ByVal f7 As Boolean = False)
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Sub

    ''' <summary>Move prediction for the computer player: fills TempValue(0), TempCameFrom(0) and TempAttack(0).</summary>
    Public Sub MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer, ByVal i2 As Integer, ByVal extra1 As Object, ByVal maxCost As Integer, ByVal extra2 As Object, ByVal theater As AITheater)
        ' extra1 and extra2: every caller passes Nothing; their type is settled with the logic.
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Sub

    ''' <summary>AP cost of one step: .x = AP, .data2 = percent of power arriving.</summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal ux As Integer, ByVal uy As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, Optional ByVal f5 As Boolean = False, Optional ByVal f6 As Boolean = False, Optional ByVal f7 As Boolean = False, Optional ByVal f8 As Boolean = False, Optional ByVal i1 As Integer = -1, Optional ByVal i2 As Integer = 0, Optional ByVal i3 As Integer = 0, Optional ByVal f9 As Boolean = False, Optional ByVal i4 As Integer = 0, Optional ByVal i5 As Integer = -1, Optional ByVal f10 As Boolean = False, Optional ByVal i6 As Integer = 0) As Coordinate
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Function

    Public Sub MovementSpecialCoordSet(ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer, ByRef result As Coordinate)
        Throw New NotImplementedException() ' issue 7: movement prediction
    End Sub

    Public Sub GoIntoFBM(ByVal unr As Integer)
        Throw New NotImplementedException() ' issue 7: move modes
    End Sub

    Public Sub GoOutOfFBM(ByVal unr As Integer)
        Throw New NotImplementedException() ' issue 7: move modes
    End Sub

    Public Function IsDefensiveLineUnit(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 7: defensive lines
    End Function

    Public Function GetDefensiveLineUnits(ByVal unr As Integer) As UnitList
        Throw New NotImplementedException() ' issue 7: defensive lines
    End Function

    Public Function DefensiveLineCanSplit(ByVal unr As Integer, ByVal parts As Integer) As Boolean
        Throw New NotImplementedException() ' issue 7: defensive lines
    End Function

    Public Sub DefensiveLineJoin(ByVal unr As Integer)
        Throw New NotImplementedException() ' issue 7: defensive lines
    End Sub

    Public Sub DefensiveLineSplit(ByVal unr As Integer, ByVal mode As Integer)
        Throw New NotImplementedException() ' issue 7: defensive lines
    End Sub

    Public Function GetBlowBridgePts(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 7: bridges
    End Function

    Public Function CanConstructBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal side As Integer) As Boolean
        Throw New NotImplementedException() ' issue 7: bridges
    End Function

    Public Function CanAddRoadToHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer, ByVal roadHexes As CoordList) As Boolean
        Throw New NotImplementedException() ' issue 7: road construction
    End Function
End Class
