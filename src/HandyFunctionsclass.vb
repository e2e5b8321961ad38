''' <summary>
''' The rules helpers: queries computed from the game's data, and loading a game.
''' </summary>
Public Class HandyFunctionsclass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Loads the game named by Data.LoadGame in place of the current one.</summary>
    Public Sub LoadGameNow()
        Dim path As String = game.Data.LoadGame
        game.Data = DataClass.deserialize(path)
        game.Data.LoadGame = ""
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Hex geometry and map
    ' ---------------------------------------------------------------------------------------

    ''' <summary>The neighbour of a hex in direction 1..6; .onmap is False off the map.</summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Throw New NotImplementedException() ' issue 4: hex geometry
    End Function

    ''' <summary>As HexNeighbour, never leaving the given map.</summary>
    Public Function HexNeighbourSameMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Throw New NotImplementedException() ' issue 4: hex geometry
    End Function

    ''' <summary>Hex distance between two hexes, counted no further than maxDist.</summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal maxDist As Integer = 9999) As Integer
        Throw New NotImplementedException() ' issue 4: hex geometry
    End Function

    ''' <summary>The side 1..6 of hex 1 that faces hex 2, -1 when they are not adjacent.</summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: hex geometry
    End Function

    Public Sub CenterOnXY(ByVal x As Integer, ByVal y As Integer, ByVal instant As Boolean, ByVal screenX As Integer, ByVal screenY As Integer)
        Throw New NotImplementedException() ' issue 6: map view position
    End Sub

    ''' <summary>Centres the map view on the selection (-1, -1) or on the given hex.</summary>
    Public Sub SetcornerXY2(ByVal x As Integer, ByVal y As Integer, ByVal instant As Boolean)
        Throw New NotImplementedException() ' issue 6: map view position
    End Sub

    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal withCoordinates As Boolean = False) As String
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    ''' <summary>Gives the hex a new random sprite variant.</summary>
    Public Sub RandomizeHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Throw New NotImplementedException() ' issue 4: hex queries
    End Sub

    Public Function IsHexSea(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea
    End Function

    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    Public Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return HexRoadCount(x, y, map) > 0
    End Function

    ''' <summary>Number of hexsides of the hex that carry a road.</summary>
    Public Function HexRoadCount(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim n As Integer = 0
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For side As Integer = 0 To 5
            If hex.RoadType(side) > -1 Then n += 1
        Next
        Return n
    End Function

    Public Function HasHexBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For side As Integer = 0 To 5
            If hex.Bridge(side) Then Return True
        Next
        Return False
    End Function

    Public Function HasHexBrokenBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    Public Function HasHexNavyUnit(ByVal x As Integer, ByVal y As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    ''' <summary>Cheapest move-cost class on the hex (1 road, 2 cheap terrain).</summary>
    Public Function HexLowestRulevar99moveCost(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    Public Function HexAverageEntrenchment(ByVal x As Integer, ByVal y As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    ''' <summary>Stacking points of all units on the hex.</summary>
    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    ''' <summary>Stacking multiplier of an airfield hex; below 1 is a penalty.</summary>
    Public Function GetAirFieldStackModifier(ByVal x As Integer, ByVal y As Integer, ByVal unr As Integer) As Single
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    ''' <summary>The regime's fuel slot index at the hex, -1 if none.</summary>
    Public Function GetFuelSlot949(ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: hex queries
    End Function

    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As Boolean
        Throw New NotImplementedException() ' issue 4: hex/unit queries
    End Function

    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Boolean
        Throw New NotImplementedException() ' issue 4: hex/unit queries
    End Function

    ''' <summary>The unit under the clicked pixel (px, py) of the hex, -1 if none.</summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal newHex As Boolean, ByVal button As Integer, ByVal px As Integer, ByVal py As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False) As Integer
        Throw New NotImplementedException() ' issue 4: hex/unit queries
    End Function

    ''' <summary>Fills EditObj.TempLos(0) with the line of sight from the hex.</summary>
    Public Sub SetTempLos(ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, ByVal flag1 As Boolean, Optional ByVal flag2 As Boolean = False)
        Throw New NotImplementedException() ' issue 4: hex queries (line of sight)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Regimes and look-ups
    ' ---------------------------------------------------------------------------------------

    ''' <summary>The regime that controls the given regime number.</summary>
    Public Function GetRegime(ByVal regime As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: regime queries
    End Function

    Public Function IsAlliedOrSelf(ByVal regime1 As Integer, ByVal regime2 As Integer, Optional ByVal flag As Boolean = False) As Boolean
        Throw New NotImplementedException() ' issue 4: regime queries
    End Function

    Public Function IsHostileNotSelf(ByVal regime1 As Integer, ByVal regime2 As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: regime queries
    End Function

    ''' <summary>Number of regimes not played by the computer.</summary>
    Public Function GetHumanPlayers() As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).AI = False Then n += 1
        Next
        Return n
    End Function

    ''' <summary>The high command unit of the regime, -1 if none.</summary>
    Public Function GetHighCommand_dc5(ByVal regime As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    ''' <summary>Index of the string list with the given id, -1 if none.</summary>
    Public Function GetStringListByID(ByVal id As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: look-ups (string lists carry no id yet)
    End Function

    ''' <summary>Unit number of the unit with the given AI id, -1 if it is gone.</summary>
    Public Function GetUnitByAIid(ByVal aiid As Integer) As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).AIid = aiid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the historical unit with the given id, -1 if none.</summary>
    Public Function GetHistoricalUnitByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The unit that is sub part subPart of historical unit historical, -1 if none.</summary>
    Public Function GetUnitByHistorical(ByVal historical As Integer, ByVal subPart As Integer) As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = historical And game.Data.UnitObj(i).HistoricalSubPart = subPart Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Number of units that are sub parts of the historical unit.</summary>
    Public Function GetHistoricalsSubUnitCount(ByVal historical As Integer) As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = historical Then n += 1
        Next
        Return n
    End Function

    ''' <summary>The template (TOE) unit for a historical sub part id.</summary>
    Public Function GetPreDef(ByVal subPartId As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    ''' <summary>The historical unit's visible variable (portrait switch).</summary>
    Public Function GetVisibleHisVar(ByVal historical As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetMonth(ByVal month As Integer) As String
        Select Case month
            Case 1 : Return "January"
            Case 2 : Return "February"
            Case 3 : Return "March"
            Case 4 : Return "April"
            Case 5 : Return "May"
            Case 6 : Return "June"
            Case 7 : Return "July"
            Case 8 : Return "August"
            Case 9 : Return "September"
            Case 10 : Return "October"
            Case 11 : Return "November"
            Case 12 : Return "December"
        End Select
        Return ""
    End Function

    Public Function GetRomanNumerical(ByVal n As Integer) As String
        Dim values() As Integer = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim symbols() As String = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim s As String = ""
        For i As Integer = 0 To values.Length - 1
            Do While n >= values(i)
                s &= symbols(i)
                n -= values(i)
            Loop
        Next
        Return s
    End Function

    Public Function GetUDSmanagementTabName(ByVal tabNr As Integer, ByVal flag As Boolean) As String
        Throw New NotImplementedException() ' issue 10: top bar
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: visibility and estimates
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Above 0 when the regime can see the unit.</summary>
    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal regime As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (visibility)
    End Function

    ''' <summary>.x = how much the regime knows of the unit (0-3, 3 exact), .y = recon value.</summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regime As Integer, ByVal flag As Boolean) As Coordinate
        Throw New NotImplementedException() ' issue 4: unit queries (visibility)
    End Function

    ''' <summary>Seeds Rnd for the unit so fogged estimates stay the same between draws.</summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal seed As Integer)
        Throw New NotImplementedException() ' issue 4: unit queries (fogged estimates)
    End Sub

    Public Function GetEffectiveRecon(ByVal recon As Integer) As Integer
        Throw New NotImplementedException() ' issue 8: combat recon
    End Function

    Public Function GetStackWithFOW(ByVal unr As Integer, ByVal regime As Integer, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (visibility)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: composition, strength and condition
    ' ---------------------------------------------------------------------------------------

    Public Function GetPower(ByVal unr As Integer, ByVal regime As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal reconValue As Integer, ByVal fullRecon As Boolean, ByVal flag4 As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetStartPower(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function CheckIsBattlegroup(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function CheckIfInCorrectFrontzone(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    ''' <summary>Up to 8 sub formations to draw: Id = SF, Data1 = column, Data2 = draw flag, Data3 = kind, Data4 = qty.</summary>
    Public Function Get8Subformations(ByVal unr As Integer, ByVal flag1 As Integer, ByVal split As Boolean) As SimpleList
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageBaseMor(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageVigor(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageEntrenchAboveAuto(ByVal unr As Integer, ByVal flag As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageOffensiveMod(ByVal unr As Integer, ByVal rounds As Integer, ByVal artillery As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageOffensiveMod_SupplyOnly(ByVal unr As Integer, ByVal supply As Boolean, ByVal withFuel As Boolean, ByVal rounds As Integer, ByVal artillery As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageDefensiveMod(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetAverageDefensiveMod_SupplyOnly(ByVal unr As Integer, ByVal withFuel As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetArtPercent(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetMaxArtRange(ByVal unr As Integer, Optional ByVal flag As Integer = 0) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetMaxDirectRange(ByVal unr As Integer, Optional ByVal flag As Integer = 0) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitBestArtRange(ByVal unr As Integer, ByVal data As DataClass) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function HasUnitArtSF(ByVal unr As Integer, ByVal data As DataClass) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitWeight(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitExcessWeight(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal kind As Integer, ByVal used As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    ''' <summary>Engineering points of the unit.</summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: HQ and staff
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Percent of HQ control the unit gets.</summary>
    Public Function Gethqpow(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetRealHqCombatImprovementPercentage(ByVal hq As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetStaffPercent(ByVal hq As Integer, ByVal combat As Boolean, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetStaffCombatMod(ByVal unr As Integer) As Single
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetStaffMoraleMod(ByVal unr As Integer) As Single
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetStaffNeeded(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function HowmanyHQsBelow(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries (HQ)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: supply and fuel
    ' ---------------------------------------------------------------------------------------

    Public Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function UnitSupplyStore(ByVal unr As Integer, ByVal flag As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function UnitSupplyUse(ByVal unr As Integer, ByVal flag As Boolean, ByVal flag2 As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function UnitMaximumFuelReserve(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function DoesUnitUseFuel(ByVal unr As Integer) As Boolean
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function GetStockpileUsePerRound(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function GetMaxStockpile(ByVal unr As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    ''' <summary>Effective supply request percent after the HQ chain; value -1 = the unit's own.</summary>
    Public Function GetAggregatedSupplyRequest(ByVal unr As Integer, ByVal value As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    Public Function GetAggregatedReplacementRequest(ByVal unr As Integer, ByVal value As Integer) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries (supply)
    End Function

    ''' <summary>Fills EditObj.TempValue2 with the air supply needed around the hex.</summary>
    Public Sub AirSupplyNeeded(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Throw New NotImplementedException() ' issue 7: air supply overlay
    End Sub

    Public Sub MakeSupplyLayer(ByVal unr As Integer, ByVal flag As Boolean)
        Throw New NotImplementedException() ' issue 7: supply layer
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Movement, predictions and move modes
    ' ---------------------------------------------------------------------------------------

    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal flag As Boolean = False) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

    Public Function GetLowestAirRdn(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 4: unit queries
    End Function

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

    ' ---------------------------------------------------------------------------------------
    ' Defensive lines, bridges, roads, production
    ' ---------------------------------------------------------------------------------------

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

    Public Function CanProduceItem(ByVal loc As Integer, ByVal regime As Integer, ByVal item As Integer, Optional ByVal flag1 As Integer = -1, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As CanProduceItemResult
        Throw New NotImplementedException() ' issue 4: production rules
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Combat
    ' ---------------------------------------------------------------------------------------

    ''' <summary>May the unit attack the target hex; .Data = partial share 1-99 %.</summary>
    Public Function CanDoLandAttack2(ByVal unr As Integer, ByVal target As Coordinate) As OrderResult
        Throw New NotImplementedException() ' issue 8: combat eligibility
    End Function

    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal flag As Boolean) As Boolean
        Throw New NotImplementedException() ' issue 8: combat eligibility
    End Function

    ''' <summary>Units that fire at a unit moving into (x, y).</summary>
    Public Function GetInterceptFireUnits(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxUnits As Integer) As UnitList
        Throw New NotImplementedException() ' issue 8: intercept fire
    End Function

    ''' <summary>Odds simulation for the attack being prepared in EditObj.</summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    Public Function CombatPreviewStats_v2(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    Public Function GetUnitHiddenTroopsPercWhenCombat(ByVal units As UnitList, ByVal ranged As Boolean) As Integer
        Throw New NotImplementedException() ' issue 8: combat preview
    End Function

    ''' <summary>Attack bonus for attacks from several sides.</summary>
    Public Function GetConcentricBonus(ByVal sides As Neighbours, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Single
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function

    Public Function GetConcentricBonus2Prognosis(ByVal withArtillery As Boolean, ByVal flag As Boolean) As Single
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function

    Public Function maxAttackStackPrognosis(ByVal flag As Boolean) As Integer
        Throw New NotImplementedException() ' issue 8: combat modifiers
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Action cards
    ' ---------------------------------------------------------------------------------------

    Public Function CardSelectHexTestPossible(ByVal card As Integer, ByVal areaSlot As Integer, ByVal areaValue As Integer) As Boolean
        Throw New NotImplementedException() ' issue 10: action cards
    End Function

    Public Function CardSelectUnitTestPossible(ByVal card As Integer) As Boolean
        Throw New NotImplementedException() ' issue 10: action cards
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Temp buffers in EditObj
    ' ---------------------------------------------------------------------------------------

    ''' <summary>One matrix per map, every hex set to value; matrices of the right size are reused.</summary>
    Private Function ResetMatrices(ByVal old() As MapMatrix2, ByVal value As Integer) As MapMatrix2()
        Dim data As DataClass = game.Data
        Dim result() As MapMatrix2 = old
        If IsNothing(result) OrElse result.Length <> data.MapCounter + 1 Then ReDim result(data.MapCounter)
        For m As Integer = 0 To data.MapCounter
            If IsNothing(result(m)) OrElse result(m).Width <> data.MapObj(m).MapWidth OrElse result(m).Height <> data.MapObj(m).MapHeight Then
                result(m) = New MapMatrix2(data.MapObj(m).MapWidth, data.MapObj(m).MapHeight)
            End If
            result(m).SetAllValuesTo(value)
        Next
        Return result
    End Function

    ''' <summary>Resets EditObj.TempValue (move costs) to value on every map.</summary>
    Public Sub RedimTempValue(ByVal value As Integer, Optional ByVal limit As Object = Nothing)
        ' limit: every caller passes Nothing.
        game.EditObj.TempValue = ResetMatrices(game.EditObj.TempValue, value)
    End Sub

    Public Sub RedimTempValue2(ByVal value As Integer)
        game.EditObj.TempValue2 = ResetMatrices(game.EditObj.TempValue2, value)
    End Sub

    Public Sub RedimTempValue3(ByVal value As Integer)
        game.EditObj.TempValue3 = ResetMatrices(game.EditObj.TempValue3, value)
    End Sub

    Public Sub RedimTempValue4(ByVal value As Integer)
        game.EditObj.TempValue4 = ResetMatrices(game.EditObj.TempValue4, value)
    End Sub

    Public Sub RedimTempValueSpecial(ByVal value As Integer)
        game.EditObj.TempValueSpecial = ResetMatrices(game.EditObj.TempValueSpecial, value)
    End Sub

    Public Sub RedimTempValueSpecial2(ByVal value As Integer)
        game.EditObj.TempValueSpecial2 = ResetMatrices(game.EditObj.TempValueSpecial2, value)
    End Sub

    Public Sub RedimTempLosValue()
        game.EditObj.TempLos = ResetMatrices(game.EditObj.TempLos, 0)
    End Sub

    Public Sub RedimTempObstructValue()
        game.EditObj.TempObstruct = ResetMatrices(game.EditObj.TempObstruct, 0)
    End Sub

    ''' <summary>New, empty back-links (EditObj.TempCameFrom) for every map.</summary>
    Public Sub RedimTempCameFrom()
        Dim data As DataClass = game.Data
        ReDim game.EditObj.TempCameFrom(data.MapCounter)
        For m As Integer = 0 To data.MapCounter
            game.EditObj.TempCameFrom(m) = New MapMatrix2Coordinate(data.MapObj(m).MapWidth, data.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>New attack flags (EditObj.TempAttack), all False, for every map.</summary>
    Public Sub RedimTempAttack(ByVal flag As Boolean)
        Dim data As DataClass = game.Data
        ReDim game.EditObj.TempAttack(data.MapCounter)
        For m As Integer = 0 To data.MapCounter
            game.EditObj.TempAttack(m) = New MapMatrix2Plus6(data.MapObj(m).MapWidth, data.MapObj(m).MapHeight)
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Files
    ' ---------------------------------------------------------------------------------------

    Public Sub doscreenshot(ByVal prefix As String, ByVal flag As Integer)
        Throw New NotImplementedException() ' issue 4: save files
    End Sub

    ''' <summary>Compresses the saved game at path.</summary>
    Public Sub ZipFile(ByVal path As String)
        Throw New NotImplementedException() ' issue 4: save files
    End Sub
End Class
