''' <summary>
''' A regime's delegation: the computer moves the regime's troops by areas (sandState), each with
''' its units, objectives, stance and priority; subFrontState holds the sub-fronts of the areas
''' (Nothing until they are made). Held by RegimeClass.sandAI and saved with the game.
''' It always works for the regime in turn (game.Data.Turn), as its callers do.
''' </summary>
<Serializable()> Public Class SandAIClass
    Public sandState As SandStateClass
    Public subFrontState As SandStateClass
    ' Read at the end of the turn: an active delegation that has not run is offered to the player.
    Public active As Boolean
    ' True once it has run this turn.
    Public didRun As Boolean
    ' The constructor's argument; its meaning is not known from the callers (both pass False).
    Public initFlag As Boolean

    ' How many hexes beyond own and allied land an area's hexes reach when they are set up.
    Const AreaReach As Integer = 2

    Public Sub New(ByVal tflag As Boolean)
        initFlag = tflag
        Dim w As Integer = -1
        Dim h As Integer = -1
        If Not IsNothing(DrawMod.TGame) AndAlso Not IsNothing(DrawMod.TGame.Data) AndAlso Not IsNothing(DrawMod.TGame.Data.MapObj) Then
            w = DrawMod.TGame.Data.MapObj(0).MapWidth
            h = DrawMod.TGame.Data.MapObj(0).MapHeight
        End If
        sandState = New SandStateClass(w, h)
    End Sub

    ''' <summary>
    ''' Makes an area for every HQ of the regime whose level (HistoricalUnitObj.Type) is at most
    ''' tdepth, and with delegateHigherHQ also for the HQs above. Each unit goes to the area of the
    ''' nearest HQ up its chain that got one. The areas share out the land around their units, and
    ''' their front-line hexes with a road or a place become defensive-line objectives. tunr > -1
    ''' limits the setup to the HQ of that unit and the HQs below it. tflag is not read.
    ''' </summary>
    Public Sub AutoSetup(ByVal tdepth As Integer, ByVal tflag As Boolean, ByVal tunr As Integer)
        Dim game As GameClass = DrawMod.TGame
        Dim d As DataClass = game.Data
        Dim u, h, n As Integer
        sandState.delegateHigherHQ = game.delegateHigherHQ

        Dim top As Integer = -1
        If tunr > -1 Then
            top = tunr
            If Not d.UnitObj(top).IsHQ Then top = d.UnitObj(top).HQ
            If top = -1 Then Return
        End If

        Dim areaOf(d.UnitCounter) As SandAreaClass
        Dim madeCounter As Integer = -1
        Dim made() As SandAreaClass = New SandAreaClass(-1) {}
        For u = 0 To d.UnitCounter
            If IsOwnUnit(d, u) AndAlso d.UnitObj(u).IsHQ AndAlso (top = -1 OrElse u = top OrElse game.HandyFunctionsObj.IsUnitInHQChain(u, top)) Then
                If d.HistoricalUnitObj(d.UnitObj(u).Historical).Type <= tdepth Or sandState.delegateHigherHQ = 1 Then
                    Dim a As New SandAreaClass
                    a.id = FreeId()
                    SetLookFromHQ(d, a, u)
                    a.stance = 21
                    a.priority = 100
                    sandState.AddArea(a)
                    areaOf(u) = a
                    madeCounter += 1
                    ReDim Preserve made(madeCounter)
                    made(madeCounter) = a
                End If
            End If
        Next
        If madeCounter = -1 Then Return

        For u = 0 To d.UnitCounter
            If IsOwnUnit(d, u) Then
                h = u
                n = 0
                Do While h > -1 AndAlso IsNothing(areaOf(h)) AndAlso n <= d.UnitCounter
                    h = d.UnitObj(h).HQ
                    n += 1
                Loop
                If h > -1 AndAlso Not IsNothing(areaOf(h)) Then
                    Dim hisId As Integer = d.HistoricalUnitObj(d.UnitObj(u).Historical).ID
                    For n = 0 To sandState.sandAreaCounter
                        sandState.sandArea(n).removeUnr(hisId, d.UnitObj(u).HistoricalSubPart)
                    Next
                    areaOf(h).AddUnit(hisId, d.UnitObj(u).HistoricalSubPart)
                    d.UnitObj(u).sandAIGroup = areaOf(h).id
                End If
            End If
        Next

        ' Hexes: the whole matrix anew, or in a partial setup only the hexes the new areas win.
        Dim owner(,) As Integer = ShareOutLand(game, -1)
        Dim m As MapMatrix2 = sandState.sandAreaMatrix
        If top = -1 Then m.SetAllValuesTo(0)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                For n = 0 To madeCounter
                    If owner(x, y) = made(n).id Then m.Value(x, y) = made(n).id
                Next
            Next
        Next

        For n = 0 To madeCounter
            SetFrontObjectives(game, made(n))
        Next
    End Sub

    ''' <summary>Like AutoSetup, for the selected unit tunr.</summary>
    Public Sub AutoSetupPartial(ByVal tdepth As Integer, ByVal tflag As Boolean, ByVal tunr As Integer)
        If tunr < 0 Then Return
        AutoSetup(tdepth, tflag, tunr)
    End Sub

    ''' <summary>
    ''' Brings the setup in line after it was changed: units that no longer exist leave their
    ''' areas, the regime's units get the group of the area that lists them (-1 for none), and each
    ''' objective's hex belongs to its area. With tflag the area map is kept as the set-up map
    ''' (sandAreaMatrixOrig).
    ''' </summary>
    Public Sub ReSetup(ByVal tflag As Boolean)
        Dim game As GameClass = DrawMod.TGame
        Dim d As DataClass = game.Data
        Dim i, j, u As Integer
        For u = 0 To d.UnitCounter
            If d.UnitObj(u).Regime = d.Turn Then d.UnitObj(u).sandAIGroup = -1
        Next
        For i = 0 To sandState.sandAreaCounter
            Dim a As SandAreaClass = sandState.sandArea(i)
            For j = a.unitCounter To 0 Step -1
                If j <= a.unitCounter Then
                    u = UnitOf(game, a.unitListHisID(j), a.unitListHisSubPart(j))
                    If u = -1 Then
                        a.removeUnr(a.unitListHisID(j), a.unitListHisSubPart(j))
                    Else
                        d.UnitObj(u).sandAIGroup = a.id
                    End If
                End If
            Next
            For j = 0 To a.objectiveCounter
                sandState.sandAreaMatrix.Value(a.objective(j).x, a.objective(j).y) = a.id
            Next
        Next
        If tflag Then sandState.sandAreaMatrixOrig = sandState.sandAreaMatrix.Clone()
        active = sandState.sandAreaCounter > -1
    End Sub

    ''' <summary>
    ''' Makes the orders the delegated run carries out. Every objective of an area becomes a
    ''' sub-front in subFrontState (subFrontForId the area, subFrontNr 1, 2, ...). Each objective
    ''' first takes the nearest free non-HQ unit of its area, then every other unit joins the
    ''' sub-front of its nearest objective (sandAISubfront). A non-HQ unit is aimed at its
    ''' objective (sandAItargetX/Y), or, where the area's stance does not reach that far beyond own
    ''' lines, at the nearest land hex it does reach. HQs and units of areas without objectives
    ''' get no target (-1). tflag (True right before a run) is not read.
    ''' </summary>
    Public Sub PrepareExecuteDelegate(ByVal tflag As Boolean)
        Dim game As GameClass = DrawMod.TGame
        Dim d As DataClass = game.Data
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        Dim i, j, k, o, u, best, bestDist, dist As Integer
        subFrontState = New SandStateClass(sandState.sandAreaMatrix.Width, sandState.sandAreaMatrix.Height)
        For u = 0 To d.UnitCounter
            If d.UnitObj(u).Regime = d.Turn Then
                d.UnitObj(u).sandAISubfront = -1
                d.UnitObj(u).sandAItargetX = -1
                d.UnitObj(u).sandAItargetY = -1
            End If
        Next
        Dim depth(,) As Integer = StepsBeyondOwnLand(game)

        For i = 0 To sandState.sandAreaCounter
            Dim a As SandAreaClass = sandState.sandArea(i)
            If a.objectiveCounter > -1 Then
                Dim subs(a.objectiveCounter) As SandAreaClass
                Dim aim(a.objectiveCounter) As Coordinate
                For o = 0 To a.objectiveCounter
                    Dim s As New SandAreaClass
                    s.id = subFrontState.sandAreaCounter + 2
                    s.subFrontForId = a.id
                    s.subFrontNr = o + 1
                    s.name = a.name & " " & (o + 1)
                    s.shortname = a.shortname
                    s.level = a.level
                    s.stance = a.stance
                    s.priority = a.priority
                    s.red = a.red
                    s.green = a.green
                    s.blue = a.blue
                    s.AddObjective(a.objective(o))
                    subFrontState.AddArea(s)
                    subs(o) = s
                    aim(o) = AimWithinReach(game, depth, a.objective(o), StanceReach(a.stance))
                Next

                ' The area's units on the map.
                Dim unCounter As Integer = -1
                Dim un() As Integer = New Integer(-1) {}
                For j = 0 To a.unitCounter
                    u = UnitOf(game, a.unitListHisID(j), a.unitListHisSubPart(j))
                    If u > -1 AndAlso d.UnitObj(u).X > -1 AndAlso d.UnitObj(u).Regime = d.Turn Then
                        unCounter += 1
                        ReDim Preserve un(unCounter)
                        un(unCounter) = u
                    End If
                Next
                Dim assigned(unCounter) As Integer
                For k = 0 To unCounter
                    assigned(k) = -1
                Next
                For o = 0 To a.objectiveCounter
                    best = -1
                    bestDist = 99999
                    For k = 0 To unCounter
                        If assigned(k) = -1 AndAlso Not d.UnitObj(un(k)).IsHQ Then
                            dist = hf.Distance(d.UnitObj(un(k)).X, d.UnitObj(un(k)).Y, 0, a.objective(o).x, a.objective(o).y, 0)
                            If dist < bestDist Then
                                best = k
                                bestDist = dist
                            End If
                        End If
                    Next
                    If best > -1 Then assigned(best) = o
                Next
                For k = 0 To unCounter
                    If assigned(k) = -1 Then
                        bestDist = 99999
                        For o = 0 To a.objectiveCounter
                            dist = hf.Distance(d.UnitObj(un(k)).X, d.UnitObj(un(k)).Y, 0, a.objective(o).x, a.objective(o).y, 0)
                            If dist < bestDist Then
                                assigned(k) = o
                                bestDist = dist
                            End If
                        Next
                    End If
                    Dim uo As UnitClass = d.UnitObj(un(k))
                    subs(assigned(k)).AddUnit(d.HistoricalUnitObj(uo.Historical).ID, uo.HistoricalSubPart)
                    uo.sandAISubfront = subs(assigned(k)).id
                    If Not uo.IsHQ Then
                        uo.sandAItargetX = aim(assigned(k)).x
                        uo.sandAItargetY = aim(assigned(k)).y
                    End If
                Next
            End If
        Next
        active = sandState.sandAreaCounter > -1
    End Sub

    ''' <summary>
    ''' Splits tarea by the HQ unit thq: the HQ and the units of its chain that tarea lists get a
    ''' new area with the HQ's look, tarea's stance and priority, the hexes of tarea nearer to them
    ''' and the objectives on those hexes. Nothing happens when that would take none or all of
    ''' tarea's units.
    ''' </summary>
    Public Sub SplitArea(ByVal tarea As SandAreaClass, ByVal thq As Integer)
        If IsNothing(tarea) Or thq < 0 Then Return
        Dim game As GameClass = DrawMod.TGame
        Dim d As DataClass = game.Data
        Dim i, u As Integer
        Dim a As New SandAreaClass
        For i = 0 To tarea.unitCounter
            u = UnitOf(game, tarea.unitListHisID(i), tarea.unitListHisSubPart(i))
            If u > -1 AndAlso (u = thq OrElse game.HandyFunctionsObj.IsUnitInHQChain(u, thq)) Then a.AddUnit(tarea.unitListHisID(i), tarea.unitListHisSubPart(i))
        Next
        If a.unitCounter = -1 Or a.unitCounter = tarea.unitCounter Then Return

        a.id = FreeId()
        SetLookFromHQ(d, a, thq)
        a.stance = tarea.stance
        a.priority = tarea.priority
        sandState.AddArea(a)
        For i = 0 To a.unitCounter
            tarea.removeUnr(a.unitListHisID(i), a.unitListHisSubPart(i))
            u = UnitOf(game, a.unitListHisID(i), a.unitListHisSubPart(i))
            d.UnitObj(u).sandAIGroup = a.id
        Next

        Dim owner(,) As Integer = ShareOutLand(game, tarea.id)
        Dim m As MapMatrix2 = sandState.sandAreaMatrix
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If owner(x, y) = a.id Then m.Value(x, y) = a.id
            Next
        Next
        For i = tarea.objectiveCounter To 0 Step -1
            If i <= tarea.objectiveCounter AndAlso m.Value(tarea.objective(i).x, tarea.objective(i).y) = a.id Then
                Dim c As Coordinate = tarea.objective(i)
                tarea.removeObjective(c.x, c.y)
                a.AddObjective(c)
            End If
        Next
    End Sub

    ''' <summary>Joins tarea2 into tarea: its units, objectives and hexes go to tarea, and tarea2 is removed.</summary>
    Public Sub JoinArea(ByVal tarea As SandAreaClass, ByVal tarea2 As SandAreaClass)
        If IsNothing(tarea) Or IsNothing(tarea2) Then Return
        If tarea.id = tarea2.id Then Return
        Dim game As GameClass = DrawMod.TGame
        Dim i, u As Integer
        For i = 0 To tarea2.unitCounter
            tarea.AddUnit(tarea2.unitListHisID(i), tarea2.unitListHisSubPart(i))
            u = UnitOf(game, tarea2.unitListHisID(i), tarea2.unitListHisSubPart(i))
            If u > -1 Then game.Data.UnitObj(u).sandAIGroup = tarea.id
        Next
        For i = 0 To tarea2.objectiveCounter
            tarea.AddObjective(tarea2.objective(i))
        Next
        For Each m As MapMatrix2 In {sandState.sandAreaMatrix, sandState.sandAreaMatrixOrig}
            For x As Integer = 0 To m.Width
                For y As Integer = 0 To m.Height
                    If m.Value(x, y) = tarea2.id Then m.Value(x, y) = tarea.id
                Next
            Next
        Next
        sandState.RemoveArea(tarea2.id)
        If game.delegateAreaSelected = tarea2.id Then game.delegateAreaSelected = tarea.id
    End Sub

    ''' <summary>The smallest free area id from 2 up, as the sidebar's Add Area takes it.</summary>
    Private Function FreeId() As Integer
        Dim id As Integer = 2
        Do While Not IsNothing(sandState.FindArea(id))
            id += 1
        Loop
        Return id
    End Function

    Private Shared Function IsOwnUnit(ByVal d As DataClass, ByVal u As Integer) As Boolean
        Return d.UnitObj(u).Regime = d.Turn And d.UnitObj(u).Historical > -1 And d.UnitObj(u).PreDef = -1
    End Function

    ''' <summary>The unit of this historical unit id and sub-part, -1 if none.</summary>
    Private Shared Function UnitOf(ByVal game As GameClass, ByVal hisId As Integer, ByVal subPart As Integer) As Integer
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
        If his = -1 Then Return -1
        Return game.HandyFunctionsObj.GetUnitByHistorical(his, subPart)
    End Function

    ''' <summary>The area takes the HQ's level, names and colour, as the sidebar's Add HQ gives them; an HQ without a colour gives a random one.</summary>
    Private Shared Sub SetLookFromHQ(ByVal d As DataClass, ByVal a As SandAreaClass, ByVal hq As Integer)
        Dim his As HistoricalUnitClass = d.HistoricalUnitObj(d.UnitObj(hq).Historical)
        a.level = his.Type
        a.name = d.UnitObj(hq).Name
        a.shortname = his.CounterString
        a.red = d.UnitObj(hq).Red
        a.green = d.UnitObj(hq).Green
        a.blue = d.UnitObj(hq).Blue
        If a.red = 0 And a.green = 0 And a.blue = 0 Then
            a.red = RandyNumber.Next(100, 255)
            a.green = RandyNumber.Next(100, 255)
            a.blue = RandyNumber.Next(100, 255)
        End If
    End Sub

    ''' <summary>
    ''' Shares out land hexes among the areas: each hex goes to the area whose units reach it in the
    ''' fewest steps over land. With onlyId = -1 the areas spread over own and allied land and up
    ''' to AreaReach hexes beyond it; otherwise they spread only over the hexes of area onlyId.
    ''' Returns the area id per hex, 0 for none.
    ''' </summary>
    Private Function ShareOutLand(ByVal game As GameClass, ByVal onlyId As Integer) As Integer(,)
        Dim d As DataClass = game.Data
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        Dim w As Integer = d.MapObj(0).MapWidth
        Dim h As Integer = d.MapObj(0).MapHeight
        Dim owner(w, h) As Integer
        Dim beyond(w, h) As Integer
        Dim qx((w + 1) * (h + 1)) As Integer
        Dim qy((w + 1) * (h + 1)) As Integer
        Dim qCount As Integer = 0
        Dim qNext As Integer = 0
        Dim i, j, u, dir, nbeyond As Integer
        For i = 0 To sandState.sandAreaCounter
            Dim a As SandAreaClass = sandState.sandArea(i)
            For j = 0 To a.unitCounter
                u = UnitOf(game, a.unitListHisID(j), a.unitListHisSubPart(j))
                If u > -1 AndAlso d.UnitObj(u).X > -1 AndAlso d.UnitObj(u).Map = 0 Then
                    Dim ux As Integer = d.UnitObj(u).X
                    Dim uy As Integer = d.UnitObj(u).Y
                    If owner(ux, uy) = 0 AndAlso Not hf.IsHexSea(ux, uy) AndAlso (onlyId = -1 OrElse sandState.sandAreaMatrix.Value(ux, uy) = onlyId) Then
                        owner(ux, uy) = a.id
                        qx(qCount) = ux
                        qy(qCount) = uy
                        qCount += 1
                    End If
                End If
            Next
        Next
        Do While qNext < qCount
            Dim x As Integer = qx(qNext)
            Dim y As Integer = qy(qNext)
            qNext += 1
            For dir = 1 To 6
                Dim c As Coordinate = hf.HexNeighbour(x, y, 0, dir)
                If c.onmap AndAlso owner(c.x, c.y) = 0 AndAlso Not hf.IsHexSea(c.x, c.y) Then
                    nbeyond = 0
                    If onlyId = -1 Then
                        If Not hf.IsAlliedOrSelf(d.Turn, d.MapObj(0).HexObj(c.x, c.y).Regime) Then nbeyond = beyond(x, y) + 1
                    ElseIf sandState.sandAreaMatrix.Value(c.x, c.y) <> onlyId Then
                        nbeyond = AreaReach + 1
                    End If
                    If nbeyond <= AreaReach Then
                        owner(c.x, c.y) = owner(x, y)
                        beyond(c.x, c.y) = nbeyond
                        qx(qCount) = c.x
                        qy(qCount) = c.y
                        qCount += 1
                    End If
                End If
            Next
        Loop
        Return owner
    End Function

    ''' <summary>The area's own hexes facing a hostile land hex become defensive-line objectives where they have a road or a place; without such a hex, the front hex nearest the area's first unit does.</summary>
    Private Sub SetFrontObjectives(ByVal game As GameClass, ByVal a As SandAreaClass)
        Dim d As DataClass = game.Data
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        Dim m As MapMatrix2 = sandState.sandAreaMatrix
        Dim first As Integer = -1
        If a.unitCounter > -1 Then first = UnitOf(game, a.unitListHisID(0), a.unitListHisSubPart(0))
        Dim nearest As Coordinate
        nearest.x = -1
        Dim nearestDist As Integer = 99999
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If m.Value(x, y) = a.id AndAlso d.MapObj(0).HexObj(x, y).Regime = d.Turn AndAlso IsFrontHex(game, x, y) Then
                    If hf.HasHexRoad(x, y, 0) Or d.MapObj(0).HexObj(x, y).Location > -1 Then
                        Dim c As Coordinate
                        c.x = x
                        c.y = y
                        c.onmap = True
                        c.data1 = 1
                        a.AddObjective(c)
                    ElseIf first > -1 AndAlso d.UnitObj(first).X > -1 AndAlso hf.Distance(x, y, 0, d.UnitObj(first).X, d.UnitObj(first).Y, 0) < nearestDist Then
                        nearestDist = hf.Distance(x, y, 0, d.UnitObj(first).X, d.UnitObj(first).Y, 0)
                        nearest.x = x
                        nearest.y = y
                    End If
                End If
            Next
        Next
        If a.objectiveCounter = -1 And nearest.x > -1 Then
            nearest.onmap = True
            nearest.data1 = 1
            a.AddObjective(nearest)
        End If
    End Sub

    Private Shared Function IsFrontHex(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        For dir As Integer = 1 To 6
            Dim c As Coordinate = hf.HexNeighbour(x, y, 0, dir)
            If c.onmap AndAlso Not hf.IsHexSea(c.x, c.y) AndAlso hf.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(c.x, c.y).Regime) Then Return True
        Next
        Return False
    End Function

    ''' <summary>How far beyond own lines a stance lets an area's units go: the stance itself for 1 to 8, no limit for 31, none for 21 (hold) or no stance yet.</summary>
    Private Shared Function StanceReach(ByVal tstance As Integer) As Integer
        If tstance = 31 Then Return 9999
        If tstance >= 1 And tstance <= 8 Then Return tstance
        Return 0
    End Function

    ''' <summary>Steps from each hex to the nearest own or allied hex (0 on one).</summary>
    Private Shared Function StepsBeyondOwnLand(ByVal game As GameClass) As Integer(,)
        Dim d As DataClass = game.Data
        Dim w As Integer = d.MapObj(0).MapWidth
        Dim h As Integer = d.MapObj(0).MapHeight
        Dim depth(w, h) As Integer
        Dim qx((w + 1) * (h + 1)) As Integer
        Dim qy((w + 1) * (h + 1)) As Integer
        Dim qCount As Integer = 0
        Dim qNext As Integer = 0
        For x As Integer = 0 To w
            For y As Integer = 0 To h
                depth(x, y) = 99999
                If game.HandyFunctionsObj.IsAlliedOrSelf(d.Turn, d.MapObj(0).HexObj(x, y).Regime) Then
                    depth(x, y) = 0
                    qx(qCount) = x
                    qy(qCount) = y
                    qCount += 1
                End If
            Next
        Next
        Do While qNext < qCount
            Dim x As Integer = qx(qNext)
            Dim y As Integer = qy(qNext)
            qNext += 1
            For dir As Integer = 1 To 6
                Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                If c.onmap AndAlso depth(c.x, c.y) > depth(x, y) + 1 Then
                    depth(c.x, c.y) = depth(x, y) + 1
                    qx(qCount) = c.x
                    qy(qCount) = c.y
                    qCount += 1
                End If
            Next
        Loop
        Return depth
    End Function

    ''' <summary>The objective when it lies within reach steps of own lines, else the land hex within reach nearest to it.</summary>
    Private Shared Function AimWithinReach(ByVal game As GameClass, ByVal depth(,) As Integer, ByVal tobj As Coordinate, ByVal reach As Integer) As Coordinate
        If depth(tobj.x, tobj.y) <= reach Then Return tobj
        Dim hf As HandyFunctionsclass = game.HandyFunctionsObj
        Dim best As Coordinate = tobj
        Dim bestDist As Integer = 99999
        For x As Integer = 0 To depth.GetUpperBound(0)
            For y As Integer = 0 To depth.GetUpperBound(1)
                If depth(x, y) <= reach AndAlso Not hf.IsHexSea(x, y) AndAlso hf.Distance(x, y, 0, tobj.x, tobj.y, 0) < bestDist Then
                    bestDist = hf.Distance(x, y, 0, tobj.x, tobj.y, 0)
                    best.x = x
                    best.y = y
                End If
            Next
        Next
        Return best
    End Function
End Class
