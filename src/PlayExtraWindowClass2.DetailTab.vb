' Draws the selected unit's detail panel: a framed background, a row of up to four tabs, and a
' body whose contents depend on game.EditObj.SetSubViewMode. Each tab label is centred on a
' 182-pixel tab image and registers a mouse region with codes 101 to 104, so the tab row changes
' with the same mode value that selects the body. The body is built only when the unit's regime is
' allied or the current turn's own, or when fog of war is off. Basic detail (mode 0) paints its
' list bitmaps straight into g. Replacement and item modes (1 to 3) register scrolling lists
' through AddSubPart and keep their ids in the rlistid, rlist2id and rlist4id fields.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Paints onto g but also appends mouse regions and sub-parts to the window, so it expects a
    ''' fresh window state on each call; otherwise regions would pile up. The 1280-layout variant
    ''' replaces it entirely when its rule and click mode are both on.
    ''' </summary>
    Public Sub DetailTab(ByVal g As Drawing.Graphics)
        ' Both conditions must hold: a positive RuleVar(701) and left/right click mode. Exit Sub
        ' then skips every tab, region and list below, so DetailTab1280 must do all of that work
        ' itself.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            DetailTab1280(g)
            Exit Sub
        End If

        ' u indexes game.Data.UnitObj for the whole method. It is read again before the body, with
        ' the same value.
        Dim u As Integer = game.EditObj.UnitSelected
        ' el and el2 are shared loop counters reused by several independent loops below. pr walks
        ' peoples in the replacement modes and string-list rows in item mode.
        Dim el As Integer
        Dim el2 As Integer
        Dim pr As Integer
        ' pnt holds an index into game.Data.SFObj taken from the unit's SFList. s is reused as the
        ' display text of each list row.
        Dim pnt As Integer
        Dim s As String


        'Draw background display
        Dim OffSet As Integer = 0
        ' EmpireStyle adds 128 pixels to the background width and, further down, to the item
        ' list's width, so both widen together.
        If game.EmpireStyle = True Then OffSet = 128
        ' Centres a 1024-wide layout in the window, then moves 440 pixels right. With W = 1280
        ' this gives (1280-1024)/2 = 128, plus 440 = 568. CInt rounds an odd half-difference such
        ' as 0.5 to even.
        Dim x2 As Integer = CInt((W - 1024) / 2)
        x2 += 440
        ' The gradient block is 175 high but the frame is 174 high, both starting at y 35 and both
        ' widened by OffSet.
        DrawMod.DrawBlockGradient2(g, x2, 35, 580 + OffSet, 175, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x2, 35, 580 + OffSet, 174, -1, -1)

        ' Tab slots sit at x2+20, +170, +340 and +510, each 182 wide, so neighbours overlap by 12
        ' pixels. In every mode the tab for the current mode is drawn last with DrawSimple, which
        ' puts it on top of the overlaps. The other tabs go through DrawMod.Draw with the -0.1
        ' arguments. Here mode 3 (items) is current, so ITEMS comes last.
        If game.EditObj.SetSubViewMode = 3 Then
            Dim tabbmp As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)

            DrawMod.Draw(g, tabbmp, x2 + 20, 11, -0.1, -0.1, -0.1, 1)

            Dim txt As String = "BASIC DETAIL"
            Dim siz As Drawing.SizeF
            siz = g.MeasureString(txt, game.BradatroFont16)
            ' 91 is half the 182-pixel tab width, so the text is centred on the tab. A label
            ' measuring 100 pixels starts at x2+20+91-50 = x2+61.
            Dim X As Integer = CInt(x2 + 20 + 91 - siz.Width / 2)
            Dim Y As Integer = 11
            DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
            ' Region code 101 belongs to the basic-detail tab. The later branches reuse the same
            ' rectangle and code, so a click maps to the same action whichever mode is showing.
            Me.AddMouse(New Rectangle(x2 + 20, Y, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' A positive RuleVar(337) enables the replacement tabs. Without it only BASIC DETAIL
            ' and possibly ITEMS appear.
            If game.Data.RuleVar(337) > 0 Then
                tabbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp, x2 + 20 + 170, 11, -0.1, -0.1, -0.1, 1)

                txt = "REPL RECEIVED"
                siz = g.MeasureString(txt, game.BradatroFont16)
                X = CInt(x2 + 20 + 170 + 91 - siz.Width / 2)
                Y = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 170, Y, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' The sent-out tab needs an HQ. With RuleVar(887) = 0 any HQ qualifies. With 887 =
                ' 1 the HQ must also have no superior (HQ = -1). For any other value of 887 the
                ' tab is never shown.
                If (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(u).HQ = -1) Then
                    tabbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tabbmp, x2 + 20 + 340, 11, -0.1, -0.1, -0.1, 1)

                    txt = "REPL SENT OUT"
                    siz = g.MeasureString(txt, game.BradatroFont16)
                    X = CInt(x2 + 20 + 340 + 91 - siz.Width / 2)
                    Y = 11
                    DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                    Me.AddMouse(New Rectangle(x2 + 20 + 340, Y, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If
            End If

            ' A positive RuleVar(403) enables the items tab in every mode. The same check controls
            ' whether the mode-3 body has a tab to reach it.
            If game.Data.RuleVar(403) > 0 Then
                tabbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.DrawSimple(g, tabbmp, x2 + 20 + 510, 11)

                txt = "ITEMS"
                siz = g.MeasureString(txt, game.BradatroFont16)
                X = CInt(x2 + 20 + 510 + 91 - siz.Width / 2)
                Y = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 510, Y, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If



        ElseIf game.EditObj.SetSubViewMode = 2 Then

            ' Mode 2 (replacements sent out): items, basic and received are drawn shaded first.
            ' Sent out is drawn last, further down, so it sits over the received tab's 12-pixel
            ' overlap.
            If game.Data.RuleVar(403) > 0 Then
                Dim tabbmp As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp, x2 + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                Dim txt As String = "ITEMS"
                Dim siz As Drawing.SizeF
                siz = g.MeasureString(txt, game.BradatroFont16)
                Dim X As Integer = CInt(x2 + 20 + 510 + 91 - siz.Width / 2)
                Dim Y As Integer = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 510, Y, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            ' This tabbmp2 variable is separate from the tabbmp declared inside the If above. VB
            ' block scoping lets both names exist in this branch.
            Dim tabbmp2 As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            DrawMod.Draw(g, tabbmp2, x2 + 20, 11, -0.1, -0.1, -0.1, 1)

            Dim txt2 As String = "BASIC DETAIL"
            Dim siz2 As Drawing.SizeF
            siz2 = g.MeasureString(txt2, game.BradatroFont16)
            Dim Xt2 As Integer = CInt(x2 + 20 + 91 - siz2.Width / 2)
            Dim Y2 As Integer = 11
            DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
            Me.AddMouse(New Rectangle(x2 + 20, Y2, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' The received tab uses the same RuleVar(337) gate as in mode 3. The HQ test inside it
            ' decides whether the current sent-out tab can appear at all.
            If game.Data.RuleVar(337) > 0 Then
                tabbmp2 = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp2, x2 + 20 + 170, 11, -0.1, -0.1, -0.1, 1)

                txt2 = "REPL RECEIVED"
                siz2 = g.MeasureString(txt2, game.BradatroFont16)
                Xt2 = CInt(x2 + 20 + 170 + 91 - siz2.Width / 2)
                Y2 = 11
                DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 170, Y2, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' If this test fails while mode 2 is current, no tab is highlighted, because the
                ' sent-out tab is the only one drawn with DrawSimple in this branch.
                If (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(u).HQ = -1) Then
                    tabbmp2 = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    ' DrawSimple marks this as the current tab, and being drawn last keeps its
                    ' edges above the received tab.
                    DrawMod.DrawSimple(g, tabbmp2, x2 + 20 + 340, 11)

                    txt2 = "REPL SENT OUT"
                    siz2 = g.MeasureString(txt2, game.BradatroFont16)
                    Xt2 = CInt(x2 + 20 + 340 + 91 - siz2.Width / 2)
                    Y2 = 11
                    DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
                    Me.AddMouse(New Rectangle(x2 + 20 + 340, Y2, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If
            End If


        ElseIf game.EditObj.SetSubViewMode = 1 Then

            ' Mode 1 (replacements received): items and basic come first, then sent out, and
            ' received is drawn last so it covers both of its overlapping neighbours.
            If game.Data.RuleVar(403) > 0 Then
                Dim tabbmp As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp, x2 + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                Dim txt As String = "ITEMS"
                Dim siz As Drawing.SizeF
                siz = g.MeasureString(txt, game.BradatroFont16)
                Dim X As Integer = CInt(x2 + 20 + 510 + 91 - siz.Width / 2)
                Dim Y As Integer = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 510, Y, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            Dim tabbmp2 As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            DrawMod.Draw(g, tabbmp2, x2 + 20, 11, -0.1, -0.1, -0.1, 1)

            Dim txt2 As String = "BASIC DETAIL"
            Dim siz2 As Drawing.SizeF
            siz2 = g.MeasureString(txt2, game.BradatroFont16)
            Dim Xt2 As Integer = CInt(x2 + 20 + 91 - siz2.Width / 2)
            Dim Y2 As Integer = 11
            DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
            Me.AddMouse(New Rectangle(x2 + 20, Y2, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then
                ' Sent out is drawn here, before received, so the current received tab painted
                ' afterwards overlaps it and not the reverse.
                If (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(u).HQ = -1) Then
                    tabbmp2 = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tabbmp2, x2 + 20 + 340, 11, -0.1, -0.1, -0.1, 1)

                    txt2 = "REPL SENT OUT"
                    siz2 = g.MeasureString(txt2, game.BradatroFont16)
                    Xt2 = CInt(x2 + 20 + 340 + 91 - siz2.Width / 2)
                    Y2 = 11
                    DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
                    Me.AddMouse(New Rectangle(x2 + 20 + 340, Y2, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

                ' The current tab, unshaded via DrawSimple.
                tabbmp2 = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.DrawSimple(g, tabbmp2, x2 + 20 + 170, 11)

                txt2 = "REPL RECEIVED"
                siz2 = g.MeasureString(txt2, game.BradatroFont16)
                Xt2 = CInt(x2 + 20 + 170 + 91 - siz2.Width / 2)
                Y2 = 11
                DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 170, Y2, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If

        ElseIf game.EditObj.SetSubViewMode = 0 Then

            ' Mode 0 (basic detail): items, sent out and received are drawn shaded first. BASIC
            ' DETAIL comes last at the far left so it overlaps the received tab. If SetSubViewMode
            ' is outside 0 to 3, no tab is drawn at all.
            If game.Data.RuleVar(403) > 0 Then
                Dim tabbmp As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp, x2 + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                Dim txt As String = "ITEMS"
                Dim siz As Drawing.SizeF
                siz = g.MeasureString(txt, game.BradatroFont16)
                Dim X As Integer = CInt(x2 + 20 + 510 + 91 - siz.Width / 2)
                Dim Y As Integer = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 510, Y, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            If game.Data.RuleVar(337) > 0 Then
                ' Same HQ and RuleVar(887) test as the other branches, repeated because each
                ' branch draws its tabs in its own order.
                If (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(u).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(u).HQ = -1) Then
                    Dim tabbmp2 As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tabbmp2, x2 + 20 + 340, 11, -0.1, -0.1, -0.1, 1)

                    Dim txt2 As String = "REPL SENT OUT"
                    Dim siz2 As Drawing.SizeF
                    siz2 = g.MeasureString(txt2, game.BradatroFont16)
                    Dim Xt2 As Integer = CInt(x2 + 20 + 340 + 91 - siz2.Width / 2)
                    Dim Y2 As Integer = 11
                    DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont16, Xt2, Y2 + 4, Drawing.Color.White, False)
                    Me.AddMouse(New Rectangle(x2 + 20 + 340, Y2, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

                ' Received is drawn after sent out here too, so among the shaded tabs the left one
                ' lies on top.
                Dim tabbmp As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tabbmp, x2 + 20 + 170, 11, -0.1, -0.1, -0.1, 1)

                Dim txt As String = "REPL RECEIVED"
                Dim siz As Drawing.SizeF
                siz = g.MeasureString(txt, game.BradatroFont16)
                Dim X As Integer = CInt(x2 + 20 + 170 + 91 - siz.Width / 2)
                Dim Y As Integer = 11
                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, X, Y + 4, Drawing.Color.White, False)
                Me.AddMouse(New Rectangle(x2 + 20 + 170, Y, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If
            ' The current tab, painted last with DrawSimple.
            Dim tabbmp3 As Drawing.Bitmap = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            DrawMod.DrawSimple(g, tabbmp3, x2 + 20, 11)

            Dim txt3 As String = "BASIC DETAIL"
            Dim siz3 As Drawing.SizeF
            siz3 = g.MeasureString(txt3, game.BradatroFont16)
            Dim Xt3 As Integer = CInt(x2 + 20 + 91 - siz3.Width / 2)
            Dim Y3 As Integer = 11
            DrawMod.DrawTextColouredBradatro(g, txt3, game.BradatroFont16, Xt3, Y3 + 4, Drawing.Color.White, False)
            Me.AddMouse(New Rectangle(x2 + 20, Y3, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)


        End If


        'Obtain recon data
        u = game.EditObj.UnitSelected
        ' Recon defaults to 3 for units of the regime whose turn it is, before the first round
        ' (Round = 0), or with fog of war off. In every other case it comes from GetReconMinusHide
        ' for the current turn's regime.
        Dim reconobj As Coordinate
        If game.Data.UnitObj(u).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            reconobj.x = 3
        Else
            reconobj = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False)
        End If

        ' The body content uses a 16-pixel inset. The tabs and background above were placed with
        ' the value before this shift.
        x2 += 16

        ' The body is shown for the viewer's own or allied units. With fog of war off it is shown
        ' for every unit. Otherwise only the background and tabs appear.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(u).Regime, game.Data.Turn, False) Or game.Data.FOWOn = False Then
            If game.EditObj.SetSubViewMode = 0 Then 'basic detail
                'Draw one listbox
                Dim listobj As New ListClass
                Dim subobj As SubPartClass

                ' Defaults to 10, meaning a full 100 AP of attacking. It is lowered below when the
                ' unit has less AP.
                Dim rounds100ap As Integer = 10
                ' A positive RuleVar(434) selects the compact supply layout, with stock/capacity
                ' pairs and combat modifiers. Otherwise the stockpile layout in the Else branch is
                ' used.
                If game.Data.RuleVar(434) > 0 Then
                    If game.Data.UnitObj(u).IsHQ = True Then
                        Dim sup As Integer = game.HandyFunctionsObj.GetRealHQSupplyPts(u)
                        s = Trim(Str(sup))
                    Else
                        s = Trim(Str(game.Data.UnitObj(u).Supply))
                    End If
                    s = Trim(Str(game.Data.UnitObj(u).Supply))
                    ' Capacity comes from UnitSupplyStore with -1 as the second argument and is
                    ' shown after the stock, for example "120/300".
                    Dim stemp As String = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(u, -1)))
                    listobj.add("Supply Stock", -1, s & "/" & stemp, "", "", "", -1, Nothing, -1)
                    If game.Data.UnitObj(u).IsHQ = False Then
                        ' Rounds = Supply / per-round use, rounded to one decimal and capped at
                        ' 99. Supply 250 with use 30 gives 8.333, shown as "8.3". A use of zero or
                        ' less skips the division and shows ">99".
                        If game.HandyFunctionsObj.UnitSupplyUse(u, False, -1) > 0 Then
                            Dim rounds As Single = game.Data.UnitObj(u).Supply / game.HandyFunctionsObj.UnitSupplyUse(u, False, -1)
                            rounds = Math.Round(rounds, 1)
                            If rounds > 99 Then rounds = 99
                            ' Str puts a leading space before non-negative numbers. Trim removes
                            ' it, here and in every other row built with Trim(Str(...)).
                            s = Trim(Str(rounds))
                        Else
                            s = ">99"
                        End If
                        listobj.add("Rounds of Upkeep", -1, s, "", "", "", -1, Nothing, -1)
                    End If
                    ' Both supply counters are shown as one "received/requested" pair, such as
                    ' "40/60".
                    s = Trim(Str(game.Data.UnitObj(u).SupplyIn)) & "/" & Trim(Str(game.Data.UnitObj(u).SupplyInReq))
                    listobj.add("Supply In/Req", -1, s, "", "", "", -1, Nothing, -1)
                    If game.Data.UnitObj(u).IsHQ = True Then
                        s = Trim(Str(game.Data.UnitObj(u).SupplyOut)) & "/" & Trim(Str(game.Data.UnitObj(u).SupplyReq))
                        listobj.add("Supply Out/Req", -1, s, "", "", "", -1, Nothing, -1)
                    End If
                    ' Fuel rows need the fuel rule and a positive maximum fuel reserve, so units
                    ' that cannot hold fuel get no fuel rows.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(u) > 0 Then
                            s = Trim(Str(game.Data.UnitObj(u).Fuel))
                            stemp = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(u)))
                            listobj.add("Fuel Stock", -1, s & "/" & stemp, "", "", "", -1, Nothing, -1)
                            s = Trim(Str(game.Data.UnitObj(u).FuelReceived)) & "/" & Trim(Str(game.Data.UnitObj(u).FuelRequested))
                            listobj.add("Fuel In/Req", -1, s, "", "", "", -1, Nothing, -1)
                        End If
                    End If
                    ' RuleVar(462) adds the amounts that reached the unit from a supply base, for
                    ' supply and for fuel.
                    If game.Data.RuleVar(462) > 0 Then
                        s = Trim(Str(game.Data.UnitObj(u).supplyBaseSupplyIn))
                        listobj.add("SupBase Supply", -1, s, "", "", "", -1, Nothing, -1)
                        s = Trim(Str(game.Data.UnitObj(u).supplyBaseFuelIn))
                        listobj.add("SupBase Fuel", -1, s, "", "", "", -1, Nothing, -1)
                    End If
                    ' Non-HQ units get a simulated 100 AP attack. The loop totals what every
                    ' subformation would spend attacking and defending, and what it can carry.
                    If game.Data.UnitObj(u).IsHQ = False Then
                        'Simulated battle attack
                        Dim totsupply, totfuel As Integer
                        Dim totsupply2, totfuel2 As Integer
                        Dim totdefsupply, totdeffuel As Integer
                        Dim totcarrysupply, totcarryfuel As Integer
                        rounds100ap = 10

                        ' Below 100 AP the number of tenths of an attack is floor(AP/10), with a
                        ' minimum of 1. AP 45 gives 4, AP 5 gives 0 and is raised to 1, and AP 100
                        ' or more keeps 10.
                        Dim ap As Integer = game.HandyFunctionsObj.GetLowestAp(u, False)
                        If ap < 100 Then
                            rounds100ap = CInt(Math.Floor(ap / 10))
                            If rounds100ap < 1 Then rounds100ap = 1
                        End If

                        ' Each entry of SFList points into SFObj. Costs come from that
                        ' subformation's SFTypeObj entry and are multiplied by its Qty. totsupply2
                        ' and totfuel2 are the full 100 AP amounts, while totsupply and totfuel
                        ' are scaled by rounds100ap/10.
                        For el = 0 To game.Data.UnitObj(u).SFCount
                            pnt = game.Data.UnitObj(u).SFList(el)
                            totsupply += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).SupplyForAttack * rounds100ap / 10 * game.Data.SFObj(pnt).Qty
                            totfuel += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).FuelForAttack * rounds100ap * game.Data.SFObj(pnt).Qty
                            ' Defensive costs use fixed factors: 2 for supply and 10 for fuel, per
                            ' unit of Qty. For example, SupplyForAttackDef 3 with Qty 5 adds 30.
                            totdefsupply += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).SupplyForAttackDef * 2 * game.Data.SFObj(pnt).Qty
                            totdeffuel += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).FuelForAttackDef * 10 * game.Data.SFObj(pnt).Qty
                            totsupply2 += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).SupplyForAttack * 1 * game.Data.SFObj(pnt).Qty
                            totfuel2 += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).FuelForAttack * 10 * game.Data.SFObj(pnt).Qty
                            totcarrysupply += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).SupplyCarry * game.Data.SFObj(pnt).Qty
                            totcarryfuel += game.Data.SFTypeObj(game.Data.SFObj(pnt).Type).FuelCarry * game.Data.SFObj(pnt).Qty
                        Next el

                        Dim supplymod As Integer = 100
                        If totsupply2 > 0 Then
                            supplymod = CInt(100 * Math.Min(1, game.Data.UnitObj(u).Supply / totsupply2))
                        Else
                            totsupply2 = 100
                        End If
                        If game.Data.RuleVar(435) > 0 Then
                            If totfuel2 > 0 Then
                                supplymod = CInt(supplymod * CInt(100 * Math.Min(1, game.Data.UnitObj(u).Fuel / totfuel2)) / 100)
                            End If
                        End If
                        'Attack mod
                        supplymod = game.HandyFunctionsObj.GetAverageOffensiveMod(u, -1, False)
                        ' The displayed attack modifier is GetAverageOffensiveMod for the unit
                        ' with -1 and False, shown as a whole percent such as "85%".
                        s = supplymod.ToString & "%"
                        listobj.add("100 AP Att. Mod", -1, s, "", "", "", -1, Nothing, -1)
                        'Defensive mod
                        If totdefsupply > 0 Then
                            supplymod = CInt(67 * Math.Min(1, game.Data.UnitObj(u).Supply / totdefsupply)) + 33
                        Else
                            supplymod = 100
                        End If
                        If game.Data.RuleVar(435) > 0 Then
                            If totdeffuel > 0 Then
                                supplymod = CInt(supplymod * CInt(100 * Math.Min(1, game.Data.UnitObj(u).Fuel / totdeffuel)) / 100)
                            End If
                        End If
                        'Defensive mod
                        supplymod = game.HandyFunctionsObj.GetAverageDefensiveMod(u)
                        ' The displayed defence modifier is GetAverageDefensiveMod for the unit,
                        ' shown as a whole percent.
                        s = supplymod.ToString & "%"
                        listobj.add("100 AP Def. Mod", -1, s, "", "", "", -1, Nothing, -1)
                    End If

                    ' The list object is built only to produce a bitmap. Paint is called on it
                    ' below and the image is copied to x2, 59. It is never registered with
                    ' AddSubPart, so it adds no interactive region.
                    subobj = New ListSubPartClass(listobj, 8, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x2, 59, True, Nothing, 16, False, False)
                Else
                    If game.Data.UnitObj(u).IsHQ = True Then
                        Dim sup As Integer = game.HandyFunctionsObj.GetRealHQSupplyPts(u)
                        s = Trim(Str(sup))
                    Else
                        s = Trim(Str(game.Data.UnitObj(u).Supply))
                    End If
                    s = Trim(Str(game.Data.UnitObj(u).Supply))
                    ' In this layout Supply Stock is a single number, without the capacity pair.
                    listobj.add("Supply Stock", -1, s, "", "", "", -1, Nothing, -1)
                    If game.Data.UnitObj(u).IsHQ = False Then
                        If game.HandyFunctionsObj.UnitSupplyUse(u, False, -1) > 0 Then
                            Dim rounds As Single = game.Data.UnitObj(u).Supply / game.HandyFunctionsObj.UnitSupplyUse(u, False, -1)
                            rounds = Math.Round(rounds, 1)
                            If rounds > 99 Then rounds = 99
                            s = Trim(Str(rounds))
                        Else
                            s = ">99"
                        End If
                        ' Same formula and 99 cap as Rounds of Upkeep above, under a different
                        ' label.
                        listobj.add("Rounds of Stock", -1, s, "", "", "", -1, Nothing, -1)
                    End If
                    ' The use-per-round test guards the division. With current 47.5, maximum 100
                    ' and use 10 the row reads "47/100 (4)", because Int truncates both 47.5 and
                    ' 4.75.
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(u) > 0 Then
                        s = Trim(Str(Int(game.Data.UnitObj(u).StockpileCurrent))) & "/" & game.HandyFunctionsObj.GetMaxStockpile(u).ToString
                        s += " ("
                        s += Trim(Str(Int(game.Data.UnitObj(u).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(u))))
                        s += ")"
                        listobj.add("Stockpile", -1, s, "", "", "", -1, Nothing, -1)
                    End If
                    ' This layout lists request, receipt and loss as separate rows instead of
                    ' pairs.
                    s = Trim(Str(game.Data.UnitObj(u).SupplyInReq))
                    listobj.add("Supply In Req", -1, s, "", "", "", -1, Nothing, -1)
                    s = Trim(Str(game.Data.UnitObj(u).SupplyIn))
                    listobj.add("Supply In", -1, s, "", "", "", -1, Nothing, -1)
                    s = Trim(Str(game.Data.UnitObj(u).SupplyLost))
                    listobj.add("Supply Lost", -1, s, "", "", "", -1, Nothing, -1)

                    ' Only HQs show outgoing supply, the amount requested from them and the amount
                    ' they sent.
                    If game.Data.UnitObj(u).IsHQ = True Then
                        s = Trim(Str(game.Data.UnitObj(u).SupplyReq))
                        listobj.add("Supply Out Req", -1, s, "", "", "", -1, Nothing, -1)
                        s = Trim(Str(game.Data.UnitObj(u).SupplyOut))
                        listobj.add("Supply Out", -1, s, "", "", "", -1, Nothing, -1)
                    End If

                    ' Fuel rows appear only when the fuel rule is on and the unit has a positive
                    ' maximum fuel reserve.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(u) > 0 Then
                            s = Trim(Str(game.Data.UnitObj(u).Fuel))
                            listobj.add("Fuel Stock", -1, s, "", "", "", -1, Nothing, -1)
                            s = Trim(Str(game.Data.UnitObj(u).FuelRequested))
                            listobj.add("Fuel In Req", -1, s, "", "", "", -1, Nothing, -1)
                            s = Trim(Str(game.Data.UnitObj(u).FuelReceived))
                            listobj.add("Fuel In", -1, s, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    ' Seven visible rows here against eight in the compact layout. The position
                    ' and column width are the same, so either list fills the same slot.
                    subobj = New ListSubPartClass(listobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x2, 59, True, Nothing, 16, False, False)
                End If

                ' Section headers sit at y 41, and their lists start at y 59 beneath them.
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, x2 + 7, 41, Drawing.Color.White, False)
                Dim bmp As Drawing.Bitmap = subobj.Paint()
                DrawMod.DrawSimple(g, bmp, x2, 59)

                'Draw one listbox
                listobj = New ListClass

                ' The second column of lists starts 175 pixels to the right and holds general
                ' strength figures.
                s = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)))
                listobj.add("Power points", -1, s, "", "", "", -1, Nothing, -1)
                ' Weight shown is the non-sea weight (called with True) plus any excess weight.
                s = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(u, True) + game.HandyFunctionsObj.GetUnitExcessWeight(u)))
                listobj.add("Weight", -1, s, "", "", "", -1, Nothing, -1)
                s = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(u)))
                listobj.add("Stack points", -1, s, "", "", "", -1, Nothing, -1)
                If game.Data.UnitObj(u).IsHQ = False Then
                    ' HQ power is the percentage used to scale both staff modifiers below.
                    s = Trim(Str(game.HandyFunctionsObj.Gethqpow(u, False))) & "%"
                    listobj.add("HQ Power", -1, s, "", "", "", -1, Nothing, -1)

                    ' p is the superior HQ of the selected unit. n and pf come from the same
                    ' GetStaffPercent call with True, and m and mf from the call with False. Each
                    ' is capped at 100 before scaling.
                    Dim p As Integer = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                    Dim n As Integer = game.HandyFunctionsObj.GetStaffPercent(p, True, 0, 0)
                    Dim pf As Integer = game.HandyFunctionsObj.GetStaffPercent(p, True, 0, 0)
                    Dim m As Integer = game.HandyFunctionsObj.GetStaffPercent(p, False, 0, 0)
                    Dim mf As Integer = game.HandyFunctionsObj.GetStaffPercent(p, False, 0, 0)
                    If n > 100 Then n = 100
                    If pf > 100 Then pf = 100
                    If m > 100 Then m = 100
                    If mf > 100 Then mf = 100

                    ' Combat mod = capped percent × GetStaffCombatMod(p) × HQ power / 100, plus m
                    ' × RuleVar(140) × HQ power / 100. With n 80, mod 1, power 50 this gives 40.
                    ' With m 60 and RuleVar(140) 0.2 it adds 6, for 46; the sum is rounded back to
                    ' Integer on assignment.
                    n = CInt(n * game.HandyFunctionsObj.GetStaffCombatMod(p) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))
                    n += m * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    ' Morale mod follows the same pattern using GetStaffMoraleMod(p) and
                    ' RuleVar(141).
                    pf = CInt(pf * game.HandyFunctionsObj.GetStaffMoraleMod(p) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))
                    pf += mf * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)

                    s = Trim(Str(n)) & "%"
                    listobj.add("HQ Combat mod", -1, s, "", "", "", -1, Nothing, -1)
                    s = Trim(Str(pf)) & "%"
                    listobj.add("HQ Morale mod", -1, s, "", "", "", -1, Nothing, -1)
                End If
                ' Only units linked to a historical unit (Historical > -1) show its StartSize.
                If game.Data.UnitObj(u).Historical > -1 Then
                    s = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).StartSize))
                    listobj.add("Div Subunits", -1, s, "", "", "", -1, Nothing, -1)
                End If

                ' Naval carry rows appear only when the unit has a navy subformation. Used carry
                ' is the total from the False call minus the figure from the True call.
                If game.HandyFunctionsObj.HasUnitNavySF(u) Then
                    s = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(u, 1, False)))
                    listobj.add("Nav.carry", -1, s, "", "", "", -1, Nothing, -1)
                    s = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(u, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(u, 1, True)))
                    listobj.add("Nav.carry used ", -1, s, "", "", "", -1, Nothing, -1)
                End If

                ' HQs show both staff points required and staff points held, so the two can be
                ' compared.
                If game.Data.UnitObj(u).IsHQ = True Then
                    s = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(u)))
                    listobj.add("Staff pts needed", -1, s, "", "", "", -1, Nothing, -1)
                    s = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(u)))
                    listobj.add("Staff points", -1, s, "", "", "", -1, Nothing, -1)
                End If

                ' This list starts at x2+175, with its header drawn 7 pixels further in at the
                ' same y 41 as the first list.
                subobj = New ListSubPartClass(listobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x2 + 175, 59, True, Nothing, 16, False, False)
                DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, x2 + 7 + 175, 41, Drawing.Color.White, False)
                bmp = subobj.Paint()
                DrawMod.DrawSimple(g, bmp, x2 + 175, 59)


                'Draw one listbox
                listobj = New ListClass

                ' The regime name is read through the unit's Regime index, and the people name
                ' through GetUnitPeople. Both go in a single-row list at x2+350.
                s = game.Data.RegimeObj(game.Data.UnitObj(u).Regime).Name
                listobj.add("Regime", -1, s, "", "", "", -1, Nothing, -1)
                s = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(u)).Name
                listobj.add("People", -1, s, "", "", "", -1, Nothing, -1)

                subobj = New ListSubPartClass(listobj, 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, x2 + 350, 59, True, Nothing, 16, False, False)
                DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, x2 + 7 + 350, 41, Drawing.Color.White, False)
                bmp = subobj.Paint()
                DrawMod.DrawSimple(g, bmp, x2 + 350, 59)

                'Draw one listbox
                listobj = New ListClass

                ' Weight and carry capacity are totalled per MoveType of each subformation type.
                ' The arrays cover move types 0 to 99, so any larger MoveType would fall outside
                ' them.
                Dim moveweight(99), movecarry(99) As Integer
                Dim sftype As Integer
                Dim mcount As Integer = 0
                listobj.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)
                For el = 0 To game.Data.UnitObj(u).SFCount
                    pnt = game.Data.UnitObj(u).SFList(el)
                    sftype = game.Data.SFObj(pnt).Type
                    ' Each subformation adds Qty × type weight and Qty × type carry capacity. For
                    ' example, Qty 10 with weight 2 plus Qty 5 with weight 4, both of move type 1,
                    ' gives moveweight(1) = 40.
                    moveweight(game.Data.SFTypeObj(sftype).MoveType) += game.Data.SFObj(pnt).Qty * game.Data.SFTypeObj(sftype).Weight
                    movecarry(game.Data.SFTypeObj(sftype).MoveType) += game.Data.SFObj(pnt).Qty * game.Data.SFTypeObj(sftype).CarryCap

                Next el

                ' Only move types with positive total weight become rows, labelled from
                ' game.Data.TempString at that index. A move type with carry but no weight is left
                ' out.
                For el = 0 To 99
                    If moveweight(el) > 0 Then
                        mcount += 1
                        listobj.add(game.Data.TempString(el), -1, Trim(Str(moveweight(el))), Trim(Str(movecarry(el))), "", "", -1, Nothing, -1)
                    End If
                Next el

                ' The list holds the header row plus one row per move type. Its visible size is
                ' mcount+1 rows with mcount capped at 3, so five or more types scroll. With no
                ' rows the section is not drawn at all.
                If mcount > 0 Then
                    If mcount > 3 Then mcount = 3
                    subobj = New ListSubPartClass(listobj, mcount + 1, 200, -1, game, False, "", False, False, 0, True, 100, False, OwnBitmap, x2 + 350, 123, True, Nothing, 16, False, False)
                    DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, x2 + 7 + 350, 105, Drawing.Color.White, False)
                    bmp = subobj.Paint()
                    DrawMod.DrawSimple(g, bmp, x2 + 350, 123)
                End If

            ElseIf game.EditObj.SetSubViewMode = 1 Then 'Replacement

                'Draw replacement listbox
                rlistobj = New ListClass
                ' Rows cover every people and replacement type pair. For each pair, the unit's log
                ' entries whose LogData1 is the type and LogData2 is the people are summed as
                ' LogData3 × ReinfRatio, with one total per log type.
                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)
                For pr = 0 To game.Data.PeopleCounter
                    For el = 0 To game.Data.ReinfCounter
                        Dim toppnt As Integer = 0
                        Dim totreq As Integer = 0
                        Dim totin As Integer = 0
                        Dim totdin As Integer = 0
                        Dim totret As Integer = 0
                        Dim totdret As Integer = 0
                        ' The row label is the replacement type name plus the first three
                        ' characters of the people name. Left returns the whole name if it is
                        ' shorter.
                        s = game.Data.ReinfName(el) & " (" & Microsoft.VisualBasic.Left(game.Data.PeopleObj(pr).Name, 3) & ")"


                        For el2 = 0 To game.Data.UnitObj(u).LogCounter
                            If game.Data.UnitObj(u).LogData1(el2) = el And game.Data.UnitObj(u).LogData2(el2) = pr Then
                                ' LogType 1 builds the first column and 9 its bracketed part.
                                ' Types 2, 3 and 4 feed the remaining columns. An entry of type 2
                                ' with LogData3 5 and ratio 10 adds 50.
                                If game.Data.UnitObj(u).LogType(el2) = 1 Then toppnt += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 2 Then totreq += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 3 Then totin += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 4 Then totdin += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 9 Then totret += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 10 Then totdret += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                            End If
                        Next el2

                        ' Pairs with no matching activity are left out, so the list holds only
                        ' types this unit actually dealt with.
                        If toppnt > 0 Or totreq > 0 Or totin > 0 Or totdin > 0 Or totret > 0 Then
                            rlistobj.add(s, -1, toppnt.ToString & "(" & totret.ToString & ")", totreq.ToString, totin.ToString, totdin.ToString, -1, Nothing, -1)
                        End If
                    Next el
                Next pr

                'SET POSITION
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, x2, 59, True, Nothing, 16, False, False), x2, 59, 540, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, x2 + 7, 41, Drawing.Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 2 Then 'Replacement sent out

                'Draw replacement listbox
                rlist2obj = New ListClass
                ' This mode works like the received view but sums log types 5 to 8 and is meant
                ' for HQs that handed out replacements.
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)
                For pr = 0 To game.Data.PeopleCounter
                    For el = 0 To game.Data.ReinfCounter
                        Dim totout As Integer = 0
                        Dim totdout As Integer = 0
                        Dim totret As Integer = 0
                        Dim totdret As Integer = 0
                        s = game.Data.ReinfName(el) & " (" & Microsoft.VisualBasic.Left(game.Data.PeopleObj(pr).Name, 3) & ")"

                        For el2 = 0 To game.Data.UnitObj(u).LogCounter
                            If game.Data.UnitObj(u).LogData1(el2) = el And game.Data.UnitObj(u).LogData2(el2) = pr Then
                                ' Each amount is again scaled by the type's ReinfRatio. Entries
                                ' for other types or peoples are skipped by the test above.
                                If game.Data.UnitObj(u).LogType(el2) = 5 Then totout += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 6 Then totdout += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 7 Then totret += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                                If game.Data.UnitObj(u).LogType(el2) = 8 Then totdret += game.Data.UnitObj(u).LogData3(el2) * game.Data.ReinfRatio(el)
                            End If
                        Next el2

                        ' The row appears when any of its four totals is positive.
                        If totout > 0 Or totdout > 0 Or totret > 0 Or totdret > 0 Then
                            rlist2obj.add(s, -1, totout.ToString, totdout.ToString, totret.ToString, totdret.ToString, -1, Nothing, -1)
                        End If
                    Next el
                Next pr

                'SET POSITION
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, x2, 59, True, Nothing, 16, False, False), x2, 59, 540, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, x2 + 7, 41, Drawing.Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 3 Then 'Items
                ' RuleVar(404) holds the id of the string list that defines item types.
                ' GetStringListByID turns that id into the index used in game.Data.StringListObj.
                Dim t As Single = game.Data.RuleVar(404)
                Dim strl As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(t))
                Dim itemId As Integer
                Dim toppnt, totin, totout, totdin As Integer

                rlist4obj = New ListClass
                rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)
                ' Walks rows 0 through Length of that string list. Column 0 of each row is parsed
                ' with Val as the item id, so a non-numeric cell gives id 0.
                For pr = 0 To game.Data.StringListObj(strl).Length
                    itemId = CInt(Val(game.Data.StringListObj(strl).Data(pr, 0)))
                    ' A unit with no item list gets an empty ItemList attached. Simply viewing
                    ' this tab therefore changes the unit's data.
                    If IsNothing(game.Data.UnitObj(u).items) = True Then game.Data.UnitObj(u).items = New ItemList()
                    ' FindNr returns -1 when the unit holds none of this item, and the present
                    ' quantity then stays 0. Otherwise the stored Weight at that index is the
                    ' quantity.
                    Dim itemIndex As Integer = game.Data.UnitObj(u).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
                    Dim presentQty As Integer = 0
                    If itemIndex > -1 Then
                        presentQty = game.Data.UnitObj(u).items.list.Weight(itemIndex)
                    End If
                    Dim zonereq As Integer = 0
                    Dim zonedeliver As Integer = 0
                    ' Log type 101 totals zone requests and type 102 zone deliveries for this item
                    ' id, summing LogData3 without any ratio.
                    For el = 0 To game.Data.UnitObj(u).LogCounter
                        If game.Data.UnitObj(u).LogType(el) = 101 And game.Data.UnitObj(u).LogData1(el) = itemId Then
                            zonereq += game.Data.UnitObj(u).LogData3(el)
                        End If
                        If game.Data.UnitObj(u).LogType(el) = 102 And game.Data.UnitObj(u).LogData1(el) = itemId Then
                            zonedeliver += game.Data.UnitObj(u).LogData3(el)
                        End If
                    Next el

                    'Show in list
                    s = game.Data.StringListObj(strl).GetData(0, itemId, 1)
                    toppnt = presentQty.ToString 'present
                    totin = zonereq.ToString
                    totout = zonedeliver.ToString
                    totdin = 0 'consumed
                    ' Items with nothing present, requested or delivered are left out. The
                    ' consumed value is always 0 here.
                    If (toppnt > 0 Or totout > 0 Or totin > 0 Or totdin > 0) Then
                        rlist4obj.add(s, -1, toppnt.ToString, totout.ToString, totin.ToString, totdin.ToString, -1, Nothing, -1)
                    End If
                Next pr

                'SET POSITION
                rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + OffSet, -1, game, False, "", False, False, 0, True, 360 + OffSet, False, OwnBitmap, x2, 59, True, Nothing, 16, False, False), x2, 59, 540 + OffSet, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "ITEMS", game.BradatroFont8b, x2 + 7, 41, Drawing.Color.White, False)
            End If 'submode

        End If


    End Sub


End Class
