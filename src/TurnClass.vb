''' <summary>
''' The turn cycle: hands the turn to the next regime, starting a new round after the last one,
''' and readies the units of the regime whose turn starts.
''' </summary>
Public Class TurnClass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Gives the turn to the next regime that still plays (not asleep, not surrendered); returns it.</summary>
    Public Function NextRegime() As Integer
        Dim data As DataClass = game.Data
        For i As Integer = 0 To data.RegimeCounter
            data.Turn += 1
            If data.Turn > data.RegimeCounter Then
                data.Turn = 0
                data.Round += 1
            End If
            If Not data.RegimeObj(data.Turn).Sleep And data.RegimeObj(data.Turn).surrenderedInRound = 0 Then Exit For
        Next
        StartRegimeTurn()
        Return data.Turn
    End Function

    ''' <summary>
    ''' Readies the units of the regime whose turn starts: orders cleared, full action points,
    ''' and supply and readiness refreshed for units within the supply range of a supply source
    ''' or base their side holds (readiness falls for the others).
    ''' </summary>
    Public Sub StartRegimeTurn()
        Dim data As DataClass = game.Data
        Dim turn As Integer = data.Turn
        If Not IsNothing(data.RegimeObj(turn).sandAI) Then data.RegimeObj(turn).sandAI.didRun = False
        ' The turn starts with nothing selected and no order preview left from the regime before.
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        game.EditObj.OrderType = 0
        game.EditObj.CurrentDescript = ""
        For u As Integer = 0 To data.UnitCounter
            Dim unit As UnitClass = data.UnitObj(u)
            If unit.Regime <> turn Then Continue For
            unit.DidMove = False
            unit.DidAttack = False
            unit.FreeCombatX = -1
            unit.LastAP = -1
            unit.tempCanAttack = False
            Dim inSupply As Boolean = unit.X > -1 AndAlso InSupplyRange(unit.X, unit.Y, turn)
            If inSupply Then
                unit.Supply = Math.Max(unit.Supply, 100)
                unit.Fuel = Math.Max(unit.Fuel, 100)
            End If
            For s As Integer = 0 To unit.SFCount
                Dim sf As SFClass = data.SFObj(unit.SFList(s))
                sf.Ap = 100
                sf.Rdn = If(inSupply, Math.Min(100, sf.Rdn + 20), Math.Max(0, sf.Rdn - 10))
            Next
        Next
        For i As Integer = 0 To data.LocCounter
            Dim loc As LocationClass = data.LocObj(i)
            If data.MapObj(0).HexObj(loc.X, loc.Y).Regime <> turn Then Continue For
            loc.StructuralPts = Math.Min(data.LocTypeObj(loc.Type).StructuralPts, loc.StructuralPts + data.LocTypeObj(loc.Type).AutoRecoverPts)
            loc.startTurnStructuralPts = loc.StructuralPts
        Next
    End Sub

    ''' <summary>True when map hex (x, y) lies within supplyRange of a supply source or base on a hex of the regime's side.</summary>
    Private Function InSupplyRange(ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer) As Boolean
        Dim data As DataClass = game.Data
        For i As Integer = 0 To data.LocCounter
            Dim loc As LocationClass = data.LocObj(i)
            Dim lt As LocationTypeClass = data.LocTypeObj(loc.Type)
            If Not (lt.isSupplySource Or lt.isSupplyBase) Then Continue For
            Dim reg As Integer = data.MapObj(0).HexObj(loc.X, loc.Y).Regime
            If reg < 0 OrElse Not game.HandyFunctionsObj.IsAlliedOrSelf(reg, regime) Then Continue For
            If game.HandyFunctionsObj.Distance(x, y, 0, loc.X, loc.Y, 0) <= lt.supplyRange Then Return True
        Next
        Return False
    End Function
End Class
