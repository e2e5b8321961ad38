''' <summary>
''' Carries out orders: movement, transfers, bridges, march mode and action cards.
''' </summary>
Partial Public Class ProcessingClass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>
    ''' Moves the unit from (fx, fy) along its predicted path to (tx, ty), spends the path's AP from
    ''' each sub-formation and takes the hostile hexes it passes (land units). A hex with hidden
    ''' enemies on the way stops it in front of them: the battle fields name that hex. Refused (OK
    ''' False) for its own hex, a hex out of reach and a hex that already holds 16 units.
    ''' </summary>
    Public Function ExecuteMovement(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer) As OrderResult
        Dim r As New OrderResult
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If fmap <> tmap Or (fx = tx And fy = ty) Then Return r
        If d.MapObj(tmap).HexObj(tx, ty).UnitCounter > 14 Then Return r
        game.HandyFunctionsObj.MakeMovePrediction(unr, fx, fy, fmap, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        If game.EditObj.TempValue(tmap).Value(tx, ty) >= 9999 Then Return r

        ' The path from the target back to the start, then walked forward.
        Dim path As New List(Of Coordinate)
        Dim c As Coordinate
        c.x = tx
        c.y = ty
        c.map = tmap
        c.onmap = True
        Do While c.onmap
            path.Insert(0, c)
            c = game.EditObj.TempCameFrom(tmap).Value(c.x, c.y)
        Loop
        Dim land As Boolean = game.HandyFunctionsObj.HasUnitlandSF(unr)
        Dim last As Integer = 0
        For i As Integer = 1 To path.Count - 1
            Dim hex As HexClass = d.MapObj(tmap).HexObj(path(i).x, path(i).y)
            Dim enemy As Boolean = False
            For j As Integer = 0 To hex.UnitCounter
                If game.HandyFunctionsObj.IsHostileNotSelf(u.Regime, d.UnitObj(hex.UnitList(j)).Regime) Then enemy = True
            Next
            If enemy Then
                r.BattleX = path(i).x
                r.BattleY = path(i).y
                r.BattleMap = tmap
                r.BattleUnit = unr
                Exit For
            End If
            last = i
            If land And game.HandyFunctionsObj.IsHostileNotSelf(u.Regime, hex.Regime) Then hex.Regime = u.Regime
        Next

        Dim stopAt As Coordinate = path(last)
        For i As Integer = 0 To last
            r.CList.AddCoord(path(i).x, path(i).y, tmap)
        Next
        If last = 0 Then Return r
        Dim spent As Integer = game.EditObj.TempValue(tmap).Value(stopAt.x, stopAt.y)
        For s As Integer = 0 To u.SFCount
            d.SFObj(u.SFList(s)).Ap = Math.Max(0, d.SFObj(u.SFList(s)).Ap - spent)
        Next
        d.MapObj(fmap).HexObj(fx, fy).RemoveUnitList(unr)
        d.MapObj(tmap).HexObj(stopAt.x, stopAt.y).AddUnitList(unr)
        u.X = stopAt.x
        u.Y = stopAt.y
        u.Map = tmap
        u.DidMove = True
        r.OK = True
        Return r
    End Function

    ''' <summary>Places the unit elsewhere in the editor, without rules.</summary>
    Public Sub EditorMovement(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer)
        Dim d As DataClass = game.Data
        If fx > -1 Then d.MapObj(fmap).HexObj(fx, fy).RemoveUnitList(unr)
        d.MapObj(tmap).HexObj(tx, ty).AddUnitList(unr)
        d.UnitObj(unr).X = tx
        d.UnitObj(unr).Y = ty
        d.UnitObj(unr).Map = tmap
    End Sub

    ''' <summary>Strategic transfer (OrderType 18): the unit goes to (x, y) on map 0 at once, for all its AP.</summary>
    Public Function LIS_DoStrategicTransfer(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        ' The map window offers only hexes whose transfer capacity (TempValue) covers the unit's weight.
        Dim r As New OrderResult
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If u.X < 0 Or (u.X = x And u.Y = y And u.Map = 0) Then Return r
        If d.MapObj(0).HexObj(x, y).UnitCounter > 14 Then Return r
        r.CList.AddCoord(u.X, u.Y, u.Map)
        d.MapObj(u.Map).HexObj(u.X, u.Y).RemoveUnitList(unr)
        d.MapObj(0).HexObj(x, y).AddUnitList(unr)
        u.X = x
        u.Y = y
        u.Map = 0
        For s As Integer = 0 To u.SFCount
            d.SFObj(u.SFList(s)).Ap = 0
        Next
        u.DidMove = True
        r.CList.AddCoord(x, y, 0)
        r.OK = True
        Return r
    End Function

    ''' <summary>Orders the unit to demolish the bridge on the given side (0-5) of its hex.</summary>
    Public Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal side As Integer) As OrderResult
        ' A try costs 25 AP. It succeeds with the chance GetBlowBridgePts : RuleVar(7) x the river's
        ' bridge cost modifier, as the map window shows it; the bridge goes from both hexes.
        Dim r As New OrderResult
        Dim d As DataClass = game.Data
        Dim hex As HexClass = d.MapObj(map).HexObj(x, y)
        If side < 0 Or side > 5 Then Return r
        If Not hex.Bridge(side) Or hex.RiverType(side) = -1 Then Return r
        If game.HandyFunctionsObj.GetLowestAp(unr) < 25 Then Return r
        Dim u As UnitClass = d.UnitObj(unr)
        For s As Integer = 0 To u.SFCount
            d.SFObj(u.SFList(s)).Ap -= 25
        Next
        Dim pts As Integer = game.HandyFunctionsObj.GetBlowBridgePts(unr)
        Dim against As Single = d.RuleVar(7) * d.RiverTypeObj(hex.RiverType(side)).BridgeCostModifier
        If pts < 1 Then Return r
        If Rnd() * (pts + against) >= pts Then Return r
        hex.Bridge(side) = False
        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, map, side + 1)
        If c.onmap Then
            Dim other As Integer = game.HandyFunctionsObj.HexFacing(c.x, c.y, map, x, y, map) - 1
            If other > -1 Then d.MapObj(map).HexObj(c.x, c.y).Bridge(other) = False
            r.CList.AddCoord(c.x, c.y, map)
        End If
        r.CList.AddCoord(x, y, map)
        r.OK = True
        Return r
    End Function

    ''' <summary>March mode: for 25 AP a unit in combat mode moves on roads at half cost.</summary>
    Public Sub GoToMarchMode(ByVal unr As Integer)
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If u.moveMode <> 0 Or u.attachedTo > -1 Or u.FireBrigadeMode > 0 Then Exit Sub
        If game.HandyFunctionsObj.GetLowestAp(unr) < 25 Then Exit Sub
        For s As Integer = 0 To u.SFCount
            d.SFObj(u.SFList(s)).Ap -= 25
        Next
        u.moveMode = 1
    End Sub

    ''' <summary>After a change of roads, bridges or ownership: production slots the regime can no longer fill are cleared.</summary>
    Public Sub LocationProductionPrognosis()
        Dim d As DataClass = game.Data
        For l As Integer = 0 To d.LocCounter
            Dim loc As LocationClass = d.LocObj(l)
            If d.MapObj(loc.Map).HexObj(loc.X, loc.Y).Regime = d.Turn Then
                For i As Integer = 0 To loc.Production.GetUpperBound(0)
                    If loc.Production(i) > -1 AndAlso Not game.HandyFunctionsObj.CanProduceItem(l, d.Turn, loc.Production(i)).result Then
                        loc.Production(i) = -1
                        loc.ProdPointRemainder(i) = 0
                        loc.ProdPercent(i) = 0
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>Runs the pre-event of the card in slot of the current regime's hand.</summary>
    Public Sub PlayCardPreEvent(ByVal slot As Integer)
        PlayCardPreEvent(game.Data.Turn, slot)
    End Sub

    ''' <summary>Plays the card in slot of the current regime's hand.</summary>
    Public Sub PlayCard(ByVal slot As Integer)
        PlayCard(game.Data.Turn, slot, False)
    End Sub

End Class
