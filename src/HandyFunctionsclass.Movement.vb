' The movement and order helpers.
Partial Public Class HandyFunctionsclass

    ''' <summary>Fills EditObj.TempValue2 with the air supply needed around the hex.</summary>
    Public Sub AirSupplyNeeded(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        ' The need grows with the distance from the base: one point a hex.
        RedimTempValue2(9999)
        Dim m As MapClass = game.Data.MapObj(map)
        For tx As Integer = 0 To m.MapWidth
            For ty As Integer = 0 To m.MapHeight
                game.EditObj.TempValue2(map).Value(tx, ty) = Distance(x, y, map, tx, ty, map)
            Next
        Next
    End Sub

    ''' <summary>Fills EditObj.TempSup and TempSupCameFrom: AP from the regime's supply sources and bases, 9999 beyond RuleVar(3).</summary>
    Public Sub MakeSupplyLayer(ByVal unr As Integer, ByVal flag As Boolean)
        Dim d As DataClass = game.Data
        Dim regime As Integer = d.Turn
        If unr > -1 Then regime = d.UnitObj(unr).Regime
        game.EditObj.TempSup = ResetMatrices(game.EditObj.TempSup, 9999)
        ReDim game.EditObj.TempSupCameFrom(d.MapCounter)
        For m As Integer = 0 To d.MapCounter
            game.EditObj.TempSupCameFrom(m) = New MapMatrix2Coordinate(d.MapObj(m).MapWidth, d.MapObj(m).MapHeight)
            Dim starts As New CoordList
            For i As Integer = 0 To d.LocCounter
                Dim l As LocationClass = d.LocObj(i)
                If l.Map = m AndAlso d.MapObj(m).HexObj(l.X, l.Y).Regime = regime AndAlso (d.LocTypeObj(l.Type).isSupplySource Or d.LocTypeObj(l.Type).isSupplyBase) Then starts.AddCoord(l.X, l.Y, m)
            Next
            Dim mt As Integer = CInt(d.RuleVar(99))
            Spread(m, starts, CInt(d.RuleVar(3)), Function(fx, fy, tx, ty) MoveTypeStepCost(mt, False, False, fx, fy, tx, ty, m), Function(tx, ty) Not IsHostileNotSelf(regime, d.MapObj(m).HexObj(tx, ty).Regime), game.EditObj.TempSup(m), game.EditObj.TempSupCameFrom(m))
        Next
    End Sub

    ''' <summary>The slowest SF type of the unit (or its SF index with returnSF), -1 if none.</summary>
    Public Function GetLowestSpeed(ByVal unr As Integer, Optional ByVal flag As Integer = -1, Optional ByVal returnSF As Boolean = False, Optional ByVal percent As Integer = -1) As Integer
        ' The slowest is the troop whose move type costs most on the unit's hex. percent (the
        ' motorization share of RuleVar(490)) changes nothing in these rules.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim best As Integer = -1
        Dim bestCost As Integer = -1
        Dim lt As Integer = 0
        If u.RealX(game) > -1 Then lt = game.Data.MapObj(u.Map).HexObj(u.RealX(game), u.RealY(game)).LandscapeType
        For s As Integer = 0 To u.SFCount
            Dim c As Integer = game.Data.LandscapeTypeObj(lt).MoveCost(SFMoveType(u.SFList(s)))
            If c > bestCost Then
                bestCost = c
                best = s
            End If
        Next
        If best = -1 Then Return -1
        If returnSF Then Return u.SFList(best)
        Return game.Data.SFObj(u.SFList(best)).Type
    End Function

    ''' <summary>.x = move type sprite, .y = SF index or -1.</summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, ByVal flag As Boolean) As Coordinate
        ' The slowest troop sets the unit's move type; its symbol is the logo. Too little recon shows none.
        Dim c As Coordinate
        c.x = -1
        c.y = -1
        If recon.x < 3 Then Return c
        Dim sf As Integer = GetLowestSpeed(unr, -1, True)
        If sf = -1 Then Return c
        c.x = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SymbolSpriteID
        c.y = sf
        Return c
    End Function

    ''' <summary>True when the unit is on the map, not carried or in fire brigade mode, and has AP and fuel to move.</summary>
    Public Function CanUnitMove(ByVal unr As Integer, ByVal flag As Boolean) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Or u.SFCount < 0 Or u.attachedTo > -1 Or u.FireBrigadeMode > 0 Then Return False
        If GetLowestAp(unr) < 1 Then Return False
        Return CanUnitMoveFreeCheck(unr, False)
    End Function

    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        Return CanUnitMove(unr, False)
    End Function

    ''' <summary>False when troops that burn fuel have none left; ignoreFuel leaves fuel out.</summary>
    Public Function CanUnitMoveFreeCheck(ByVal unr As Integer, ByVal ignoreFuel As Boolean) As Boolean
        If ignoreFuel Then Return True
        Return Not (DoesUnitUseFuel(unr) And game.Data.UnitObj(unr).Fuel <= 0)
    End Function

    ''' <summary>Fills TempValue and TempCameFrom with the unit's move costs and paths; returns the path to (x, y).</summary>
    Public Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer, ByVal f13 As Boolean, ByVal f14 As Boolean) As CoordList
        ' Returns the hexes to repaint: the unit's hex first, then every hex in reach or under attack.
        Return PredictUnit(unr, x, y, map, attackMode, extraAP)
    End Function

    Public Function MakeMovePredictionGroup(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer) As CoordList
        ' A hex is in the group's reach when every unit of the group reaches it; it costs what the
        ' slowest pays. The group is the one the map window's group move takes.
        Dim d As DataClass = game.Data
        Dim cost As MapMatrix2 = Nothing
        Dim came As MapMatrix2Coordinate = Nothing
        Dim attack As MapMatrix2Plus6 = Nothing
        For Each gu As Integer In GroupUnits(unr)
            PredictUnit(gu, d.UnitObj(gu).X, d.UnitObj(gu).Y, d.UnitObj(gu).Map, attackMode, extraAP)
            Dim tv As MapMatrix2 = game.EditObj.TempValue(map)
            If IsNothing(cost) Then
                cost = tv.Clone
                came = game.EditObj.TempCameFrom(map).Clone
                attack = game.EditObj.TempAttack(map).Clone
            Else
                For tx As Integer = 0 To cost.Width
                    For ty As Integer = 0 To cost.Height
                        If tv.Value(tx, ty) > cost.Value(tx, ty) Then
                            cost.Value(tx, ty) = tv.Value(tx, ty)
                            came.Value(tx, ty) = game.EditObj.TempCameFrom(map).Value(tx, ty)
                        End If
                        For s As Integer = 0 To 5
                            attack.Value(tx, ty, s) = attack.Value(tx, ty, s) And game.EditObj.TempAttack(map).Value(tx, ty, s)
                        Next
                    Next
                Next
            End If
        Next
        If IsNothing(cost) Then Return PredictUnit(unr, x, y, map, attackMode, extraAP)
        game.EditObj.TempValue(map) = cost
        game.EditObj.TempCameFrom(map) = came
        game.EditObj.TempAttack(map) = attack
        Return ReachList(x, y, map)
    End Function

    ''' <summary>Fills TempValue with the regime's reach from (x, y).</summary>
    Public Sub MakeMovePrediction2(ByVal regime As Integer, ByVal moveType As Integer, ByVal b As Integer, ByVal range As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal map As Integer = 0, Optional ByVal f1 As Boolean = False, Optional ByVal f2 As Boolean = False, Optional ByVal f3 As Boolean = False, Optional ByVal f4 As Boolean = False, Optional ByVal f5 As Boolean = False, Optional ByVal f6 As Boolean = False, Optional ByVal f7 As Boolean = False)
        ' A moveType outside 0 to 99 stands for the supply move type RuleVar(99); hexes of hostile
        ' regimes are closed. Costs above range are 9999.
        Dim d As DataClass = game.Data
        Dim mt As Integer = moveType
        If mt < 0 Or mt > 99 Then mt = CInt(d.RuleVar(99))
        RedimTempValue(9999)
        RedimTempCameFrom()
        Dim starts As New CoordList
        starts.AddCoord(x, y, map)
        Spread(map, starts, range, Function(fx, fy, tx, ty) MoveTypeStepCost(mt, False, False, fx, fy, tx, ty, map), Function(tx, ty) Not IsHostileNotSelf(regime, d.MapObj(map).HexObj(tx, ty).Regime), game.EditObj.TempValue(map), game.EditObj.TempCameFrom(map))
    End Sub

    ''' <summary>Move prediction for the computer player: fills TempValue(0), TempCameFrom(0) and TempAttack(0).</summary>
    Public Sub MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal attackMode As Boolean, ByVal extraAP As Integer, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal i1 As Integer, ByVal i2 As Integer, ByVal extra1 As Object, ByVal maxCost As Integer, ByVal extra2 As Object, ByVal theater As AITheater)
        ' extra1 and extra2: every caller passes Nothing. The player's prediction, except that a
        ' plain move keeps off hexes of hostile regimes (the planners send a unit into one only as
        ' an attack), and in attackMode an empty hostile hex is open to attack (taken by moving in)
        ' from each side it is reached from.
        PredictUnit(unr, x, y, map, attackMode, extraAP, Not attackMode)
        If Not attackMode Or unr < 0 Then Exit Sub
        Dim regime As Integer = game.Data.UnitObj(unr).Regime
        Dim cost As MapMatrix2 = game.EditObj.TempValue(map)
        For ex As Integer = 0 To cost.Width
            For ey As Integer = 0 To cost.Height
                If Not IsHostileNotSelf(regime, game.Data.MapObj(map).HexObj(ex, ey).Regime) OrElse VisibleEnemyUnitsInHex(ex, ey, map, regime) Then Continue For
                For dir As Integer = 1 To 6
                    Dim c As Coordinate = HexNeighbour(ex, ey, map, dir)
                    If c.onmap AndAlso cost.Value(c.x, c.y) < 9999 AndAlso UnitStepCost(unr, c.x, c.y, ex, ey, map) < 9999 Then game.EditObj.TempAttack(map).Value(ex, ey, dir - 1) = True
                Next
            Next
        Next
    End Sub

    ''' <summary>AP cost of one step: .x = AP, .data2 = percent of power arriving.</summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal ux As Integer, ByVal uy As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, Optional ByVal f5 As Boolean = False, Optional ByVal f6 As Boolean = False, Optional ByVal f7 As Boolean = False, Optional ByVal f8 As Boolean = False, Optional ByVal i1 As Integer = -1, Optional ByVal i2 As Integer = 0, Optional ByVal i3 As Integer = 0, Optional ByVal f9 As Boolean = False, Optional ByVal i4 As Integer = 0, Optional ByVal i5 As Integer = -1, Optional ByVal f10 As Boolean = False, Optional ByVal i6 As Integer = 0) As Coordinate
        ' The whole unit arrives (100 %) when the step is possible, nothing when it is not.
        Dim c As Coordinate
        c.x = 9999
        If fmap = tmap Then c.x = UnitStepCost(unr, fx, fy, tx, ty, fmap)
        If c.x < 9999 Then c.data2 = 100
        Return c
    End Function

    Public Sub MovementSpecialCoordSet(ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer, ByRef result As Coordinate)
        ' No special movement (such as a hex out of reach for lack of fuel, mark 1) applies to a
        ' target hex in these rules: the mark is 0.
        result.x = 0
        result.y = 0
    End Sub

    ''' <summary>Fire brigade mode: the unit stays in combat mode, ready to join battles nearby.</summary>
    Public Sub GoIntoFBM(ByVal unr As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Or u.attachedTo > -1 Then Exit Sub
        u.moveMode = 0
        u.FireBrigadeMode = 1
    End Sub

    Public Sub GoOutOfFBM(ByVal unr As Integer)
        game.Data.UnitObj(unr).FireBrigadeMode = 0
    End Sub

    ' Defensive lines: defLineModeHisID is -1 for a unit outside a line, -2 for a whole unit in
    ' line mode (DLM) and the historical unit's ID for each part of a split line (dlm).

    Public Function IsDefensiveLineUnit(ByVal unr As Integer) As Boolean
        Return game.Data.UnitObj(unr).defLineModeHisID <> -1
    End Function

    ''' <summary>The unit and the other parts of its line.</summary>
    Public Function GetDefensiveLineUnits(ByVal unr As Integer) As UnitList
        Dim list As New UnitList
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.defLineModeHisID = -1 Then Return list
        For i As Integer = 0 To game.Data.UnitCounter
            If i = unr OrElse (u.defLineModeHisID > -1 And game.Data.UnitObj(i).defLineModeHisID = u.defLineModeHisID And game.Data.UnitObj(i).Historical = u.Historical) Then list.add(i)
        Next
        Return list
    End Function

    ''' <summary>True when the unit can give parts new units: a real, placed non-HQ unit with at least parts + 1 of each troop and room in its hex.</summary>
    Public Function DefensiveLineCanSplit(ByVal unr As Integer, ByVal parts As Integer) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.IsHQ Or u.PreDef > -1 Or u.X < 0 Or u.Historical < 0 Or u.SFCount < 0 Or parts < 1 Then Return False
        If game.Data.MapObj(u.Map).HexObj(u.X, u.Y).UnitCounter + parts > 15 Then Return False
        For s As Integer = 0 To u.SFCount
            If game.Data.SFObj(u.SFList(s)).Qty < parts + 1 Then Return False
        Next
        Return True
    End Function

    ''' <summary>Puts the unit in line mode; the parts of its line in its hex merge back into it.</summary>
    Public Sub DefensiveLineJoin(ByVal unr As Integer)
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If u.IsHQ Or u.X < 0 Then Exit Sub
        Dim parts As UnitList = GetDefensiveLineUnits(unr)
        ' From the highest unit number down, so removing one leaves the lower numbers as they are.
        For i As Integer = parts.counter To 0 Step -1
            Dim p As Integer = parts.unr(i)
            If p <> unr AndAlso d.UnitObj(p).X = u.X AndAlso d.UnitObj(p).Y = u.Y AndAlso d.UnitObj(p).Map = u.Map Then
                For s As Integer = 0 To d.UnitObj(p).SFCount
                    MergeSF(u, d.UnitObj(p).SFList(s))
                Next
                u.Supply += d.UnitObj(p).Supply
                u.Fuel += d.UnitObj(p).Fuel
                RemoveUnit(p)
                If p < unr Then unr -= 1
            End If
        Next
        u.defLineModeHisID = If(GetDefensiveLineUnits(unr).counter > 0, u.defLineModeHisID, -2)
    End Sub

    ''' <summary>Splits the unit into parts + 1 parts of its line: parts new units in its hex, appended to the units.</summary>
    Public Sub DefensiveLineSplit(ByVal unr As Integer, ByVal parts As Integer)
        If Not DefensiveLineCanSplit(unr, parts) Then Exit Sub
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        u.defLineModeHisID = d.HistoricalUnitObj(u.Historical).ID
        Dim share As Integer = parts + 1
        For n As Integer = 1 To parts
            Dim p As New UnitClass()
            p.X = u.X
            p.Y = u.Y
            p.Map = u.Map
            p.Regime = u.Regime
            p.Name = u.Name
            p.HQ = u.HQ
            p.Historical = u.Historical
            p.HistoricalSubPart = GetHistoricalsSubUnitCount(u.Historical)
            p.defLineModeHisID = u.defLineModeHisID
            p.moveMode = u.moveMode
            p.DidMove = u.DidMove
            p.DidAttack = u.DidAttack
            p.Red = u.Red
            p.Green = u.Green
            p.Blue = u.Blue
            p.SODefendPercent = u.SODefendPercent
            p.SOInterceptFire = u.SOInterceptFire
            p.SOInterceptRdnStop = u.SOInterceptRdnStop
            p.SOReplacementPercent = u.SOReplacementPercent
            p.SOSupReqPercent = u.SOSupReqPercent
            p.SupplyConsume = u.SupplyConsume
            p.Supply = u.Supply \ (share - n + 1)
            p.Fuel = u.Fuel \ (share - n + 1)
            p.items = New ItemList
            p.AIid = 0
            For i As Integer = 0 To d.UnitCounter
                p.AIid = Math.Max(p.AIid, d.UnitObj(i).AIid + 1)
            Next
            For s As Integer = 0 To u.SFCount
                Dim sf As SFClass = d.SFObj(u.SFList(s))
                Dim nsf As New SFClass()
                nsf.Type = sf.Type
                nsf.People = sf.People
                nsf.MoveType = sf.MoveType
                nsf.Ap = sf.Ap
                nsf.Rdn = sf.Rdn
                nsf.Xp = sf.Xp
                nsf.CurrentEntrench = sf.CurrentEntrench
                nsf.OffMod = sf.OffMod
                nsf.DefMod = sf.DefMod
                nsf.Qty = d.SFObj(u.SFList(s)).Qty \ (share - n + 1)
                nsf.EP = sf.EP \ (share - n + 1)
                sf.Qty -= nsf.Qty
                sf.EP -= nsf.EP
                d.SFCounter += 1
                ReDim Preserve d.SFObj(d.SFCounter)
                d.SFObj(d.SFCounter) = nsf
                p.AddSF(d.SFCounter)
            Next
            u.Supply -= p.Supply
            u.Fuel -= p.Fuel
            d.UnitCounter += 1
            ReDim Preserve d.UnitObj(d.UnitCounter)
            d.UnitObj(d.UnitCounter) = p
            d.MapObj(p.Map).HexObj(p.X, p.Y).AddUnitList(d.UnitCounter)
        Next
    End Sub

    ''' <summary>Bridge demolition points: the engineering power of the unit's troops.</summary>
    Public Function GetBlowBridgePts(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.EP)
    End Function

    ''' <summary>True when the unit's engineers can bridge the river on side 0-5 of the hex.</summary>
    Public Function CanConstructBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal side As Integer) As Boolean
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        If side < 0 Or side > 5 Then Return False
        If hex.RiverType(side) = -1 Or hex.Bridge(side) Then Return False
        Dim c As Coordinate = HexNeighbour(x, y, map, side + 1)
        If Not c.onmap OrElse game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(c.x, c.y).LandscapeType).IsSea Then Return False
        Return GetUnitEP(unr) > 0
    End Function

    ''' <summary>True when the road being laid (roadHexes, in order) can go on to the hex.</summary>
    Public Function CanAddRoadToHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer, ByVal roadHexes As CoordList) As Boolean
        ' The hex is land that takes roads, of the unit's regime, not yet on the road, next to the
        ' road's last hex (or the unit's), and the unit's EP pay for every hex of it.
        Dim d As DataClass = game.Data
        If unr < 0 Then Return False
        Dim hex As HexClass = d.MapObj(map).HexObj(x, y)
        If Not d.LandscapeTypeObj(hex.LandscapeType).CanBuildRoad Or hex.Regime <> d.UnitObj(unr).Regime Then Return False
        Dim lx As Integer = d.UnitObj(unr).X
        Dim ly As Integer = d.UnitObj(unr).Y
        Dim n As Integer = 0
        If Not IsNothing(roadHexes) Then
            If roadHexes.FindSlot(x, y, map) > -1 Then Return False
            n = roadHexes.counter + 1
            If n > 0 Then
                lx = roadHexes.coord(roadHexes.counter).x
                ly = roadHexes.coord(roadHexes.counter).y
            End If
        End If
        If Distance(lx, ly, map, x, y, map) <> 1 Then Return False
        Dim road As Integer = Math.Max(0, CInt(d.RuleVar(32)))
        Return (n + 1) * d.RoadTypeObj(road).EPCost * d.LandscapeTypeObj(hex.LandscapeType).RoadCostModifier <= GetUnitEP(unr)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Private movement helpers
    ' ---------------------------------------------------------------------------------------

    ''' <summary>The units a group move takes with unr, as the map window's group move picks them.</summary>
    Private Function GroupUnits(ByVal unr As Integer) As List(Of Integer)
        Dim d As DataClass = game.Data
        Dim o As UnitClass = d.UnitObj(unr)
        Dim list As New List(Of Integer)
        For i As Integer = 0 To d.UnitCounter
            Dim u As UnitClass = d.UnitObj(i)
            If u.Regime = o.Regime And u.PreDef = -1 And u.attachedTo = -1 And u.X > -1 Then
                If d.RuleVar(954) = 1 Then
                    If u.X = o.X And u.Y = o.Y And u.Map = o.Map Then list.Add(i)
                ElseIf u.Historical = o.Historical Then
                    list.Add(i)
                End If
            End If
        Next
        Return list
    End Function

    Private Function SFMoveType(ByVal sf As Integer) As Integer
        If game.Data.SFObj(sf).MoveType > -1 Then Return game.Data.SFObj(sf).MoveType
        Return game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
    End Function

    ''' <summary>Cost of a step into a neighbour for a move type, 9999 when impossible.</summary>
    Private Function MoveTypeStepCost(ByVal mt As Integer, ByVal heavy As Boolean, ByVal march As Boolean, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer) As Integer
        ' A road along the side overrules the landscape (at half cost in march mode); a river
        ' across it adds its penalty unless a bridge spans it. Heavy troops (weight above 1) find
        ' no help on a weak bridge (BridgeType 1).
        Dim side As Integer = HexFacing(fx, fy, map, tx, ty, map) - 1
        If side < 0 Then Return 9999
        Dim d As DataClass = game.Data
        Dim fh As HexClass = d.MapObj(map).HexObj(fx, fy)
        Dim cost As Integer = d.LandscapeTypeObj(d.MapObj(map).HexObj(tx, ty).LandscapeType).MoveCost(mt)
        If fh.RoadType(side) > -1 Then
            Dim rc As Integer = d.RoadTypeObj(fh.RoadType(side)).MoveCostOverrule(mt)
            If rc < 999 Then
                If march Then rc = Math.Max(1, rc \ 2)
                cost = rc
            End If
        End If
        If cost >= 999 Then Return 9999
        If fh.RiverType(side) > -1 AndAlso (Not fh.Bridge(side) OrElse (fh.BridgeType(side) = 1 And heavy)) Then
            cost += d.RiverTypeObj(fh.RiverType(side)).MovePenalty(mt)
        End If
        Return cost
    End Function

    ''' <summary>The unit's cost of a step: its slowest troop's, plus the hex's penalties for its regime and the enemy's zone (RuleVar(323)).</summary>
    Private Function UnitStepCost(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer) As Integer
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If u.SFCount < 0 Then Return 9999
        Dim cost As Integer = 0
        For s As Integer = 0 To u.SFCount
            Dim heavy As Boolean = d.SFTypeObj(d.SFObj(u.SFList(s)).Type).Weight > 1
            cost = Math.Max(cost, MoveTypeStepCost(SFMoveType(u.SFList(s)), heavy, u.moveMode = 1, fx, fy, tx, ty, map))
        Next
        If cost >= 9999 Then Return 9999
        If u.Regime > -1 Then
            Dim th As HexClass = d.MapObj(map).HexObj(tx, ty)
            If u.Regime <= th.APPenalty.GetUpperBound(0) Then cost += th.APPenalty(u.Regime) + th.BattlePenalty(u.Regime)
            If VisibleEnemyUnitsInOrAroundHEx(tx, ty, map, u.Regime, False, False, False) Then cost += CInt(d.RuleVar(323))
        End If
        Return cost
    End Function

    ''' <summary>
    ''' Cheapest costs from the start hexes over one map (Dijkstra): cost gets each hex's cost up to
    ''' budget and came its previous hex; hexes that canEnter refuses are not entered.
    ''' </summary>
    Private Sub Spread(ByVal map As Integer, ByVal starts As CoordList, ByVal budget As Integer, ByVal stepCost As Func(Of Integer, Integer, Integer, Integer, Integer), ByVal canEnter As Func(Of Integer, Integer, Boolean), ByVal cost As MapMatrix2, ByVal came As MapMatrix2Coordinate)
        Dim rows As Long = game.Data.MapObj(map).MapHeight + 1
        Dim cells As Long = (game.Data.MapObj(map).MapWidth + 1) * rows
        Dim queue As New SortedSet(Of Long)
        For i As Integer = 0 To starts.counter
            cost.Value(starts.coord(i).x, starts.coord(i).y) = 0
            queue.Add(starts.coord(i).x * rows + starts.coord(i).y)
        Next
        Do While queue.Count > 0
            Dim k As Long = queue.Min
            queue.Remove(k)
            Dim here As Integer = CInt(k \ cells)
            Dim x As Integer = CInt((k Mod cells) \ rows)
            Dim y As Integer = CInt(k Mod rows)
            If here > cost.Value(x, y) Then Continue Do
            For dir As Integer = 1 To 6
                Dim c As Coordinate = HexNeighbour(x, y, map, dir)
                If c.onmap AndAlso canEnter(c.x, c.y) Then
                    Dim s As Integer = stepCost(x, y, c.x, c.y)
                    If s < 9999 AndAlso here + s <= budget AndAlso here + s < cost.Value(c.x, c.y) Then
                        cost.Value(c.x, c.y) = here + s
                        came.Value(c.x, c.y) = New Coordinate With {.x = x, .y = y, .map = map, .onmap = True}
                        queue.Add((here + s) * cells + c.x * rows + c.y)
                    End If
                End If
            Next
        Loop
    End Sub

    ''' <summary>
    ''' The unit's prediction from (x, y) within its lowest AP plus extraAP: TempValue, TempCameFrom
    ''' and TempAttack (the sides a visible enemy hex can be attacked from). Hexes with visible
    ''' enemies are not entered (with ownSideOnly, no hex of a hostile regime is); in attackMode
    ''' they get the cost of attacking them.
    ''' </summary>
    Private Function PredictUnit(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal attackMode As Boolean, ByVal extraAP As Integer, Optional ByVal ownSideOnly As Boolean = False) As CoordList
        Dim d As DataClass = game.Data
        RedimTempValue(9999)
        RedimTempCameFrom()
        RedimTempAttack(False)
        If unr < 0 Or x < 0 Or y < 0 Then Return New CoordList
        Dim regime As Integer = d.UnitObj(unr).Regime
        Dim budget As Integer = GetLowestAp(unr) + extraAP
        If Not CanUnitMoveFreeCheck(unr, False) Then budget = 0
        Dim cost As MapMatrix2 = game.EditObj.TempValue(map)
        Dim starts As New CoordList
        starts.AddCoord(x, y, map)
        Spread(map, starts, budget, Function(fx, fy, tx, ty) UnitStepCost(unr, fx, fy, tx, ty, map), Function(tx, ty) Not VisibleEnemyUnitsInHex(tx, ty, map, regime) And Not (ownSideOnly AndAlso IsHostileNotSelf(regime, d.MapObj(map).HexObj(tx, ty).Regime)), cost, game.EditObj.TempCameFrom(map))
        ' For the hover text: TempValue2 the cost of hexes beyond reach, TempValueSpecial 1 where
        ' only the lack of fuel stops the unit, TempValueSpecial2 the fuel cost (none in these rules).
        RedimTempValue2(9999)
        RedimTempValueSpecial(0)
        RedimTempValueSpecial2(0)
        ' No hex has a text of its own (TempString) in these rules.
        ReDim game.EditObj.TempString(game.Data.MapCounter)
        Spread(map, starts, 9998, Function(fx, fy, tx, ty) UnitStepCost(unr, fx, fy, tx, ty, map), Function(tx, ty) Not VisibleEnemyUnitsInHex(tx, ty, map, regime), game.EditObj.TempValue2(map), New MapMatrix2Coordinate(cost.Width, cost.Height))
        If Not CanUnitMoveFreeCheck(unr, False) Then
            For tx As Integer = 0 To cost.Width
                For ty As Integer = 0 To cost.Height
                    If game.EditObj.TempValue2(map).Value(tx, ty) > 0 And game.EditObj.TempValue2(map).Value(tx, ty) <= GetLowestAp(unr) + extraAP Then game.EditObj.TempValueSpecial(map).Value(tx, ty) = 1
                Next
            Next
        End If
        Dim m As MapClass = d.MapObj(map)
        For ex As Integer = 0 To m.MapWidth
            For ey As Integer = 0 To m.MapHeight
                If VisibleEnemyUnitsInHex(ex, ey, map, regime) Then
                    For dir As Integer = 1 To 6
                        Dim c As Coordinate = HexNeighbour(ex, ey, map, dir)
                        If c.onmap AndAlso cost.Value(c.x, c.y) < 9999 Then
                            Dim s As Integer = UnitStepCost(unr, c.x, c.y, ex, ey, map)
                            If s < 9999 Then
                                game.EditObj.TempAttack(map).Value(ex, ey, dir - 1) = True
                                If attackMode AndAlso cost.Value(c.x, c.y) + s <= budget AndAlso cost.Value(c.x, c.y) + s < cost.Value(ex, ey) Then
                                    cost.Value(ex, ey) = cost.Value(c.x, c.y) + s
                                    game.EditObj.TempCameFrom(map).Value(ex, ey) = New Coordinate With {.x = c.x, .y = c.y, .map = map, .onmap = True}
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return ReachList(x, y, map)
    End Function

    ''' <summary>(x, y) first, then every hex of the map in reach (TempValue below 9999) or open to attack.</summary>
    Private Function ReachList(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As CoordList
        Dim list As New CoordList
        list.AddCoord(x, y, map)
        Dim cost As MapMatrix2 = game.EditObj.TempValue(map)
        For tx As Integer = 0 To cost.Width
            For ty As Integer = 0 To cost.Height
                Dim attacked As Boolean = False
                For s As Integer = 0 To 5
                    If game.EditObj.TempAttack(map).Value(tx, ty, s) Then attacked = True
                Next
                If (cost.Value(tx, ty) < 9999 Or attacked) And Not (tx = x And ty = y) Then list.AddCoord(tx, ty, map)
            Next
        Next
        Return list
    End Function

    ''' <summary>Adds sub-formation sf to the unit: into one of the same type and people, or as it is.</summary>
    Private Sub MergeSF(ByVal u As UnitClass, ByVal sf As Integer)
        Dim d As DataClass = game.Data
        Dim n As SFClass = d.SFObj(sf)
        For s As Integer = 0 To u.SFCount
            Dim o As SFClass = d.SFObj(u.SFList(s))
            If o.Type = n.Type And o.People = n.People And o.MoveType = n.MoveType Then
                o.Ap = Math.Min(o.Ap, n.Ap)
                o.Qty += n.Qty
                o.EP += n.EP
                n.Qty = 0
                Exit Sub
            End If
        Next
        u.AddSF(sf)
    End Sub

    ''' <summary>Takes a unit out of the game (Data.RemoveUnit); the interface's unit numbers follow.</summary>
    Private Sub RemoveUnit(ByVal unr As Integer)
        game.Data.RemoveUnit(unr)
        Dim fix As Func(Of Integer, Integer) = Function(n As Integer) If(n = unr, -1, If(n > unr, n - 1, n))
        game.EditObj.UnitSelected = fix(game.EditObj.UnitSelected)
        game.EditObj.OrderUnit = fix(game.EditObj.OrderUnit)
        game.EditObj.OldUnit = fix(game.EditObj.OldUnit)
    End Sub
End Class
