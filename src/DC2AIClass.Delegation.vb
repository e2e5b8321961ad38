' The delegated run: the human regime's units moved by their delegation areas.
Partial Public Class DC2AIClass
    ' Units the running delegation has already taken this run.
    Private delegateDone As UnitList

    ''' <summary>
    ''' One step of the delegated run of the regime in turn: the next delegated non-HQ unit with a
    ''' target (areas of priority 200 first, then 100, then 50) moves to the hex in its reach
    ''' nearest its target, leaving out hexes with visible enemies, through a click forced onto that
    ''' hex of the map window. Returns the click's commands. When no unit is left the run ends.
    ''' </summary>
    Public Function DelegateStep() As WindowReturnClass
        Dim d As DataClass = game.Data
        Dim e As EditClass = game.EditObj
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        Dim sand As SandAIClass = d.RegimeObj(d.Turn).sandAI
        Dim r As New WindowReturnClass
        ' A battle the last move ran into is fought out first.
        If e.BattleTimerActive Then Return r
        If Not doingDelegationAI Then delegateDone = New UnitList
        doingDelegationAI = True

        Dim u As Integer = -1
        For Each prio As Integer In {200, 100, 50}
            For i As Integer = 0 To d.UnitCounter
                Dim un As UnitClass = d.UnitObj(i)
                If un.Regime = d.Turn AndAlso un.sandAIGroup > 0 AndAlso un.sandAItargetX > -1 AndAlso Not un.IsHQ AndAlso un.X > -1 AndAlso un.Map = 0 AndAlso Not delegateDone.CheckIfPresent(i) Then
                    Dim a As SandAreaClass = sand.sandState.FindArea(un.sandAIGroup)
                    If Not IsNothing(a) AndAlso If(a.priority = 0, 100, a.priority) = prio Then
                        u = i
                        Exit For
                    End If
                End If
            Next
            If u > -1 Then Exit For
        Next
        If u = -1 Then
            game.delegateRunning = False
            game.delegateRunRequest = False
            doingDelegationAI = False
            If Not IsNothing(sand) Then sand.didRun = True
            r.AddCommand(4, 12)
            r.AddCommand(4, 68)
            r.AddCommand(4, 69)
            r.AddCommand(4, 67)
            r.SetFlag(True)
            Return r
        End If
        delegateDone.add(u)

        Dim unit As UnitClass = d.UnitObj(u)
        hf.MakeMovePrediction(u, unit.X, unit.Y, unit.Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        ' Only a hex nearer the target than the unit's own is taken; of equally near ones the cheapest.
        Dim bx As Integer = -1
        Dim by As Integer = -1
        Dim bestDist As Integer = hf.Distance(unit.X, unit.Y, 0, unit.sandAItargetX, unit.sandAItargetY, 0)
        Dim bestCost As Integer = 9999
        Dim tv As MapMatrix2 = e.TempValue(0)
        For x As Integer = 0 To tv.Width
            For y As Integer = 0 To tv.Height
                If tv.Value(x, y) < 9999 AndAlso Not hf.VisibleEnemyUnitsInHex(x, y, 0, d.Turn) Then
                    Dim dist As Integer = hf.Distance(x, y, 0, unit.sandAItargetX, unit.sandAItargetY, 0)
                    If dist < bestDist Or (dist = bestDist And bx > -1 And tv.Value(x, y) < bestCost) Then
                        bx = x
                        by = y
                        bestDist = dist
                        bestCost = tv.Value(x, y)
                    End If
                End If
            Next
        Next
        If bx = -1 Then Return r

        Dim win As MapWindowClass2 = game.FormRef.Screeny.GetWindow(GetType(MapWindowClass2))
        e.OrderType = 1
        e.OrderUnit = u
        e.UnitSelected = u
        game.delegateOverruleX = bx
        game.delegateOverruleY = by
        ' In click-order mode a right click carries the order out.
        Dim b As Integer = 1
        If d.RuleVar(701) > 0 And e.useLeftRightClickMode And e.udsUnitOrderMode > 0 Then b = 2
        r = win.HandleMouseClick(0, 0, b)
        game.delegateOverruleX = -1
        game.delegateOverruleY = -1
        e.OrderType = 0
        Return r
    End Function
End Class
