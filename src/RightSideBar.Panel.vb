Partial Public Class RightSideBar
    Inherits WindowClass

    ' Layout cursor of dostuff: the next button goes at bx, by; buttons flow three to a row.
    Dim bx, by As Integer

    ''' <summary>
    ''' Draws the whole panel and creates every button and mouse region the click handler tests:
    ''' the hex and its units (regions 600-699), the order buttons, the standing orders (SO…), the
    ''' supply base mode, the HQ's officer (region 50) and cards (5000-6999), unit and hex details,
    ''' and in sidebar mode 4 the delegation panel (501, 701 and the area buttons). Each section
    ''' opens and closes with its expandN button.
    ''' </summary>
    Public Sub dostuff()
        ' The DELEGATION header carries the id of a section the other panel does not draw, forced
        ' closed: the handler opens that section and records it in lastOpened, which switches the
        ' panel (section 11, the areas, into mode 4; section 1, the units in the hex, back to 0).
        Dim mode As Integer = game.EditObj.rightSideBarMode
        If lastOpened = 11 And mode = 0 Then game.EditObj.rightSideBarMode = 4
        If lastOpened = 1 And mode = 4 Then game.EditObj.rightSideBarMode = 0
        ' The areas take the map's clicks while the delegation panel is open; units get their move orders back after.
        If game.EditObj.rightSideBarMode <> mode Then game.EditObj.udsUnitOrderMode = If(game.EditObj.rightSideBarMode = 4, 0, 1)
        ' Cleared so that a switch is taken only once. A later redraw with no new header click
        ' keeps whatever mode is current.
        lastOpened = -1
        ' The map below shows or drops the areas' colours.
        If game.EditObj.rightSideBarMode <> mode AndAlso Not IsNothing(LowerWindow) Then LowerWindow.DoRefresh()
        ' The panel is rebuilt from nothing on every call. The background and mouse regions are
        ' reset first, and each section below adds its buttons and regions again, so every stored
        ' button id is refreshed on each draw.
        NewBackGroundAndClearAll(w, h, -1)
        ClearMouse()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' Dark fill at alpha 240, then a grey border drawn at w-1, h-1 so that its right and
        ' bottom edges stay inside the bitmap.
        DrawMod.DrawBlock(g, 0, 0, w, h, 35, 38, 42, 240)
        DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, 90, 90, 90, 255)
        Dim d As DataClass = game.Data
        Dim u As Integer = game.EditObj.UnitSelected
        Dim hex As HexClass = Nothing
        Dim i As Integer
        ' Running vertical cursor. Every section draws at y and moves it down, so sections stack
        ' in call order and a closed section takes only its header's height.
        Dim y As Integer = 8
        ' Or evaluates both sides, but AndAlso has already checked u > -1, so UnitObj(u) is only
        ' read for a real unit. In round 0 any selected unit counts as own, whatever its regime.
        Dim own As Boolean = u > -1 AndAlso (d.UnitObj(u).Regime = d.Turn Or d.Round = 0)

        ' Both coordinates must be set; otherwise hex stays Nothing, and the later sections that
        ' need a hex test it before use.
        If game.SelectX > -1 And game.SelectY > -1 Then
            hex = d.MapObj(0).HexObj(game.SelectX, game.SelectY)
            Dim st As String = "Hex " & game.SelectX & "," & game.SelectY
            ' The landscape name is added only for an index inside the type table. A type of -1 or
            ' one past the upper bound shows just "Hex 3,5".
            If hex.LandscapeType >= 0 And hex.LandscapeType <= d.LandscapeTypeObj.GetUpperBound(0) Then st &= "  " & d.LandscapeTypeObj(hex.LandscapeType).Name
            DrawMod.DrawTextColouredMarc(g, st, game.MarcFont3, 10, y, Color.White)
            y += 20
            ' The regime name at x 10 and the location name at x 160 share one line; y moves 20
            ' whether either, both or neither is drawn.
            If hex.Regime > -1 Then DrawMod.DrawTextColouredMarc(g, d.RegimeObj(hex.Regime).Name, game.MarcFont4, 10, y, game.MarcCol2)
            If hex.Location > -1 Then DrawMod.DrawTextColouredMarc(g, d.LocObj(hex.Location).Name, game.MarcFont4, 160, y, game.MarcCol4)
            y += 20
        Else
            DrawMod.DrawTextColouredMarc(g, "No hex selected", game.MarcFont3, 10, y, Color.White)
            ' 40 matches the two 20-pixel lines of the branch above, so the sections below start
            ' at the same height with or without a hex.
            y += 40
        End If
        ' The map's hover text (move cost and the like): this panel is slot 68, which the map
        ' window refreshes when the text changes.
        If Len(game.EditObj.CurrentDescript) > 0 Then
            DrawMod.DrawTextColouredConsoleMultiline(g, game.EditObj.CurrentDescript, game.MarcFont4, 10, y, game.MarcCol4, 300, 36)
            ' A fixed step of 38, whatever the length of the wrapped text.
            y += 38
        End If
        ' Released before the headers are added; every section that draws again opens its own
        ' Graphics on OwnBitmap and disposes it.
        g.Dispose()

        ' The delegation header exists only when rule 709 is above 0 and a turn is set. The sample
        ' game sets rule 709 to 1.
        If d.RuleVar(709) > 0 AndAlso d.Turn > -1 Then
            If game.EditObj.rightSideBarMode = 4 Then
                game.EditObj.Dc4_RightWindow_Expand1 = False
                expand1id = Header(y, "DELEGATION", True)
                DelegationPanel(y)
                ' In mode 4 nothing below is drawn: no units, orders, cards or details, only the
                ' delegation sections.
                Return
            End If
            game.EditObj.Dc4_RightWindow_Expand11 = False
            expand11id = Header(y, "DELEGATION", False)
        End If

        ' Units in the selected hex.
        expand1id = Header(y, "UNITS IN HEX", game.EditObj.Dc4_RightWindow_Expand1)
        ' The header is always drawn. Its content needs the section open and a selected hex.
        If game.EditObj.Dc4_RightWindow_Expand1 And Not IsNothing(hex) Then
            g = Graphics.FromImage(OwnBitmap)
            ' At most the first 100 units are listed (positions 0 to 99). UnitCounter is the last
            ' index, so a hex with UnitCounter -1 gives an empty loop.
            For i = 0 To Math.Min(hex.UnitCounter, 99)
                Dim un As Integer = hex.UnitList(i)
                ' Units of other regimes are listed only when the shroud is off or the hex's
                ' indexed value for the current turn is above 0. Max keeps that index at 0 when
                ' Turn is -1.
                If d.UnitObj(un).Regime = d.Turn Or Not d.ShrowdOn Or hex(Math.Max(0, d.Turn)) > 0 Then
                    If un = u Then DrawMod.DrawBlock(g, 10, y, 300, 20, 90, 80, 30, 255)
                    DrawMod.DrawTextColouredMarc(g, d.UnitObj(un).Name & If(d.UnitObj(un).IsHQ, " (HQ)", ""), game.MarcFont4, 14, y + 2, Color.White)
                    ' The region id is 600 plus the list position and the unit number travels as
                    ' its data. A skipped unit keeps its position, so ids can have gaps, for
                    ' example 600 and 602.
                    AddMouse(New Rectangle(10, y, 300, 20), d.UnitObj(un).Name, "Click to select this unit.", 600 + i, un)
                    y += 21
                End If
            Next
            g.Dispose()
        End If

        ' Orders: attacking the selected hex, then the selected unit's own orders.
        expand2id = Header(y, "ORDERS", game.EditObj.Dc4_RightWindow_Expand2)
        ' Order buttons only from round 1 on. In round 0 only the header shows.
        If game.EditObj.Dc4_RightWindow_Expand2 And d.Round > 0 Then
            StartFlow(y)
            ' Attack buttons need at least one unit in the hex (UnitCounter 0 means one unit).
            ' Only the first unit's regime decides whether the hex counts as enemy.
            If Not IsNothing(hex) AndAlso hex.UnitCounter > -1 AndAlso d.UnitObj(hex.UnitList(0)).Regime <> d.Turn Then
                attackButtonId = FlowButton("ATTACK", "Attack the units in this hex.")
                artAttackButtonId = FlowButton("ARTILLERY", "Bombard the units in this hex.")
            End If
            ' Each button id is stored in a field so that a later click can be matched to its
            ' order. Ids are rewritten on every draw because the buttons are recreated.
            If own Then
                TransportButtonId = FlowButton("TRANSPORT", "Transport the unit.")
                BattleGroupButtonId = FlowButton("BATTLEGROUP", "Form a battle group.")
                HqUnitButtonId = FlowButton("HQ CHANGE", "Change the unit's HQ.")
                autoMoveButtonId = FlowButton("AUTO-MOVE", "Let the unit move by itself.")
                BlowBridgeButtonId = FlowButton("BLOW BRIDGE", "Blow a bridge next to the unit.")
                infraButtonId = FlowButton("INFRA", "Build roads or bridges.")
                ' FIELDWORKS appears only when the library variable FieldWorkPoints exists. The
                ' sample game defines it with value 0, and existence is all that is tested here.
                If d.FindLibVar("FieldWorkPoints", "") > -1 Then fwButtonId = FlowButton("FIELDWORKS", "Engineers dig fieldworks in this hex.")
                dlmJoinId = FlowButton("LINE JOIN", "Join the defensive line.")
                dlmPlusOneId = FlowButton("LINE +1", "Split the defensive line by one.")
                dlmPlusTwoId = FlowButton("LINE +2", "Split the defensive line by two.")
                ' Only one of the two fire brigade buttons is made per draw: FBM ON when
                ' FireBrigadeMode is 0, FBM OFF for any other value.
                If d.UnitObj(u).FireBrigadeMode = 0 Then
                    fbmId = FlowButton("FBM ON", "Put the unit in fire brigade mode.")
                Else
                    exitFbmId = FlowButton("FBM OFF", "Take the unit out of fire brigade mode.")
                End If
                offId = FlowButton("OFFICER", "The officer of the unit's HQ.")
                offPoolId = FlowButton("OFFICER POOL", "Choose a new officer for the HQ.")
                ModelChangeId = FlowButton("MODEL CHANGE", "Change the unit's equipment model.")
            End If
            ' EndFlow moves past a partly filled last row and returns the y where the next header
            ' goes.
            y = EndFlow()
        End If

        ' Standing orders of the selected unit; the current value is framed.
        expand3id = Header(y, "STANDING ORDERS", game.EditObj.Dc4_RightWindow_Expand3)
        If game.EditObj.Dc4_RightWindow_Expand3 And u > -1 Then
            Dim un As UnitClass = d.UnitObj(u)
            ' Each row frames the button whose value equals the unit's setting. With
            ' SODefendPercent 50 the third button, "50%", is framed, and the ids land in SOretr(1)
            ' to SOretr(4).
            y = OrderRow(y, "Retreat", SOretr, New String() {"0%", "25%", "50%", "75%"}, New Integer() {0, 25, 50, 75}, un.SODefendPercent)
            y = OrderRow(y, "Intercept", SOintercept, New String() {"100%", "66%", "33%", "0%"}, New Integer() {100, 66, 33, 0}, un.SOInterceptFire)
            ' 999 is the value behind "Auto" in the Replace and Supply rows. A setting that is in
            ' no values array, such as 60, frames no button.
            y = OrderRow(y, "Replace", SOrepl, New String() {"Auto", "100", "75", "50", "25", "0"}, New Integer() {999, 100, 75, 50, 25, 0}, un.SOReplacementPercent)
            y = OrderRow(y, "Supply", SOsup, New String() {"100%", "75%", "50%", "Auto"}, New Integer() {100, 75, 50, 999}, un.SOSupReqPercent)
        End If

        ' Supply base mode of the hex's supply location.
        expand4id = Header(y, "SUPPLY BASE", game.EditObj.Dc4_RightWindow_Expand4)
        ' Location2 holds the supply base index; AddPlace in the sample game puts depots there and
        ' not in Location. Hexes without a base show only the header.
        If game.EditObj.Dc4_RightWindow_Expand4 AndAlso Not IsNothing(hex) AndAlso hex.Location2 > -1 Then
            y = OrderRow(y, "Mode", SOmode, New String() {"1", "2", "3", "4", "5"}, New Integer() {1, 2, 3, 4, 5}, d.LocObj(hex.Location2).supplyBaseMode)
        End If

        ' The HQ: its officer (region 50) and its hand of cards (5000 + index).
        expand5id = Header(y, "HQ AND CARDS", game.EditObj.Dc4_RightWindow_Expand5)
        If game.EditObj.Dc4_RightWindow_Expand5 And u > -1 Then
            ' An HQ shows itself; any other unit shows its HQ. When hq is -1 the section stays
            ' empty.
            Dim hq As Integer = u
            If Not d.UnitObj(u).IsHQ Then hq = d.UnitObj(u).HQ
            If hq > -1 Then
                g = Graphics.FromImage(OwnBitmap)
                DrawMod.DrawTextColouredMarc(g, "HQ: " & d.UnitObj(hq).Name, game.MarcFont4, 14, y + 2, Color.White)
                AddMouse(New Rectangle(10, y, 300, 20), "Officer", "Click to open the officer dialog.", 50, hq)
                y += 22
                ' The hand of cards belongs to the HQ's historical unit. Without one (-1), only
                ' the officer line is drawn.
                Dim his As Integer = d.UnitObj(hq).Historical
                If his > -1 Then
                    For i = 0 To d.HistoricalUnitObj(his).HandCardCounter
                        ' Two cards per row, 146 wide: even positions at x 10 and odd ones at x
                        ' 160.
                        Dim r As New Rectangle(10 + (i Mod 2) * 150, y, 146, 22)
                        ' cardhover holds the region id under the mouse, so the hovered card is
                        ' drawn in a brighter colour.
                        If cardhover = 5000 + i Then
                            DrawMod.DrawBlock(g, r.X, r.Y, r.Width, r.Height, 120, 100, 40, 255)
                        Else
                            DrawMod.DrawBlock(g, r.X, r.Y, r.Width, r.Height, 70, 65, 50, 255)
                        End If
                        DrawMod.DrawTextColouredMarc(g, d.ActionCardObj(d.HistoricalUnitObj(his).HandCard(i)).Title, game.MarcFont8, r.X + 4, r.Y + 4, Color.White)
                        ' The data is the position in the hand, not the card number; the card
                        ' itself is HandCard(i).
                        AddMouse(r, "Card", "Click to play this card.", 5000 + i, i)
                        ' y moves after each odd card and after the last one. With HandCardCounter
                        ' 2, cards 0 and 1 share a row (step at i = 1) and card 2 gets its own row
                        ' (step at i = 2).
                        If i Mod 2 = 1 Or i = d.HistoricalUnitObj(his).HandCardCounter Then y += 25
                    Next
                End If
                g.Dispose()
            End If
        End If

        ' Unit details.
        expand6id = Header(y, "UNIT", game.EditObj.Dc4_RightWindow_Expand6)
        If game.EditObj.Dc4_RightWindow_Expand6 And u > -1 Then
            g = Graphics.FromImage(OwnBitmap)
            Dim un As UnitClass = d.UnitObj(u)
            DrawMod.DrawTextColouredMarc(g, un.Name, game.MarcFont3, 14, y, Color.White)
            ' SFCount + 1 is shown as the number of sub-formations, so SFCount is read as a last
            ' index.
            If un.Regime > -1 Then DrawMod.DrawTextColouredMarc(g, d.RegimeObj(un.Regime).Name & ", " & (un.SFCount + 1) & " subformations", game.MarcFont4, 14, y + 20, game.MarcCol2)
            If un.HQ > -1 Then DrawMod.DrawTextColouredMarc(g, "HQ: " & d.UnitObj(un.HQ).Name, game.MarcFont4, 14, y + 38, game.MarcCol2)
            ' A fixed 58 covers the three text lines at offsets 0, 20 and 38, even when the regime
            ' or HQ line is skipped.
            y += 58
            g.Dispose()
        End If

        ' Hex details: the status icons of the hex.
        expand7id = Header(y, "HEX", game.EditObj.Dc4_RightWindow_Expand7)
        If game.EditObj.Dc4_RightWindow_Expand7 And Not IsNothing(hex) Then
            g = Graphics.FromImage(OwnBitmap)
            Dim iconX As Integer = 12
            Dim locnr, loctype As Integer
            Dim hidden As Boolean
            DrawHexOverlayIcons(g, game, iconX, y, 30, game.SelectX, game.SelectY, 0, locnr, loctype, hidden)
            ' The next header goes 32 pixels below the icon row's top.
            y += 32
            g.Dispose()
        End If
    End Sub

    ''' <summary>The delegation panel (sidebar mode 4): areas (501), objectives (701) and the area buttons.</summary>
    Private Sub DelegationPanel(ByVal y As Integer)
        ' Without a delegation yet, only what makes one is offered.
        Dim ss As SandStateClass = Nothing
        ' Before any delegation exists, sandAI is Nothing and ss stays Nothing. The area list and
        ' every button that needs ss or an area are then left out.
        If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then ss = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
        Dim area As SandAreaClass = Nothing
        ' Without ss, area stays Nothing as well; the objective and area-order buttons test it.
        If Not IsNothing(ss) Then area = ss.FindArea(game.delegateAreaSelected)
        Dim g As Graphics
        Dim i As Integer

        ' y is a ByVal copy here, so the sections stack on the local value only.
        expand11id = Header(y, "AREAS", game.EditObj.Dc4_RightWindow_Expand11)
        If game.EditObj.Dc4_RightWindow_Expand11 And Not IsNothing(ss) Then
            g = Graphics.FromImage(OwnBitmap)
            For i = 0 To ss.sandAreaCounter
                Dim a As SandAreaClass = ss.sandArea(i)
                DrawMod.DrawBlock(g, 10, y, 16, 16, a.red, a.green, a.blue, 255)
                ' The selected area is found by id, not by list position, and gets a yellow frame.
                If a.id = game.delegateAreaSelected Then DrawMod.DrawRectangle(g, 8, y - 2, 302, 20, 255, 255, 0, 255)
                DrawMod.DrawTextColouredMarc(g, a.name, game.MarcFont4, 32, y, Color.White)
                ' Region 501 carries the area's id, the same value delegateAreaSelected is
                ' compared against above.
                AddMouse(New Rectangle(8, y - 2, 302, 20), a.name, "Click to select this area.", 501, a.id)
                y += 21
            Next
            g.Dispose()
            StartFlow(y)
            ' ADD AREA is offered whenever the list is drawn. Remove, split and merge need a
            ' selected area.
            addArea = FlowButton("ADD AREA", "A new area with the selected hex as its objective.")
            If Not IsNothing(area) Then
                removeArea = FlowButton("REMOVE AREA", "Remove the selected area.")
                splitId = FlowButton("SPLIT", "Split the area by the selected HQ.")
                mergeId = FlowButton("MERGE", "Merge the area with the area of the HQ chain.")
            End If
            y = EndFlow()
        End If

        expand12id = Header(y, "OBJECTIVES", game.EditObj.Dc4_RightWindow_Expand12)
        If game.EditObj.Dc4_RightWindow_Expand12 And Not IsNothing(area) Then
            g = Graphics.FromImage(OwnBitmap)
            For i = 0 To area.objectiveCounter
                Dim o As Coordinate = area.objective(i)
                ' data1 = 1 marks a defensive-line objective, shown as "(line)". Region 701
                ' carries the objective's index in the area.
                DrawMod.DrawTextColouredMarc(g, "Objective " & o.x & "," & o.y & If(o.data1 = 1, " (line)", ""), game.MarcFont4, 14, y, Color.White)
                AddMouse(New Rectangle(10, y - 2, 300, 20), "Objective", "Click to go to this objective.", 701, i)
                y += 21
            Next
            g.Dispose()
            StartFlow(y)
            addObjective = FlowButton("ADD OBJ.", "Add the selected hex as an objective.")
            addDefLine = FlowButton("ADD LINE", "Add the selected hex as a defensive-line objective.")
            removeObjective = FlowButton("REMOVE OBJ.", "Remove the selected hex from the objectives.")
            y = EndFlow()
        End If

        expand13id = Header(y, "AREA ORDERS", game.EditObj.Dc4_RightWindow_Expand13)
        ' This section does not need ss. HIGHER HQ and both AUTO buttons are always offered, so a
        ' first delegation can be made from here.
        If game.EditObj.Dc4_RightWindow_Expand13 Then
            StartFlow(y)
            If Not IsNothing(area) Then
                stance = FlowButton("STANCE " & area.stance, "Change the area's stance.")
                prio = FlowButton("PRIO " & area.priority, "Change the area's priority.")
                For i = 1 To 3
                    ' Choose is 1-based, so i = 1, 2, 3 gives fixed priorities 50, 100 and 200,
                    ' stored in orderFlag(41) to orderFlag(43).
                    orderFlag(40 + i) = FlowButton("PRIO " & Choose(i, 50, 100, 200), "Set the area's priority.")
                Next
                addHq = FlowButton("ADD HQ", "Add the selected HQ and its chain to the area.")
                removeHq = FlowButton("REMOVE HQ", "Take the selected HQ out of the area.")
                unitAdd = FlowButton("ADD UNIT", "Add the selected unit to the area.")
                unitRemove = FlowButton("REMOVE UNIT", "Take the selected unit out of the area.")
            End If
            higherHq = FlowButton("HIGHER HQ " & game.delegateHigherHQ, "Include higher HQs in the delegation.")
            If Not IsNothing(ss) Then
                paint1 = FlowButton("PAINT OFF", "Right clicks on the map do not paint.")
                paint2 = FlowButton("PAINT 1", "A right click paints one hex.")
                paint3 = FlowButton("PAINT 7", "A right click paints a hex and its ring.")
                paint4 = FlowButton("PAINT 19", "A right click paints two rings.")
            End If
            delegateAuto = FlowButton("AUTO", "Set up all areas by themselves.")
            delegateAutoPartial = FlowButton("AUTO PART", "Set up areas for the selected unit.")
            If Not IsNothing(ss) Then
                reDel = FlowButton("RE-DELEGATE", "Set up the areas again.")
                clear = FlowButton("CLEAR", "Clear the delegation.")
                run = FlowButton("RUN", "Carry out the delegation.")
            End If
            ' Nothing follows in this panel, so the y that EndFlow returns is not needed.
            EndFlow()
        End If
    End Sub

    ''' <summary>A section header button ("+" closed, "-" open) at y; y moves below it.</summary>
    Private Function Header(ByRef y As Integer, ByVal title As String, ByVal open As Boolean) As Integer
        ' Open sections read "- title" and closed ones "+ title". Every header is a button 300
        ' wide at x 10, drawn 4 below y.
        Dim id As Integer = AddButton(If(open, "- ", "+ ") & title, "Click to open or close this section.", 10, y + 4, 300)
        ' 30 leaves room for the 22-pixel button and a small gap before the content.
        y += 30
        Return id
    End Function

    Private Function AddButton(ByVal text As String, ByVal tip As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer) As Integer
        ' Every button in the panel is 22 high and uses the same font. The returned id comes from
        ' AddSubPart and is what the stored id fields hold.
        Return AddSubPart(New TextButtonPartClass(text, width, tip, OwnBitmap, x, y, False, False, 22, 12, game.MarcFont8b, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x, y, width, 22, 1)
    End Function

    Private Sub StartFlow(ByVal y As Integer)
        ' Must be called before FlowButton. bx and by are fields shared by StartFlow, FlowButton
        ' and EndFlow, so only one flow can be open at a time.
        bx = 10
        by = y
    End Sub

    Private Function FlowButton(ByVal text As String, ByVal tip As String) As Integer
        ' Buttons are 98 wide on a 101 pitch, at x 10, 111 and 212.
        Dim id As Integer = AddButton(text, tip, bx, by, 98)
        bx += 101
        ' After the third button bx is 313, which is over 220, so the row wraps: bx goes back to
        ' 10 and by moves 25. After two buttons bx is 212 and the third still fits.
        If bx > 220 Then
            bx = 10
            by += 25
        End If
        Return id
    End Function

    ''' <summary>Ends a button flow and returns the y below it.</summary>
    Private Function EndFlow() As Integer
        ' A partly filled row (bx > 10) still needs its 25. A full row has already moved by in
        ' FlowButton, and an empty flow returns by + 4 directly. With four buttons, the wrap after
        ' the third plus this step gives two rows.
        If bx > 10 Then by += 25
        Return by + 4
    End Function

    ''' <summary>One standing-order row: a label and buttons 1..n whose ids go into ids(1..n); the
    ''' button whose value equals current is framed. Returns the y below the row.</summary>
    Private Function OrderRow(ByVal y As Integer, ByVal label As String, ByRef ids() As Integer, ByVal texts() As String, ByVal values() As Integer, ByVal current As Integer) As Integer
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawTextColouredMarc(g, label, game.MarcFont4, 12, y + 3, Color.White)
        ' texts and values are 0-based but ids is filled from 1, so ids needs at least
        ' texts.Length + 1 slots.
        For i As Integer = 0 To texts.GetUpperBound(0)
            ' Buttons are 35 wide on a 38 pitch starting at x 84. Six buttons end at 84 + 5*38 +
            ' 35 = 309.
            Dim x As Integer = 84 + i * 38
            ' The frame is 39 by 25 and starts 2 pixels left of and above its button, so it
            ' surrounds the button with a 2-pixel line.
            If values(i) = current Then DrawMod.DrawRectangle(g, x - 2, y - 2, 39, 25, 255, 220, 0, 255, 2)
            ids(i + 1) = AddButton(texts(i), label & " " & texts(i), x, y, 35)
        Next
        g.Dispose()
        ' Rows are 27 apart: a 22-pixel button plus the frame's margins.
        Return y + 27
    End Function
End Class
