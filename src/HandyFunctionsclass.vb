''' <summary>
''' The rules helpers: queries computed from the game's data, and loading a game.
''' </summary>
Partial Public Class HandyFunctionsclass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Loads the game named by Data.LoadGame in place of the current one.</summary>
    Public Sub LoadGameNow()
        Dim path As String = game.Data.LoadGame
        game.Data = ReadGame(path)
        game.Data.LoadGame = ""
        If game.Data.RuleVar(998) = 1 Then game.CustomBitmapObj.InitializeTextureRelatedStuff()
        ' What pointed into the old game.
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        If Not IsNothing(game.DC2AIObj) Then
            game.DC2AIObj.map = game.Data.MapObj(0)
            If game.DC2AIObj.TempHexNeighbour.GetUpperBound(0) > -1 Then game.DC2AIObj.SetTempHexNeighbours()
        End If
    End Sub

    ''' <summary>A game that serialize wrote, or its gzip copy from ZipFile.</summary>
    Private Function ReadGame(ByVal path As String) As DataClass
        Dim head(1) As Byte
        Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            fs.Read(head, 0, 2)
        End Using
        If head(0) <> &H1F Or head(1) <> &H8B Then Return DataClass.deserialize(path)
        Dim tmp As String = IO.Path.GetTempFileName()
        Try
            Using src As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                Using gz As New IO.Compression.GZipStream(src, IO.Compression.CompressionMode.Decompress)
                    Using dst As New IO.FileStream(tmp, IO.FileMode.Create, IO.FileAccess.Write)
                        gz.CopyTo(dst)
                    End Using
                End Using
            End Using
            Return DataClass.deserialize(tmp)
        Finally
            IO.File.Delete(tmp)
        End Try
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Hex geometry and map
    ' ---------------------------------------------------------------------------------------

    ''' <summary>The neighbour of a hex in direction 1..6; .onmap is False off the map.</summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Return HexNeighbourSameMap(x, y, map, dir)
    End Function

    ''' <summary>As HexNeighbour, never leaving the given map.</summary>
    Public Function HexNeighbourSameMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        ' Flat-topped hexes in columns; odd columns sit half a row lower. Directions run clockwise
        ' from 1 north: 2 north-east, 3 south-east, 4 south, 5 south-west, 6 north-west. The side
        ' arrays of HexClass (RoadType, RiverType, Bridge) use dir - 1. A looping map wraps x.
        Dim c As Coordinate
        Dim m As MapClass = game.Data.MapObj(map)
        Dim odd As Integer = x And 1
        c.map = map
        c.x = x
        c.y = y
        Select Case dir
            Case 1
                c.y = y - 1
            Case 2
                c.x = x + 1
                c.y = y - 1 + odd
            Case 3
                c.x = x + 1
                c.y = y + odd
            Case 4
                c.y = y + 1
            Case 5
                c.x = x - 1
                c.y = y + odd
            Case 6
                c.x = x - 1
                c.y = y - 1 + odd
            Case Else
                Return c
        End Select
        If m.MapLoop Then c.x = (c.x + m.MapWidth + 1) Mod (m.MapWidth + 1)
        c.onmap = c.x >= 0 And c.x <= m.MapWidth And c.y >= 0 And c.y <= m.MapHeight
        Return c
    End Function

    ''' <summary>Hex distance between two hexes, counted no further than maxDist.</summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal maxDist As Integer = 9999) As Integer
        If map1 <> map2 Then Return 9999
        Dim m As MapClass = game.Data.MapObj(map1)
        Dim d As Integer = CubeDistance(x1, y1, x2, y2)
        ' On a looping map the shorter way round counts.
        If m.MapLoop Then
            d = Math.Min(d, CubeDistance(x1, y1, x2 + m.MapWidth + 1, y2))
            d = Math.Min(d, CubeDistance(x1, y1, x2 - m.MapWidth - 1, y2))
        End If
        Return d
    End Function

    ''' <summary>The side 1..6 of hex 1 that faces hex 2, -1 when they are not adjacent.</summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        If map1 <> map2 Then Return -1
        For dir As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(x1, y1, map1, dir)
            If c.onmap And c.x = x2 And c.y = y2 Then Return dir
        Next
        Return -1
    End Function

    Public Sub CenterOnXY(ByVal x As Integer, ByVal y As Integer, ByVal instant As Boolean, ByVal viewWidth As Integer, ByVal viewHeight As Integer)
        ' viewWidth, viewHeight: the view's size in pixels; -1 takes the map window's (the screen's
        ' without one). The view jumps whether instant or not.
        Dim w As Integer = viewWidth
        Dim h As Integer = viewHeight
        If w < 1 Or h < 1 Then
            w = game.ScreenWidth
            h = game.ScreenHeight
            If Not IsNothing(game.FormRef) AndAlso Not IsNothing(game.FormRef.Screeny) Then
                Dim win As WindowClass = game.FormRef.Screeny.GetWindow(GetType(MapWindowClass2))
                If Not IsNothing(win) Then
                    w = win.OwnBitmap.Width
                    h = win.OwnBitmap.Height
                End If
            End If
        End If
        ' Columns and rows as the map window counts them.
        Dim cols As Integer = w \ (30 * (game.EditObj.Zoom + 2))
        Dim rows As Integer = h \ (24 * (game.EditObj.Zoom + 2))
        If game.EditObj.Zoom = 1 Then rows = h \ (24 * (game.EditObj.Zoom + 3))
        Dim m As MapClass = game.Data.MapObj(Math.Max(0, Math.Min(game.EditObj.MapSelected, game.Data.MapCounter)))
        game.CornerX = x - cols \ 2
        game.CornerY = y - rows \ 2
        If m.MapLoop And game.Data.RuleVar(329) = 0 And game.Data.Round > 0 Then
            game.CornerX = ((game.CornerX Mod (m.MapWidth + 1)) + m.MapWidth + 1) Mod (m.MapWidth + 1)
        ElseIf game.CornerX < 0 Then
            game.CornerX = 0
        End If
        If game.CornerY < -3 Then game.CornerY = -3
    End Sub

    ''' <summary>Centres the map view on the selection (-1, -1) or on the given hex.</summary>
    Public Sub SetcornerXY2(ByVal x As Integer, ByVal y As Integer, ByVal instant As Boolean)
        If x = -1 And y = -1 Then
            x = game.SelectX
            y = game.SelectY
        End If
        If x < 0 Or y < 0 Then Exit Sub
        CenterOnXY(x, y, instant, -1, -1)
    End Sub

    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal withCoordinates As Boolean = False) As String
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim s As String = hex.Name
        If s = "" And hex.Location > -1 Then s = game.Data.LocObj(hex.Location).Name
        If s = "" Then s = game.Data.LandscapeTypeObj(hex.LandscapeType).Name
        If withCoordinates Then s &= " (" & x.ToString & "," & y.ToString & ")"
        Return s
    End Function

    ''' <summary>Gives the hex a new random sprite variant.</summary>
    Public Sub RandomizeHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        hex.SpriteNr = CInt(Int(Rnd() * (game.Data.LandscapeTypeObj(hex.LandscapeType).BasicSpriteCounter + 1)))
    End Sub

    Public Function IsHexSea(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea
    End Function

    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        For dir As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(x, y, map, dir)
            If c.onmap AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(c.x, c.y).LandscapeType).IsSea Then Return True
        Next
        Return False
    End Function

    Public Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        ' A location type is an airfield when its name says so.
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For Each loc As Integer In New Integer() {hex.Location, hex.Location2, hex.Location3}
            If loc > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Name.ToLower().Contains("airfield") Then Return True
        Next
        Return False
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
        ' A road that crosses a river side without a bridge: what a blown bridge leaves.
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For side As Integer = 0 To 5
            If hex.RoadType(side) > -1 And hex.RiverType(side) > -1 And Not hex.Bridge(side) Then Return True
        Next
        Return False
    End Function

    Public Function HasHexNavyUnit(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To hex.UnitCounter
            If HasUnitNavySF(hex.UnitList(i)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Cheapest move-cost class on the hex (1 road, 2 cheap terrain).</summary>
    Public Function HexLowestRulevar99moveCost(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        ' Cost of the hex for move type RuleVar(99): the landscape's, or a road's when lower.
        Dim mt As Integer = CInt(game.Data.RuleVar(99))
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim cost As Integer = game.Data.LandscapeTypeObj(hex.LandscapeType).MoveCost(mt)
        For side As Integer = 0 To 5
            If hex.RoadType(side) > -1 Then cost = Math.Min(cost, game.Data.RoadTypeObj(hex.RoadType(side)).MoveCostOverrule(mt))
        Next
        Return cost
    End Function

    Public Function HexAverageEntrenchment(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(x, y)
        Dim sum As Integer = 0
        Dim qty As Integer = 0
        For i As Integer = 0 To hex.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(hex.UnitList(i))
            For s As Integer = 0 To u.SFCount
                sum += game.Data.SFObj(u.SFList(s)).CurrentEntrench * game.Data.SFObj(u.SFList(s)).Qty
                qty += game.Data.SFObj(u.SFList(s)).Qty
            Next
        Next
        If qty = 0 Then Return 0
        Return sum \ qty
    End Function

    ''' <summary>Stacking points of all units on the hex.</summary>
    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim n As Integer = 0
        For i As Integer = 0 To hex.UnitCounter
            n += GetUnitStackPts(hex.UnitList(i))
        Next
        Return n
    End Function

    ''' <summary>Stacking multiplier of an airfield hex; below 1 is a penalty.</summary>
    Public Function GetAirFieldStackModifier(ByVal x As Integer, ByVal y As Integer, ByVal unr As Integer) As Single
        ' Air troops are at home (1) only on an airfield; anywhere else they get nothing of it (0).
        If IsHexAirfield(x, y, 0) Then Return 1
        Return 0
    End Function

    ''' <summary>The regime's fuel slot index at the hex, -1 if none.</summary>
    Public Function GetFuelSlot949(ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        ' Fuel is the regime slot named "oil" & RuleVar(949); regime -1 stands for the hex's owner.
        If game.Data.RuleVar(949) < 1 Then Return -1
        If regime = -1 Then regime = game.Data.MapObj(0).HexObj(x, y).Regime
        If regime = -1 Then Return -1
        Dim name As String = "oil" & game.Data.RuleVar(949).ToString
        For i As Integer = 0 To game.Data.RegimeSlotName.GetUpperBound(0)
            If game.Data.RegimeSlotName(i) = name Then Return i
        Next
        Return -1
    End Function

    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As Boolean
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To hex.UnitCounter
            Dim u As Integer = hex.UnitList(i)
            If IsHostileNotSelf(regime, game.Data.UnitObj(u).Regime) AndAlso CanWeSeeUnit(u, regime, -1, -1) > 0 Then Return True
        Next
        Return False
    End Function

    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Boolean
        If VisibleEnemyUnitsInHex(x, y, map, regime, flag1, flag2, flag3) Then Return True
        For dir As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(x, y, map, dir)
            If c.onmap AndAlso VisibleEnemyUnitsInHex(c.x, c.y, map, regime, flag1, flag2, flag3) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The unit under the clicked pixel (px, py) of the hex, -1 if none.</summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal newHex As Boolean, ByVal button As Integer, ByVal px As Integer, ByVal py As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False) As Integer
        ' A newly clicked hex gives its top unit (UnitList(0)); the same hex clicked again gives the
        ' next unit after the selected one, round the stack. Only units the regime whose turn it is
        ' can see count. Where in the hex the click fell does not change the choice.
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim seen As New List(Of Integer)
        For i As Integer = 0 To hex.UnitCounter
            If game.Data.Round = 0 OrElse CanWeSeeUnit(hex.UnitList(i), game.Data.Turn, -1, -1) > 0 Then seen.Add(hex.UnitList(i))
        Next
        If seen.Count = 0 Then Return -1
        If newHex Then Return seen(0)
        Return seen((seen.IndexOf(game.EditObj.UnitSelected) + 1) Mod seen.Count)
    End Function

    ''' <summary>Fills EditObj.TempLos(0) with the line of sight from the hex.</summary>
    Public Sub SetTempLos(ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, ByVal flag1 As Boolean, Optional ByVal flag2 As Boolean = False)
        ' Every hex of map 0 within range that (x, y) sees gets 10 + the range left, every other 0.
        ' A hex on the line between them that is higher than both ends hides the far one; its
        ' height goes into TempObstruct(0).
        RedimTempLosValue()
        RedimTempObstructValue()
        Dim m As MapClass = game.Data.MapObj(0)
        Dim h0 As Integer = m.HexObj(x, y).HeightLevel
        For tx As Integer = x - range To x + range
            Dim rx As Integer = tx
            If m.MapLoop Then rx = ((tx Mod (m.MapWidth + 1)) + m.MapWidth + 1) Mod (m.MapWidth + 1)
            If rx < 0 Or rx > m.MapWidth Then Continue For
            For ty As Integer = Math.Max(0, y - range - 1) To Math.Min(m.MapHeight, y + range + 1)
                Dim dist As Integer = CubeDistance(x, y, tx, ty)
                If dist > range Then Continue For
                Dim top As Integer = Math.Max(h0, m.HexObj(rx, ty).HeightLevel)
                Dim block As Integer = -1
                For i As Integer = 1 To dist - 1
                    Dim c As Coordinate = HexOnLine(x, y, tx, ty, i, dist)
                    If m.MapLoop Then c.x = ((c.x Mod (m.MapWidth + 1)) + m.MapWidth + 1) Mod (m.MapWidth + 1)
                    If c.x >= 0 And c.x <= m.MapWidth And c.y >= 0 And c.y <= m.MapHeight Then
                        If m.HexObj(c.x, c.y).HeightLevel > top Then block = Math.Max(block, m.HexObj(c.x, c.y).HeightLevel)
                    End If
                Next
                If block > -1 Then
                    game.EditObj.TempObstruct(0).Value(rx, ty) = block
                Else
                    game.EditObj.TempLos(0).Value(rx, ty) = Math.Max(game.EditObj.TempLos(0).Value(rx, ty), 10 + range - dist)
                End If
            Next
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Regimes and look-ups
    ' ---------------------------------------------------------------------------------------

    ''' <summary>The regime that controls the given regime number.</summary>
    Public Function GetRegime(ByVal regime As Integer) As Integer
        ' A regime answers for itself; -1 and numbers outside the regime table give -1.
        If regime < 0 Or regime > game.Data.RegimeCounter Then Return -1
        Return regime
    End Function

    Public Function IsAlliedOrSelf(ByVal regime1 As Integer, ByVal regime2 As Integer, Optional ByVal flag As Boolean = False) As Boolean
        If regime1 < 0 Or regime2 < 0 Then Return False
        If regime1 = regime2 Then Return True
        Return game.Data.RegimeObj(regime1).RegimeRel(regime2) = 2
    End Function

    Public Function IsHostileNotSelf(ByVal regime1 As Integer, ByVal regime2 As Integer) As Boolean
        If regime1 < 0 Or regime2 < 0 Or regime1 = regime2 Then Return False
        Return game.Data.RegimeObj(regime1).RegimeRel(regime2) = 0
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
        ' The regime's HQ with no HQ above it that has the most HQ levels below.
        Dim best As Integer = -1
        Dim bestLevels As Integer = -1
        For i As Integer = 0 To game.Data.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(i)
            If u.IsHQ And u.Regime = regime And u.HQ = -1 And u.PreDef = -1 Then
                Dim levels As Integer = HowmanyHQsBelow(i)
                If levels > bestLevels Then
                    best = i
                    bestLevels = levels
                End If
            End If
        Next
        Return best
    End Function

    ''' <summary>Index of the string list with the given id, -1 if none.</summary>
    Public Function GetStringListByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.StringListCounter
            If game.Data.StringListObj(i).ID = id Then Return i
        Next
        Return -1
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
        ' A template carries its id in PreDef.
        If subPartId < 0 Then Return -1
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = subPartId Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The historical unit's visible variable (portrait switch).</summary>
    Public Function GetVisibleHisVar(ByVal historical As Integer) As Integer
        ' Number of the historical unit's traits that have a value.
        Dim n As Integer = 0
        Dim his As HistoricalUnitClass = game.Data.HistoricalUnitObj(historical)
        For i As Integer = 0 To his.HisVarCount
            If his.HisVarValue(i) <> 0 Then n += 1
        Next
        Return n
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

    ' ---------------------------------------------------------------------------------------
    ' Units: visibility and estimates
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Above 0 when the regime can see the unit.</summary>
    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal regime As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        If game.Data.UnitObj(unr).X = -1 And game.Data.UnitObj(unr).OnBoard = -1 Then Return 0
        Return GetReconMinusHide(unr, regime, False).x
    End Function

    ''' <summary>.x = how much the regime knows of the unit (0-3, 3 exact), .y = recon value.</summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regime As Integer, ByVal flag As Boolean) As Coordinate
        ' The regime's recon points on the unit's hex less the hex's hide points, against RuleVar(55)
        ' (estimate) and RuleVar(56) (exact): .x 3 exact, 2 estimate (.y = recon above RuleVar(55)),
        ' 1 seen, 0 unseen. Own and allied units, the editor and games without fog are exact.
        Dim c As Coordinate
        c.x = 3
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If game.Data.Round < 1 Or game.Data.FOWOn = False Or IsAlliedOrSelf(regime, u.Regime) Then Return c
        c.x = 0
        If regime < 0 Then Return c
        Dim hx As Integer = u.RealX(game)
        Dim hy As Integer = u.RealY(game)
        If hx < 0 Then Return c
        Dim hex As HexClass = game.Data.MapObj(u.Map).HexObj(hx, hy)
        If game.Data.ShrowdOn And hex.Visibility(regime) < 1 Then Return c
        Dim recon As Integer = hex.ReconPts(regime) - game.Data.LandscapeTypeObj(hex.LandscapeType).HidePts
        If recon >= game.Data.RuleVar(56) Then
            c.x = 3
        ElseIf recon >= game.Data.RuleVar(55) Then
            c.x = 2
            c.y = CInt(recon - game.Data.RuleVar(55))
        ElseIf recon > 0 Then
            c.x = 1
        End If
        Return c
    End Function

    ''' <summary>Seeds Rnd for the unit so fogged estimates stay the same between draws.</summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal seed As Integer)
        ' Rnd(-1) then Randomize(n) restarts Rnd's sequence at n.
        Rnd(-1)
        Randomize(game.Data.GameID + unr * 1000 + seed)
    End Sub

    Public Function GetStackWithFOW(ByVal unr As Integer, ByVal regime As Integer, ByVal flag As Boolean) As Integer
        Dim c As Coordinate = GetReconMinusHide(unr, regime, flag)
        If c.x >= 3 Then Return GetUnitStackPts(unr)
        If c.x < 2 Then Return 0
        Return EstimateForUnit(unr, GetUnitStackPts(unr), c.y)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: composition, strength and condition
    ' ---------------------------------------------------------------------------------------

    Public Function GetPower(ByVal unr As Integer, ByVal regime As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal reconValue As Integer, ByVal fullRecon As Boolean, ByVal flag4 As Boolean) As Integer
        ' The power the regime sees: exact, or with reconValue (from GetReconMinusHide) an estimate
        ' that stays the same between draws.
        Dim p As Integer = GetPowerPtsAbsolute(unr, False, True)
        If reconValue < 0 Or fullRecon Then Return p
        Return EstimateForUnit(unr, p, reconValue)
    End Function

    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.PowerPts)
    End Function

    Public Function GetStartPower(ByVal unr As Integer) As Integer
        ' The power of the unit's template (its historical sub part), 0 when it has none.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.Historical < 0 Or u.HistoricalSubPart < 0 Or u.HistoricalSubPart > 9 Then Return 0
        Dim tpl As Integer = GetPreDef(game.Data.HistoricalUnitObj(u.Historical).SubParts(u.HistoricalSubPart))
        If tpl < 0 Then Return 0
        Return GetPowerPtsAbsolute(tpl, False, True)
    End Function

    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        ' The share of its start power below which the unit breaks off: its retreat order.
        Return game.Data.UnitObj(unr).SODefendPercent
    End Function

    Public Function CheckIsBattlegroup(ByVal unr As Integer) As Boolean
        Dim his As Integer = game.Data.UnitObj(unr).Historical
        Return his > -1 AndAlso game.Data.HistoricalUnitObj(his).BattleGroup > -1
    End Function

    Public Function CheckIfInCorrectFrontzone(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        ' A delegated unit belongs in its area; any other unit is always in place.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.sandAIGroup < 1 Or x < 0 Or y < 0 Or u.Regime < 0 Then Return True
        Dim sand As SandAIClass = game.Data.RegimeObj(u.Regime).sandAI
        If IsNothing(sand) OrElse IsNothing(sand.sandState) Then Return True
        Dim area As MapMatrix2 = sand.sandState.sandAreaMatrix
        If x > area.Width Or y > area.Height Then Return True
        Return area.Value(x, y) = u.sandAIGroup
    End Function

    ''' <summary>The sub formations to draw: Id = SF, Data1 = column, Data2 = draw flag, Data3 = kind, Data4 = qty.</summary>
    Public Function Get8Subformations(ByVal unr As Integer, ByVal flag1 As Integer, ByVal split As Boolean) As SimpleList
        ' One entry per sub formation, the first of each column flagged to be drawn. Split gives
        ' each its own column, over several pages if need be; merged shares 8 columns among them.
        ' Data3: 0 land, 1 naval, 2 air.
        Dim list As New SimpleList
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For s As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(s))
            Dim column As Integer = s
            If Not split And u.SFCount >= 8 Then column = s * 8 \ (u.SFCount + 1)
            Dim first As Integer = If(list.Counter < 0 OrElse list.Data1(list.Counter) < column, 1, 0)
            list.Add(u.SFList(s), 0, column, first, game.Data.SFTypeObj(sf.Type).Theater, sf.Qty, 0, False)
        Next
        Return list
    End Function

    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        ' The people of most of the unit's troops, -1 for an empty unit.
        Dim best As Integer = -1
        Dim bestQty As Integer = -1
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim qty As New Dictionary(Of Integer, Integer)
        For s As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(s))
            If Not qty.ContainsKey(sf.People) Then qty(sf.People) = 0
            qty(sf.People) += sf.Qty
            If qty(sf.People) > bestQty Then
                best = sf.People
                bestQty = qty(sf.People)
            End If
        Next
        Return best
    End Function

    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.Rdn)
    End Function

    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.Xp)
    End Function

    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.Mor)
    End Function

    Public Function GetAverageBaseMor(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.BaseMor)
    End Function

    Public Function GetAverageVigor(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.Vigor)
    End Function

    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.CurrentEntrench)
    End Function

    ''' <summary>The entrenchment a move would lose: the data keeps no automatically given level, so all of it.</summary>
    Public Function GetAverageEntrenchAboveAuto(ByVal unr As Integer, ByVal flag As Integer) As Integer
        Return GetAverageEntrench(unr)
    End Function

    Public Function GetAverageOffensiveMod(ByVal unr As Integer, ByVal rounds As Integer, ByVal artillery As Boolean) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.OffMod) + GetAverageOffensiveMod_SupplyOnly(unr, True, True, rounds, artillery)
    End Function

    Public Function GetAverageOffensiveMod_SupplyOnly(ByVal unr As Integer, ByVal supply As Boolean, ByVal withFuel As Boolean, ByVal rounds As Integer, ByVal artillery As Boolean) As Integer
        ' Penalty in percent (0 or below) for the share of supply and fuel that the unit lacks for
        ' rounds combat rounds (-1 = 10); with artillery only its artillery troops count. Troops out
        ' of fuel keep OutOfFuelAttack of their strength.
        If rounds < 0 Then rounds = 10
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim needS As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) If(artillery And t.ArtRange < 1, 0, sf.Qty * t.SupplyForAttack * rounds))
        Dim needF As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) If(artillery And t.ArtRange < 1, 0, sf.Qty * t.FuelForAttack * rounds))
        Dim shortS As Single = 0
        Dim shortF As Single = 0
        If supply And needS > 0 Then shortS = Math.Max(0, 1 - u.Supply / needS)
        If withFuel And needF > 0 Then shortF = Math.Max(0, 1 - u.Fuel / needF)
        Return CInt(AverageOfSFSingle(unr, Function(sf As SFClass, t As SFTypeClass) If(artillery And t.ArtRange < 1, 0, -100 * shortS - If(t.FuelForAttack > 0, 100 * shortF * (1 - t.OutOfFuelAttack), 0))))
    End Function

    Public Function GetAverageDefensiveMod(ByVal unr As Integer) As Integer
        Return AverageOfSF(unr, Function(sf As SFClass) sf.DefMod) + GetAverageDefensiveMod_SupplyOnly(unr, True)
    End Function

    Public Function GetAverageDefensiveMod_SupplyOnly(ByVal unr As Integer, ByVal withFuel As Boolean) As Integer
        ' As the offensive one, for 10 rounds of defence: troops keep OutOfSupplyDefense and
        ' OutOfFuelDefense of their strength.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim needS As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.SupplyForAttackDef * 10)
        Dim needF As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.FuelForAttackDef * 10)
        Dim shortS As Single = 0
        Dim shortF As Single = 0
        If needS > 0 Then shortS = Math.Max(0, 1 - u.Supply / needS)
        If withFuel And needF > 0 Then shortF = Math.Max(0, 1 - u.Fuel / needF)
        Return CInt(AverageOfSFSingle(unr, Function(sf As SFClass, t As SFTypeClass) -100 * shortS * (1 - t.OutOfSupplyDefense) - If(t.FuelForAttackDef > 0, 100 * shortF * (1 - t.OutOfFuelDefense), 0)))
    End Function

    Public Function GetArtPercent(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Dim total As Integer = GetPowerPtsAbsolute(unr, False, True)
        If total = 0 Then Return 0
        Return CInt(100 * SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) If(t.ArtRange > 0, sf.Qty * t.PowerPts, 0)) / total)
    End Function

    Public Function GetMaxArtRange(ByVal unr As Integer, Optional ByVal flag As Integer = 0) As Integer
        Return MaxOfSF(unr, Function(t As SFTypeClass) t.ArtRange)
    End Function

    Public Function GetMaxDirectRange(ByVal unr As Integer, Optional ByVal flag As Integer = 0) As Integer
        Return MaxOfSF(unr, Function(t As SFTypeClass) t.directRange)
    End Function

    Public Function GetUnitBestArtRange(ByVal unr As Integer, ByVal data As DataClass) As Integer
        Return GetMaxArtRange(unr)
    End Function

    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As Boolean
        Return MaxOfSF(unr, Function(t As SFTypeClass) If(t.Theater = 2, 1, 0)) > 0
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Return MaxOfSF(unr, Function(t As SFTypeClass) If(t.Theater = 1, 1, 0)) > 0
    End Function

    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Return MaxOfSF(unr, Function(t As SFTypeClass) If(t.Theater = 0, 1, 0)) > 0
    End Function

    Public Function HasUnitArtSF(ByVal unr As Integer, ByVal data As DataClass) As Boolean
        Return GetMaxArtRange(unr) > 0
    End Function

    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.Frontage)
    End Function

    Public Function GetUnitWeight(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.Weight)
    End Function

    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) If(t.Theater = 1, 0, sf.Qty * t.Weight))
    End Function

    Public Function GetUnitExcessWeight(ByVal unr As Integer) As Integer
        ' Weight of the passengers beyond what the unit can carry.
        Return Math.Max(0, PassengerWeight(unr) - SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.CarryCap))
    End Function

    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal kind As Integer, ByVal used As Boolean) As Integer
        ' Carrying capacity of the troops of theater kind; used gives what is left after the passengers.
        Dim cap As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) If(t.Theater = kind, sf.Qty * t.CarryCap, 0))
        If used Then cap = Math.Max(0, cap - PassengerWeight(unr))
        Return cap
    End Function

    ''' <summary>Engineering points of the unit.</summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.EP)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: HQ and staff
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Percent of HQ control the unit gets.</summary>
    Public Function Gethqpow(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        ' Full control next to the HQ, 10 percent less for every hex further away; none without an HQ.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.HQ < 0 Then Return 0
        Dim hq As UnitClass = game.Data.UnitObj(u.HQ)
        Dim d As Integer = Distance(u.RealX(game), u.RealY(game), u.Map, hq.RealX(game), hq.RealY(game), hq.Map)
        Return Math.Max(0, 100 - 10 * Math.Max(0, d - 1))
    End Function

    Public Function GetRealHqCombatImprovementPercentage(ByVal hq As Integer) As Integer
        ' As the unit panel: the staff percentage (at most 100) times the staff's combat modifier,
        ' plus RuleVar(140) for it.
        If hq < 0 Then Return 0
        Dim n As Integer = Math.Min(100, GetStaffPercent(hq, True, 0, 0))
        Return CInt(n * GetStaffCombatMod(hq) + n * game.Data.RuleVar(140))
    End Function

    Public Function GetStaffPercent(ByVal hq As Integer, ByVal combat As Boolean, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        ' Staff points against the staff the HQ needs, in percent.
        If hq < 0 Then Return 0
        Dim needed As Integer = GetStaffNeeded(hq)
        If needed = 0 Then Return 100
        Return CInt(100 * GetStaffPoints(hq) / needed)
    End Function

    Public Function GetStaffCombatMod(ByVal unr As Integer) As Single
        ' Staff troops' StaffCombatMod times their experience, averaged over their staff points.
        If unr < 0 Then Return 0
        Dim w As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.StaffPts)
        If w = 0 Then Return 0
        Return SumOfSFSingle(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.StaffPts * (sf.Xp / 100.0F) * t.StaffCombatMod) / w
    End Function

    Public Function GetStaffMoraleMod(ByVal unr As Integer) As Single
        ' Staff troops' experience as a fraction, averaged over their staff points.
        If unr < 0 Then Return 0
        Dim w As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.StaffPts)
        If w = 0 Then Return 0
        Return SumOfSFSingle(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.StaffPts * (sf.Xp / 100.0F)) / w
    End Function

    Public Function GetStaffNeeded(ByVal unr As Integer) As Integer
        ' One staff point for each troop of the units directly under the HQ.
        Dim n As Integer = 0
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = unr And game.Data.UnitObj(i).PreDef = -1 Then n += SumOfSF(i, Function(sf As SFClass, t As SFTypeClass) sf.Qty)
        Next
        Return n
    End Function

    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.StaffPts)
    End Function

    Public Function HowmanyHQsBelow(ByVal unr As Integer) As Integer
        ' Levels of HQs under the unit: 0 with none, 1 when HQs with no HQs of their own are under it.
        Return HQLevelsBelow(unr, 0)
    End Function

    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        ' True when hq is among the unit's HQ, its HQ's HQ and so on up.
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim steps As Integer = 0
        Do While h > -1 And steps <= game.Data.UnitCounter
            If h = hq Then Return True
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Units: supply and fuel
    ' ---------------------------------------------------------------------------------------

    Public Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer
        Return game.Data.UnitObj(unr).Supply
    End Function

    Public Function UnitSupplyStore(ByVal unr As Integer, ByVal flag As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.SupplyCarry)
    End Function

    Public Function UnitSupplyUse(ByVal unr As Integer, ByVal flag As Boolean, ByVal flag2 As Integer) As Integer
        ' A round's supply: each troop's defensive need, by the unit's SupplyConsume percentage.
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.SupplyForAttackDef) * game.Data.UnitObj(unr).SupplyConsume \ 100
    End Function

    Public Function UnitMaximumFuelReserve(ByVal unr As Integer) As Integer
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * t.FuelCarry)
    End Function

    Public Function DoesUnitUseFuel(ByVal unr As Integer) As Boolean
        Return SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) t.FuelForAttack + t.FuelForAttackDef) > 0
    End Function

    Public Function GetStockpileUsePerRound(ByVal unr As Integer) As Integer
        Return UnitSupplyUse(unr, False, -1)
    End Function

    Public Function GetMaxStockpile(ByVal unr As Integer) As Integer
        Return UnitSupplyStore(unr, -1)
    End Function

    ''' <summary>Effective supply request percent after the HQ chain; value -1 = the unit's own.</summary>
    Public Function GetAggregatedSupplyRequest(ByVal unr As Integer, ByVal value As Integer) As Integer
        ' 999 follows the HQ's order, up the chain; a chain that only follows gives 100.
        If value = -1 Then value = game.Data.UnitObj(unr).SOSupReqPercent
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim steps As Integer = 0
        Do While value = 999 And h > -1 And steps <= game.Data.UnitCounter
            value = game.Data.UnitObj(h).SOSupReqPercent
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        If value = 999 Then value = 100
        Return value
    End Function

    Public Function GetAggregatedReplacementRequest(ByVal unr As Integer, ByVal value As Integer) As Integer
        ' As GetAggregatedSupplyRequest, for the replacement order.
        If value = -1 Then value = game.Data.UnitObj(unr).SOReplacementPercent
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim steps As Integer = 0
        Do While value = 999 And h > -1 And steps <= game.Data.UnitCounter
            value = game.Data.UnitObj(h).SOReplacementPercent
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        If value = 999 Then value = 100
        Return value
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Movement, predictions and move modes
    ' ---------------------------------------------------------------------------------------

    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal flag As Boolean = False) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.SFCount < 0 Then Return 0
        Dim n As Integer = Integer.MaxValue
        For s As Integer = 0 To u.SFCount
            n = Math.Min(n, game.Data.SFObj(u.SFList(s)).Ap)
        Next
        Return n
    End Function

    Public Function GetLowestAirRdn(ByVal unr As Integer, ByVal flag As Boolean) As Integer
        ' Lowest readiness among the air troops, 0 without any.
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim n As Integer = -1
        For s As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(s))
            If game.Data.SFTypeObj(sf.Type).Theater = 2 Then
                If n = -1 Or sf.Rdn < n Then n = sf.Rdn
            End If
        Next
        Return Math.Max(0, n)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Defensive lines, bridges, roads, production
    ' ---------------------------------------------------------------------------------------

    Public Function CanProduceItem(ByVal loc As Integer, ByVal regime As Integer, ByVal item As Integer, Optional ByVal flag1 As Integer = -1, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As CanProduceItemResult
        ' Items are troop types. The location must be on a hex of the regime and of a type that produces.
        Dim r As New CanProduceItemResult
        If loc < 0 Or loc > game.Data.LocCounter Or item < 0 Or item > game.Data.SFTypeCounter Then Return r
        Dim l As LocationClass = game.Data.LocObj(loc)
        r.result = game.Data.MapObj(l.Map).HexObj(l.X, l.Y).Regime = regime And game.Data.LocTypeObj(l.Type).MaxProd > 0
        Return r
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Combat
    ' ---------------------------------------------------------------------------------------

    ' ---------------------------------------------------------------------------------------
    ' Action cards
    ' ---------------------------------------------------------------------------------------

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
        ' Writes the current screen to screenshots/<prefix>_<game>_<round>.png beside the program.
        If IsNothing(game.FormRef) OrElse IsNothing(game.FormRef.Screeny) Then Exit Sub
        Dim folder As String = IO.Path.Combine(game.AppPath, "screenshots")
        IO.Directory.CreateDirectory(folder)
        Using bmp As Bitmap = CType(game.FormRef.Screeny.Paint().Clone(), Bitmap)
            bmp.Save(IO.Path.Combine(folder, prefix & "_" & game.Data.Name & "_" & game.Data.Round.ToString & ".png"), Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Compresses the saved game at path.</summary>
    Public Sub ZipFile(ByVal path As String)
        ' Writes a gzip copy beside the save (path & ".gz"); the save itself stays as it is.
        ' LoadGameNow reads either.
        Using src As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            Using dst As New IO.FileStream(path & ".gz", IO.FileMode.Create, IO.FileAccess.Write)
                Using gz As New IO.Compression.GZipStream(dst, IO.Compression.CompressionMode.Compress)
                    src.CopyTo(gz)
                End Using
            End Using
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Private helpers
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Hex steps between two hexes of one map, the columns taken as they are (no wrap).</summary>
    Private Function CubeDistance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' Cube coordinates of odd columns shifted down: q = x, r = y - (x - (x And 1)) / 2.
        Dim dq As Integer = x2 - x1
        Dim dr As Integer = (y2 - (x2 - (x2 And 1)) \ 2) - (y1 - (x1 - (x1 And 1)) \ 2)
        Return (Math.Abs(dq) + Math.Abs(dr) + Math.Abs(dq + dr)) \ 2
    End Function

    ''' <summary>Hex i of the n steps on the straight line from (x1, y1) to (x2, y2); x is not wrapped.</summary>
    Private Function HexOnLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal i As Integer, ByVal n As Integer) As Coordinate
        Dim q1 As Double = x1
        Dim r1 As Double = y1 - (x1 - (x1 And 1)) \ 2
        Dim q2 As Double = x2
        Dim r2 As Double = y2 - (x2 - (x2 And 1)) \ 2
        ' A small nudge keeps points on a hex edge on one side.
        Dim q As Double = q1 + (q2 - q1) * i / n + 0.000001
        Dim r As Double = r1 + (r2 - r1) * i / n + 0.000001
        Dim s As Double = -q - r
        Dim rq As Double = Math.Round(q)
        Dim rr As Double = Math.Round(r)
        Dim rs As Double = Math.Round(s)
        If Math.Abs(rq - q) > Math.Abs(rr - r) And Math.Abs(rq - q) > Math.Abs(rs - s) Then
            rq = -rr - rs
        ElseIf Math.Abs(rr - r) > Math.Abs(rs - s) Then
            rr = -rq - rs
        End If
        Dim c As Coordinate
        c.x = CInt(rq)
        c.y = CInt(rr) + (c.x - (c.x And 1)) \ 2
        Return c
    End Function

    ''' <summary>A fogged estimate of value: reconValue above RuleVar(55) narrows it; the same for the unit between draws.</summary>
    Private Function EstimateForUnit(ByVal unr As Integer, ByVal value As Integer, ByVal reconValue As Integer) As Integer
        Dim span As Single = game.Data.RuleVar(56) - game.Data.RuleVar(55)
        If span <= 0 Then Return value
        ' As the attack popup: a factor between fac1 and 2 - fac1.
        Dim fac1 As Single = Math.Min(1, reconValue / span)
        RandomizeForUnit(unr, 0)
        Dim est As Integer = CInt(value * ((1 - fac1) * 2 * Rnd() + fac1))
        Randomize()
        Return est
    End Function

    Private Function SumOfSF(ByVal unr As Integer, ByVal f As Func(Of SFClass, SFTypeClass, Integer)) As Integer
        Dim n As Integer = 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For s As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(s))
            n += f(sf, game.Data.SFTypeObj(sf.Type))
        Next
        Return n
    End Function

    Private Function SumOfSFSingle(ByVal unr As Integer, ByVal f As Func(Of SFClass, SFTypeClass, Single)) As Single
        Dim n As Single = 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For s As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(s))
            n += f(sf, game.Data.SFTypeObj(sf.Type))
        Next
        Return n
    End Function

    ''' <summary>Average of a sub formation value weighted by quantity, 0 for an empty unit.</summary>
    Private Function AverageOfSF(ByVal unr As Integer, ByVal f As Func(Of SFClass, Integer)) As Integer
        Dim qty As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty)
        If qty = 0 Then Return 0
        Return CInt(SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * f(sf)) / qty)
    End Function

    Private Function AverageOfSFSingle(ByVal unr As Integer, ByVal f As Func(Of SFClass, SFTypeClass, Single)) As Single
        Dim qty As Integer = SumOfSF(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty)
        If qty = 0 Then Return 0
        Return SumOfSFSingle(unr, Function(sf As SFClass, t As SFTypeClass) sf.Qty * f(sf, t)) / qty
    End Function

    Private Function MaxOfSF(ByVal unr As Integer, ByVal f As Func(Of SFTypeClass, Integer)) As Integer
        Dim n As Integer = 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For s As Integer = 0 To u.SFCount
            n = Math.Max(n, f(game.Data.SFTypeObj(game.Data.SFObj(u.SFList(s)).Type)))
        Next
        Return n
    End Function

    Private Function PassengerWeight(ByVal unr As Integer) As Integer
        Dim n As Integer = 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = 0 To u.PassengerCounter
            n += GetUnitWeight(u.PassengerList(i))
        Next
        Return n
    End Function

    ''' <summary>HQ levels under hq; depth stops a faulty HQ loop.</summary>
    Private Function HQLevelsBelow(ByVal hq As Integer, ByVal depth As Integer) As Integer
        Dim n As Integer = 0
        If depth > game.Data.UnitCounter Then Return 0
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = hq And game.Data.UnitObj(i).IsHQ And i <> hq Then n = Math.Max(n, 1 + HQLevelsBelow(i, depth + 1))
        Next
        Return n
    End Function
End Class
