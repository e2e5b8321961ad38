''' <summary>One hex of a map: terrain, owner, locations, hexside features, units and per-regime values.</summary>
<Serializable()> Public Class HexClass
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public SpecialType As Integer = -1
    Public SpecialSprite As Integer = -1
    Public Regime As Integer = -1
    Public Name As String = ""
    Public VP As Integer
    Public HeightLevel As Integer
    Public MaxRecon As Integer
    Public MaxLos As Integer
    ' Location indices, -1 for none; Location2 is the supply base slot, Location3 the industry or fort slot.
    Public Location As Integer = -1
    Public Location2 As Integer = -1
    Public Location3 As Integer = -1
    ' Units on the hex: UnitCounter is the last used index of UnitList, -1 when empty.
    Public UnitCounter As Integer = -1
    Public UnitList() As Integer
    ' Per hexside 0-5: river and road type (-1 none), bridge, bridge type (1 weak), traffic points and pull.
    Public RiverType() As Integer
    Public RoadType() As Integer
    Public Bridge() As Boolean
    Public BridgeType() As Integer
    Public LISpoints() As Integer
    Public LISpull() As Integer
    ' Area codes per slot.
    Public AreaCode() As Integer
    ' Hex library variables: HexLibVarNr(i) is a LibVarObj index, HexLibVarValue(i) its value here.
    Public HexLibVarCounter As Integer = -1
    Public HexLibVarNr() As Integer
    Public HexLibVarValue() As Integer
    ' Per regime (sized by RedimRegimes).
    Public APPenalty() As Integer
    Public BattlePenalty() As Integer
    Public BattleStack() As Integer
    Public BattleStackArt() As Integer
    Public BattleStackAir() As Integer
    Public ZocPts() As Integer
    Public ReconPts() As Integer
    Public SupplyLost() As Integer
    Public PowerPointsLost() As Integer
    Public SupplyKilled() As Integer
    Public PowerPointsKilled() As Integer
    Public SeeNow() As Integer

    Public Sub New()
        ReDim UnitList(0)
        ReDim RiverType(5)
        For i As Integer = 0 To RiverType.GetUpperBound(0)
            RiverType(i) = -1
        Next
        ReDim RoadType(5)
        For i As Integer = 0 To RoadType.GetUpperBound(0)
            RoadType(i) = -1
        Next
        ReDim Bridge(5)
        ReDim BridgeType(5)
        ReDim LISpoints(5)
        ReDim LISpull(5)
        ReDim AreaCode(9)
        ReDim HexLibVarNr(0)
        ReDim HexLibVarValue(0)
        ReDim APPenalty(0)
        ReDim BattlePenalty(0)
        ReDim BattleStack(0)
        ReDim BattleStackArt(0)
        ReDim BattleStackAir(0)
        ReDim ZocPts(0)
        ReDim ReconPts(0)
        ReDim SupplyLost(0)
        ReDim PowerPointsLost(0)
        ReDim SupplyKilled(0)
        ReDim PowerPointsKilled(0)
        ReDim SeeNow(0)
    End Sub

    Public Sub New(ByVal regimeCounter As Integer)
        Me.New()
        RedimRegimes(regimeCounter)
    End Sub

    ''' <summary>A regime's visibility of the hex; below 1 means shrouded.</summary>
    Default Public Property Visibility(ByVal regime As Integer) As Integer
        Get
            Return SeeNow(regime)
        End Get
        Set(ByVal value As Integer)
            SeeNow(regime) = value
        End Set
    End Property

    ''' <summary>Sizes the per-regime arrays to regimes 0..regimeCounter, keeping their values.</summary>
    Public Sub RedimRegimes(ByVal regimeCounter As Integer)
        Dim n As Integer = Math.Max(0, regimeCounter)
        ReDim Preserve APPenalty(n)
        ReDim Preserve BattlePenalty(n)
        ReDim Preserve BattleStack(n)
        ReDim Preserve BattleStackArt(n)
        ReDim Preserve BattleStackAir(n)
        ReDim Preserve ZocPts(n)
        ReDim Preserve ReconPts(n)
        ReDim Preserve SupplyLost(n)
        ReDim Preserve PowerPointsLost(n)
        ReDim Preserve SupplyKilled(n)
        ReDim Preserve PowerPointsKilled(n)
        ReDim Preserve SeeNow(n)
    End Sub

    Public Function get_BattleStack(ByVal regime As Integer) As Integer
        Return BattleStack(regime)
    End Function

    Public Function get_BattleStackArt(ByVal regime As Integer) As Integer
        Return BattleStackArt(regime)
    End Function

    Public Function get_ReconPts(ByVal regime As Integer) As Integer
        Return ReconPts(regime)
    End Function

    ''' <summary>Value of hex library variable libVarNr here, 0 when the hex has none.</summary>
    Public Function GetHexLibVarValue(ByVal libVarNr As Integer) As Integer
        For i As Integer = 0 To HexLibVarCounter
            If HexLibVarNr(i) = libVarNr Then Return HexLibVarValue(i)
        Next
        Return 0
    End Function

    Public Sub SetHexLibVarValue(ByVal libVarNr As Integer, ByVal value As Integer)
        For i As Integer = 0 To HexLibVarCounter
            If HexLibVarNr(i) = libVarNr Then
                HexLibVarValue(i) = value
                Exit Sub
            End If
        Next
        HexLibVarCounter += 1
        ReDim Preserve HexLibVarNr(HexLibVarCounter)
        ReDim Preserve HexLibVarValue(HexLibVarCounter)
        HexLibVarNr(HexLibVarCounter) = libVarNr
        HexLibVarValue(HexLibVarCounter) = value
    End Sub

    Public Sub AddUnitList(ByVal unr As Integer)
        UnitCounter += 1
        If UnitCounter > UnitList.GetUpperBound(0) Then ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    Public Sub RemoveUnitList(ByVal unr As Integer)
        For i As Integer = 0 To UnitCounter
            If UnitList(i) = unr Then
                For j As Integer = i To UnitCounter - 1
                    UnitList(j) = UnitList(j + 1)
                Next
                UnitCounter -= 1
                Exit Sub
            End If
        Next
    End Sub
End Class
