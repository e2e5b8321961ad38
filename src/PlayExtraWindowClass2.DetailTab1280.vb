' Renders the detail panel for the selected unit: first a tab row whose highlighted tab follows
' game.EditObj.SetSubViewMode, then a body for that mode. Mode 0 paints supply, stats, regime and
' movement lists straight onto g as bitmaps. Modes 1 and 2 total the unit's replacement log
' entries for each people and replacement type pair. Mode 3 totals item stock and item log entries
' for the items in a string list chosen by a rule value. Modes 1 to 3 keep their lists in class
' fields and register them through AddSubPart, and every tab registers a click area through
' AddMouse with a code from 101 to 104.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws into g using shared state only: the unit index from game.EditObj.UnitSelected, the
    ''' active tab from game.EditObj.SetSubViewMode and rule values from game.Data.RuleVar. The unit
    ''' index goes into game.Data.UnitObj without a range check, so a unit must be selected before
    ''' this runs. A SetSubViewMode outside 0 to 3 draws only the panel background and frame.
    ''' </summary>
    Public Sub DetailTab1280(ByRef g As Graphics)
        ' Several of these locals take unrelated meanings in different modes; in the replacement
        ' and item tables, SupplyAvailable, fuelAvailable and cexcess hold log totals, not supply
        ' figures.
        Dim sf As Integer
        Dim SupplyAvailable As Integer
        Dim SupplyRequired As Integer
        Dim fuelAvailable As Integer
        Dim FuelRequired As Integer
        Dim TempS2 As String
        Dim TempS3 As String
        Dim k As Integer
        Dim point As Integer
        Dim UsePts1 As Integer
        Dim UsePts2 As Integer
        Dim StockRounds As Single
        Dim TempInt As Integer
        Dim apFactor As Integer
        Dim lowestAp As Integer
        Dim hq As Integer
        Dim c As Integer
        Dim e As Integer

        Dim ii As Integer
        Dim j As Integer
        Dim listitem As Integer
        Dim cexcess As Integer
        Dim rstaff As Integer
        Dim mstaff As Integer
        Dim hstaff As Integer
        Dim Reconlevel As Coordinate
        Dim tempSize As New SizeF
        Dim xpos As Integer
        Dim ypos As Integer
        ' Extra width added to the panel, and to the item table in mode 3, when game.EmpireStyle
        ' is set: 128 pixels, otherwise 0.
        Dim cplayer As Integer = 0
        Dim ListObj As ListClass
        Dim tempsp As ListSubPartClass
        Dim tempSP2() As Integer
        Dim SPNr() As Integer

        If game.EmpireStyle = True Then
            cplayer = 128
        End If

        Dim selectedUnit As Integer = game.EditObj.UnitSelected

        ' Left edge of the panel. Every tab and column position below is an offset from it, and it
        ' moves 16 pixels right before the body is drawn.
        Dim tx As Integer = 650

        ' Background gradient and frame span 580 pixels, or 708 with the EmpireStyle extra width,
        ' starting at y 35 just below the tab row.
        DrawMod.DrawBlockGradient2(g, tx, 35, 580 + cplayer, 175, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, tx, 35, 580 + cplayer, 174, -1, -1)

        ' Each mode draws the same tabs, up to four, at offsets 20, 190, 360 and 530. Each tab
        ' image is 182 pixels wide but the tabs are only 170 apart, so neighbours overlap by 12
        ' pixels. The tab of the current mode goes through DrawSimple and is drawn after every
        ' other shown tab, so it lies on top; the rest go through DrawMod.Draw with -0.1 offsets.
        ' Mode 3 is the items view.
        If game.EditObj.SetSubViewMode = 3 Then
            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)

            TempS2 = "BASIC DETAIL"
            tempSize = g.MeasureString(TempS2, game.BradatroFont16)

            ' Centres the label in the 182-pixel tab, since 91 is half the tab width. Under Option
            ' Strict Off the Single result is rounded into the Integer; a label 100 pixels wide
            ' gives 650 + 20 + 91 - 50 = 711.
            xpos = tx + 20 + 91 - tempSize.Width / 2
            ypos = 11
            DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
            ' The clickable area matches the tab image, 182 by 24 pixels. This tab registers code
            ' 101, and the other three tabs use 102, 103 and 104.
            AddMouse(New Rectangle(tx + 20, ypos, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)


            ' Both replacement tabs exist only while rule value 337 is positive.
            If game.Data.RuleVar(337) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "REPL RECEIVED"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 170 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 170, ypos, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' REPL SENT OUT appears only for an HQ unit. With rule value 887 at 0 every HQ
                ' qualifies, with 887 at 1 only an HQ whose own HQ field is -1 qualifies, and any
                ' other value of 887 hides the tab.
                If (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(selectedUnit).HQ = -1) Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                    TempS2 = "REPL SENT OUT"
                    tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                    xpos = tx + 20 + 340 + 91 - tempSize.Width / 2
                    ypos = 11
                    DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                    AddMouse(New Rectangle(tx + 20 + 340, ypos, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If
            End If


            ' The items tab depends only on rule value 403 being positive. Here it is the active
            ' tab, so it uses DrawSimple and is drawn last.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 510, 11)

                TempS2 = "ITEMS"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 510 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 510, ypos, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If


        ElseIf game.EditObj.SetSubViewMode = 2 Then
            ' Mode 2 shows replacements sent out. Its tab is drawn inside the replacement block
            ' below, after the received tab, so it covers the shared overlap.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "ITEMS"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 510 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 510, ypos, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)

            TempS2 = "BASIC DETAIL"
            tempSize = g.MeasureString(TempS2, game.BradatroFont16)

            xpos = tx + 20 + 91 - tempSize.Width / 2
            ypos = 11
            DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
            AddMouse(New Rectangle(tx + 20, ypos, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "REPL RECEIVED"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 170 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 170, ypos, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)


                If (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(selectedUnit).HQ = -1) Then
                    ' Active tab of mode 2. Because it sits inside the HQ test, a unit that fails
                    ' that test while mode 2 is set leaves no tab drawn as active.
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 340, 11)

                    TempS2 = "REPL SENT OUT"
                    tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                    xpos = tx + 20 + 340 + 91 - tempSize.Width / 2
                    ypos = 11
                    DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                    AddMouse(New Rectangle(tx + 20 + 340, ypos, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

            End If
        ElseIf game.EditObj.SetSubViewMode = 1 Then  'repl

            ' Mode 1 shows replacements received.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "ITEMS"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 510 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 510, ypos, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If


            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            TempS2 = "BASIC DETAIL"
            tempSize = g.MeasureString(TempS2, game.BradatroFont16)

            xpos = tx + 20 + 91 - tempSize.Width / 2
            ypos = 11
            DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
            AddMouse(New Rectangle(tx + 20, ypos, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)


            If game.Data.RuleVar(337) > 0 Then
                ' In mode 1 the sent-out tab is drawn before the received tab, so the active
                ' received tab covers the 12 pixels they share.
                If (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(selectedUnit).HQ = -1) Then

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                    TempS2 = "REPL SENT OUT"
                    tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                    xpos = tx + 20 + 340 + 91 - tempSize.Width / 2
                    ypos = 11
                    DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                    AddMouse(New Rectangle(tx + 20 + 340, ypos, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 170, 11)

                TempS2 = "REPL RECEIVED"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 170 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 170, ypos, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If

        ElseIf game.EditObj.SetSubViewMode = 0 Then

            ' Mode 0 is the basic view. The items and replacement tabs are drawn first and BASIC
            ' DETAIL last, so it lies on top.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "ITEMS"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 510 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 510, ypos, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If


            If game.Data.RuleVar(337) > 0 Then
                If (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(selectedUnit).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(selectedUnit).HQ = -1) Then

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                    TempS2 = "REPL SENT OUT"
                    tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                    xpos = tx + 20 + 340 + 91 - tempSize.Width / 2
                    ypos = 11
                    DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                    AddMouse(New Rectangle(tx + 20 + 340, ypos, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                TempS2 = "REPL RECEIVED"
                tempSize = g.MeasureString(TempS2, game.BradatroFont16)

                xpos = tx + 20 + 170 + 91 - tempSize.Width / 2
                ypos = 11
                DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
                AddMouse(New Rectangle(tx + 20 + 170, ypos, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If


            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), tx + 20, 11)

            TempS2 = "BASIC DETAIL"
            tempSize = g.MeasureString(TempS2, game.BradatroFont16)

            xpos = tx + 20 + 91 - tempSize.Width / 2
            ypos = 11
            DrawMod.DrawTextColouredBradatro(g, TempS2, game.BradatroFont16, xpos, ypos + 4, Color.White, False)
            AddMouse(New Rectangle(tx + 20, ypos, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

        End If

        selectedUnit = game.EditObj.UnitSelected


        ' Recon level 3 is used for a unit of the viewing regime, in round 0, or with fog of war
        ' off. Otherwise GetReconMinusHide computes it for the viewing regime.
        If game.Data.UnitObj(selectedUnit).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
            Reconlevel.x = 3
        Else
            Reconlevel = game.HandyFunctionsObj.GetReconMinusHide(selectedUnit, game.Data.Turn, False)
        End If
        ' Body columns start 16 pixels inside the panel: supply at tx (666), stats at tx + 175,
        ' and regime, people and movement at tx + 350.
        tx = tx + 16

        ' The body is drawn only for units of the viewing regime or its allies, or when fog of war
        ' is off. For any other unit only the tabs appear.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(selectedUnit).Regime, game.Data.Turn, False) = True Or game.Data.FOWOn = False Then
            If game.EditObj.SetSubViewMode = 0 Then 'Basic

                ' Mode 0 builds three or four lists and paints each straight onto g as a bitmap.
                ' Unlike modes 1 to 3, nothing here is registered through AddSubPart, so these
                ' lists are not stored in class fields.
                ListObj = New ListClass
                ' A positive rule value 434 selects the compact layout, with paired "value/limit"
                ' rows and, for non-HQ units, two modifier rows. Otherwise the else branch lists
                ' each figure on its own row and adds a stockpile row.
                If game.Data.RuleVar(434) > 0 Then
                    If game.Data.UnitObj(selectedUnit).IsHQ Then
                        TempS2 = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(selectedUnit)))
                    Else
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Supply))
                    End If
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Supply))
                    ' Stock is shown against the capacity returned by UnitSupplyStore, for example
                    ' "120/300".
                    TempS3 = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(selectedUnit, -1)))
                    ListObj.add("Supply Stock", -1, TempS2 & "/" & TempS3, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(selectedUnit).IsHQ = False Then
                        ' Rounds of upkeep is stock divided by per-round use, rounded to one
                        ' decimal and capped at 99; 250 / 30 = 8.33 gives "8.3". When use is zero
                        ' or negative there is no division and ">99" is shown instead.
                        If game.HandyFunctionsObj.UnitSupplyUse(selectedUnit, False, -1) > 0 Then
                            StockRounds = CSng(game.Data.UnitObj(selectedUnit).Supply / game.HandyFunctionsObj.UnitSupplyUse(selectedUnit, False, -1))
                            StockRounds = Math.Round(StockRounds, 1)
                            If StockRounds > 99 Then
                                StockRounds = 99
                            End If
                            TempS2 = Trim(Str(StockRounds))
                        Else
                            TempS2 = ">99"
                        End If
                        ListObj.add("Rounds of Upkeep", -1, TempS2, "", "", "", -1, Nothing, -1)
                    End If
                    ' Both halves come straight from fields on the unit; nothing is computed here.
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyIn)) & "/" & Trim(Str(game.Data.UnitObj(selectedUnit).SupplyInReq))
                    ListObj.add("Supply In/Req", -1, TempS2, "", "", "", -1, Nothing, -1)

                    ' Only an HQ gets the outgoing supply pair.
                    If game.Data.UnitObj(selectedUnit).IsHQ Then
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyOut)) & "/" & Trim(Str(game.Data.UnitObj(selectedUnit).SupplyReq))
                        ListObj.add("Supply Out/Req", -1, TempS2, "", "", "", -1, Nothing, -1)
                    End If

                    ' Fuel rows need rule value 435 to be positive and a unit whose maximum fuel
                    ' reserve is above zero.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(selectedUnit) > 0 Then

                            TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Fuel))
                            TempS3 = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(selectedUnit)))
                            ListObj.add("Fuel Stock", -1, TempS2 & "/" & TempS3, "", "", "", -1, Nothing, -1)

                            TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).FuelReceived)) & "/" & Trim(Str(game.Data.UnitObj(selectedUnit).FuelRequested))
                            ListObj.add("Fuel In/Req", -1, TempS2, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    ' The two supply base intake rows depend only on rule value 462 and are shown
                    ' even when both values are zero.
                    If game.Data.RuleVar(462) > 0 Then
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).supplyBaseSupplyIn))
                        ListObj.add("SupBase Supply", -1, TempS2, "", "", "", -1, Nothing, -1)
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).supplyBaseFuelIn))
                        ListObj.add("SupBase Fuel", -1, TempS2, "", "", "", -1, Nothing, -1)

                    End If


                    ' Only units that are not HQs get the two 100 AP modifier rows. Both are
                    ' whole-number percentages returned by HandyFunctionsObj and shown with a
                    ' percent sign, so 85 becomes "85%".
                    If game.Data.UnitObj(selectedUnit).IsHQ = False Then
                        SupplyRequired = 0
                        FuelRequired = 0
                        rstaff = 0
                        cexcess = 0
                        hstaff = 0
                        mstaff = 0
                        UsePts1 = 0
                        UsePts2 = 0
                        apFactor = 10
                        lowestAp = game.HandyFunctionsObj.GetLowestAp(selectedUnit, False)
                        If lowestAp < 100 Then
                            apFactor = CInt(Math.Floor(lowestAp / 10))
                            If apFactor < 1 Then
                                apFactor = 1
                            End If
                        End If
                        For point = 0 To CInt(game.Data.UnitObj(selectedUnit).SFCount)
                            TempInt = game.Data.UnitObj(selectedUnit).SFList(point)

                            SupplyRequired = CInt(SupplyRequired + game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).SupplyForAttack * apFactor / 10 * game.Data.SFObj(TempInt).Qty)
                            FuelRequired += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).FuelForAttack * apFactor * game.Data.SFObj(TempInt).Qty
                            rstaff += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).SupplyForAttackDef * 2 * game.Data.SFObj(TempInt).Qty
                            cexcess += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).FuelForAttackDef * 10 * game.Data.SFObj(TempInt).Qty
                            hstaff += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).SupplyForAttack * 1 * game.Data.SFObj(TempInt).Qty
                            mstaff += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).FuelForAttack * 10 * game.Data.SFObj(TempInt).Qty
                            UsePts1 += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).SupplyCarry * game.Data.SFObj(TempInt).Qty
                            UsePts2 += game.Data.SFTypeObj(game.Data.SFObj(TempInt).Type).FuelCarry * game.Data.SFObj(TempInt).Qty

                        Next

                        listitem = 100
                        If hstaff > 0 Then
                            listitem = CInt(100.0 * (Math.Min(1, (game.Data.UnitObj(selectedUnit).Supply / hstaff))))
                        Else
                            hstaff = 100
                        End If

                        If game.Data.RuleVar(435) > 0 And mstaff > 0 Then
                            listitem = listitem * CInt(100.0 * Math.Min(1, (game.Data.UnitObj(selectedUnit).Fuel / mstaff))) / 100.0
                        End If
                        listitem = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(selectedUnit, True, True, -1, False)

                        TempS2 = listitem.ToString & "%"
                        ListObj.add("100 AP Att. Mod", -1, TempS2, "", "", "", -1, Nothing, -1)

                        If rstaff > 0 Then
                            listitem = CInt(67 * (Math.Min(1, (game.Data.UnitObj(selectedUnit).Supply / rstaff)))) + 33
                        Else
                            listitem = 100
                        End If

                        If game.Data.RuleVar(435) > 0 And cexcess > 0 Then
                            listitem = listitem * CInt(100.0 * Math.Min(1, (game.Data.UnitObj(selectedUnit).Fuel / cexcess))) / 100.0
                        End If

                        listitem = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(selectedUnit, False)
                        TempS2 = listitem.ToString & "%"
                        ListObj.add("100 AP Def. Mod", -1, TempS2, "", "", "", -1, Nothing, -1)

                    End If

                    ' The supply list is placed at (tx, 59), 18 pixels below its "SUPPLY STATS"
                    ' heading, and only its painted bitmap reaches g.
                    tempsp = New ListSubPartClass(ListObj, 8, 150, -1, game, False, "", False, False, 0, True, 60, False,
                        OwnBitmap, tx, 59, True, Nothing, 16, False, False)
                Else
                    ' Non-compact layout: figures are listed singly, and the supply stock appears
                    ' without its capacity.
                    If game.Data.UnitObj(selectedUnit).IsHQ Then
                        TempS2 = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(selectedUnit)))
                    Else
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Supply))
                    End If
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Supply))
                    ListObj.add("Supply Stock", -1, TempS2, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(selectedUnit).IsHQ = False Then

                        ' Same rounds calculation as in the compact layout, labelled "Rounds of
                        ' Stock" here.
                        If game.HandyFunctionsObj.UnitSupplyUse(selectedUnit, False, -1) > 0 Then
                            StockRounds = CSng(game.Data.UnitObj(selectedUnit).Supply / game.HandyFunctionsObj.UnitSupplyUse(selectedUnit, False, -1))
                            StockRounds = Math.Round(StockRounds, 1)
                            If StockRounds > 99 Then
                                StockRounds = 99
                            End If
                            TempS2 = Trim(Str(StockRounds))
                        Else
                            TempS2 = ">99"
                        End If
                        ListObj.add("Rounds of Stock", -1, TempS2, "", "", "", -1, Nothing, -1)

                    End If

                    ' Stockpile shows current over maximum and, in brackets, whole rounds left.
                    ' The positive-use test also guards the division. Int truncates, so current
                    ' 47.6, maximum 100 and use 10 per round give "47/100 (4)".
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(selectedUnit) > 0 Then
                        TempS2 = Trim(Str(Int(game.Data.UnitObj(selectedUnit).StockpileCurrent))) & "/" & game.HandyFunctionsObj.GetMaxStockpile(selectedUnit).ToString
                        TempS2 = TempS2 & " ("
                        TempS2 = TempS2 & Trim(Str(Int(game.Data.UnitObj(selectedUnit).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(selectedUnit))))
                        TempS2 = TempS2 & ")"
                        ListObj.add("Stockpile", -1, TempS2, "", "", "", -1, Nothing, -1)
                    End If


                    ' Request and received amounts get separate rows here, followed by the supply
                    ' lost.
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyInReq))
                    ListObj.add("Supply In Req", -1, TempS2, "", "", "", -1, Nothing, -1)
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyIn))
                    ListObj.add("Supply In", -1, TempS2, "", "", "", -1, Nothing, -1)
                    TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyLost))
                    ListObj.add("Supply Lost", -1, TempS2, "", "", "", -1, Nothing, -1)
                    ' HQs also list outgoing request and amount as two separate rows.
                    If game.Data.UnitObj(selectedUnit).IsHQ Then
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyReq))
                        ListObj.add("Supply Out Req", -1, TempS2, "", "", "", -1, Nothing, -1)
                        TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).SupplyOut))
                        ListObj.add("Supply Out", -1, TempS2, "", "", "", -1, Nothing, -1)
                    End If
                    ' Fuel rows follow the same two conditions as in the compact layout but omit
                    ' the reserve maximum.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(selectedUnit) > 0 Then
                            TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).Fuel))
                            ListObj.add("Fuel Stock", -1, TempS2, "", "", "", -1, Nothing, -1)
                            TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).FuelRequested))
                            ListObj.add("Fuel In Req", -1, TempS2, "", "", "", -1, Nothing, -1)
                            TempS2 = Trim(Str(game.Data.UnitObj(selectedUnit).FuelReceived))
                            ListObj.add("Fuel In", -1, TempS2, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    tempsp = New ListSubPartClass(ListObj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False,
                        OwnBitmap, tx, 59, True, Nothing, 16, False, False)
                End If

                ' In every column the heading sits at y 41 and the list starts at y 59.
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, tx + 7, 41, Color.White, False)
                DrawMod.DrawSimple(g, tempsp.Paint(), tx, 59)

                ListObj = New ListClass
                ' Middle column at tx + 175. Weight adds the unit's excess weight to its non-sea
                ' weight.
                TempS2 = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(selectedUnit, False, True)))
                ListObj.add("Power points", -1, TempS2, "", "", "", -1, Nothing, -1)
                TempS2 = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(selectedUnit, True) + game.HandyFunctionsObj.GetUnitExcessWeight(selectedUnit)))
                ListObj.add("Weight", -1, TempS2, "", "", "", -1, Nothing, -1)
                TempS2 = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(selectedUnit)))
                ListObj.add("Stack points", -1, TempS2, "", "", "", -1, Nothing, -1)

                If game.Data.UnitObj(selectedUnit).IsHQ = False Then

                    ' HQ-derived rows apply only to units that are not HQs themselves; hq is the
                    ' index held in the selected unit's HQ field.
                    TempS2 = Trim(Str(game.HandyFunctionsObj.Gethqpow(selectedUnit, False))) & "%"
                    ListObj.add("HQ Power", -1, TempS2, "", "", "", -1, Nothing, -1)
                    hq = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                    ' Each modifier combines one staff percentage fetched with True and one
                    ' fetched with False, and all four values are clamped to 100 before use.
                    rstaff = game.HandyFunctionsObj.GetStaffPercent(hq, True, 0, 0)
                    mstaff = game.HandyFunctionsObj.GetStaffPercent(hq, True, 0, 0)
                    hstaff = game.HandyFunctionsObj.GetStaffPercent(hq, False, 0, 0)
                    cexcess = game.HandyFunctionsObj.GetStaffPercent(hq, False, 0, 0)

                    If rstaff > 100 Then
                        rstaff = 100
                    End If
                    If mstaff > 100 Then
                        mstaff = 100
                    End If
                    If hstaff > 100 Then
                        hstaff = 100
                    End If
                    If cexcess > 100 Then
                        cexcess = 100
                    End If

                    ' Combat mod = clamped staff percent × GetStaffCombatMod × HQ power / 100,
                    ' plus the other staff percent × rule value 140 × HQ power / 100, rounded into
                    ' the Integer. For instance, staff 100, a combat mod of 0.5 and HQ power 80
                    ' give 40 for the first term. Morale mod follows the same pattern with
                    ' GetStaffMoraleMod and rule value 141.
                    rstaff = rstaff * game.HandyFunctionsObj.GetStaffCombatMod(hq) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100.0)
                    rstaff = rstaff + hstaff * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100.0)
                    mstaff = mstaff * game.HandyFunctionsObj.GetStaffMoraleMod(hq) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100.0)
                    mstaff = mstaff + cexcess * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100.0)

                    TempS2 = Trim(Str(rstaff)) & "%"
                    ListObj.add("HQ Combat mod", -1, TempS2, "", "", "", -1, Nothing, -1)
                    TempS2 = Trim(Str(mstaff)) & "%"
                    ListObj.add("HQ Morale mod", -1, TempS2, "", "", "", -1, Nothing, -1)
                End If
                ' Div Subunits is read from the linked historical unit's StartSize and shown only
                ' when Historical is not -1.
                If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                    TempS2 = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).StartSize))
                    ListObj.add("Div Subunits", -1, TempS2, "", "", "", -1, Nothing, -1)
                End If

                ' Naval carry rows appear only when the unit has navy subformations. The used
                ' figure is the difference between GetUnitCarryCap with its last argument False
                ' and with it True.
                If game.HandyFunctionsObj.HasUnitNavySF(selectedUnit) Then
                    TempS2 = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(selectedUnit, 1, False)))
                    ListObj.add("Nav.carry", -1, TempS2, "", "", "", -1, Nothing, -1)
                    TempS2 = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(selectedUnit, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(selectedUnit, 1, True)))
                    ListObj.add("Nav.carry used ", -1, TempS2, "", "", "", -1, Nothing, -1)
                End If

                ' Staff rows apply only to HQs, while other units get the HQ power rows above.
                If game.Data.UnitObj(selectedUnit).IsHQ = True Then
                    TempS2 = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(selectedUnit)))
                    ListObj.add("Staff pts needed", -1, TempS2, "", "", "", -1, Nothing, -1)
                    TempS2 = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(selectedUnit)))
                    ListObj.add("Staff points", -1, TempS2, "", "", "", -1, Nothing, -1)
                End If

                ' Same list settings as the non-compact supply column, shifted 175 pixels right.
                tempsp = New ListSubPartClass(ListObj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False,
                    OwnBitmap, tx + 175, 59, True, Nothing, 16, False, False)

                DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, tx + 7 + 175, 41, Color.White, False)
                DrawMod.DrawSimple(g, tempsp.Paint(), tx + 175, 59)

                ListObj = New ListClass

                ' The right column, 200 pixels wide, shows the regime name and the name of the
                ' people returned by GetUnitPeople.
                TempS2 = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Name
                ListObj.add("Regime", -1, TempS2, "", "", "", -1, Nothing, -1)
                TempS2 = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(selectedUnit)).Name
                ListObj.add("People", -1, TempS2, "", "", "", -1, Nothing, -1)

                tempsp = New ListSubPartClass(ListObj, 1, 200, -1, game, False, "", False, False, 0, True, 130, False,
                        OwnBitmap, tx + 350, 59, True, Nothing, 16, False, False)

                DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, tx + 7 + 350, 41, Color.White, False)
                DrawMod.DrawSimple(g, tempsp.Paint(), tx + 350, 59)

                ' The movement table sums weight and carry capacity per move type. Both arrays
                ' have 100 slots indexed by the type's MoveType, so every MoveType must lie
                ' between 0 and 99.
                ListObj = New ListClass
                ReDim tempSP2(99)
                ReDim SPNr(99)
                ListObj.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)

                ' The For loop is inclusive, so SFCount serves as the index of the last
                ' subformation. For example, 3 subformations of weight 10 plus 2 of weight 5, all
                ' of move type 1, give tempSP2(1) = 40.
                For point = 0 To CInt(game.Data.UnitObj(selectedUnit).SFCount)
                    sf = game.Data.UnitObj(selectedUnit).SFList(point)
                    listitem = game.Data.SFObj(sf).Type
                    tempSP2(game.Data.SFTypeObj(listitem).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(listitem).Weight
                    SPNr(game.Data.SFTypeObj(listitem).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(listitem).CarryCap
                Next
                j = 0
                ' A move type gets a row only when its total weight is positive, labelled with
                ' game.Data.TempString at that index; j counts the rows added.
                For k = 0 To 99
                    If tempSP2(k) > 0 Then
                        j += 1
                        ListObj.add(game.Data.TempString(k), -1,
                            Trim(Str(tempSP2(k))), Trim(Str(SPNr(k))), "", "", -1, Nothing, -1)
                    End If
                Next

                ' The table is drawn only when at least one row exists, below the regime list at y
                ' 123. j is capped at 3 before j + 1 is passed to ListSubPartClass, so that
                ' argument never exceeds 4 however many move types have rows.
                If j > 0 Then
                    If j > 3 Then j = 3

                    tempsp = New ListSubPartClass(ListObj, j + 1, 200, -1, game, False, "", False, False, 0, True, 100, False,
                        OwnBitmap, tx + 350, 123, True, Nothing, 16, False, False)

                    DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, tx + 7 + 350, 105, Color.White, False)
                    DrawMod.DrawSimple(g, tempsp.Paint(), tx + 350, 123)
                End If


            ElseIf game.EditObj.SetSubViewMode = 1 Then
                ' Mode 1 keeps its list in the field rlistobj and its subpart id in rlistid, so
                ' the table remains as a subpart instead of a one-off bitmap. One row is
                ' considered for every pair of people and replacement type.
                rlistobj = New ListClass
                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)
                For c = 0 To game.Data.PeopleCounter
                    For e = 0 To game.Data.ReinfCounter
                        ' The six counters are reset for each pair. Despite their names, they hold
                        ' totals of log types 1, 2, 3, 4, 9 and 10.
                        SupplyAvailable = 0
                        SupplyRequired = 0
                        fuelAvailable = 0
                        FuelRequired = 0
                        cexcess = 0
                        rstaff = 0
                        ' The row label is the replacement type name followed by up to three
                        ' leading characters of the people name, e.g. "Inf (Nor)" for a people
                        ' named "Northern".
                        TempS2 = game.Data.ReinfName(e) & " (" & Left(game.Data.PeopleObj(c).Name, 3) & ")"
                        ' Every log entry is scanned: LogData1 must match the replacement type and
                        ' LogData2 the people, and LogData3 is scaled by ReinfRatio for that type.
                        ' Two type 1 entries of 3 and 2 with ratio 10 add 50.
                        For ii = 0 To game.Data.UnitObj(selectedUnit).LogCounter
                            If game.Data.UnitObj(selectedUnit).LogData1(ii) = e And game.Data.UnitObj(selectedUnit).LogData2(ii) = c Then

                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 1 Then
                                    SupplyAvailable += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 2 Then
                                    SupplyRequired += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 3 Then
                                    fuelAvailable += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 4 Then
                                    FuelRequired += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 9 Then
                                    cexcess += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 10 Then
                                    rstaff += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If

                            End If
                        Next
                        ' Pairs with no positive total among these five are skipped. The REQ cell
                        ' shows the type 1 total with the type 9 total in brackets, e.g. "50(10)",
                        ' and the other cells show types 2, 3 and 4.
                        If SupplyAvailable > 0 Or SupplyRequired > 0 Or fuelAvailable > 0 Or FuelRequired > 0 Or cexcess > 0 Then
                            rlistobj.add(TempS2, -1, SupplyAvailable.ToString & "(" & cexcess.ToString & ")", SupplyRequired.ToString, fuelAvailable.ToString, FuelRequired.ToString, -1, Nothing, -1)
                        End If
                    Next
                Next
                ' Registered as a 540 by 144 subpart at (tx, 59); only the heading is drawn
                ' directly onto g.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False,
                    OwnBitmap, tx, 59, True, Nothing, 16, False, False), tx, 59, 540, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, tx + 7, 41, Color.White, False)


            ElseIf game.EditObj.SetSubViewMode = 2 Then
                ' Mode 2 repeats the mode 1 scan for log types 5 to 8, storing into rlist2obj and
                ' rlist2id, with columns REQ, OUT, D-OUT and RET.
                rlist2obj = New ListClass
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)
                For c = 0 To game.Data.PeopleCounter
                    For e = 0 To game.Data.ReinfCounter
                        SupplyAvailable = 0
                        SupplyRequired = 0
                        fuelAvailable = 0
                        FuelRequired = 0
                        TempS2 = game.Data.ReinfName(e) & " (" & Left(game.Data.PeopleObj(c).Name, 3) & ")"
                        For ii = 0 To game.Data.UnitObj(selectedUnit).LogCounter
                            If game.Data.UnitObj(selectedUnit).LogData1(ii) = e And game.Data.UnitObj(selectedUnit).LogData2(ii) = c Then

                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 5 Then
                                    SupplyAvailable += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 6 Then
                                    SupplyRequired += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 7 Then
                                    fuelAvailable += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If
                                If game.Data.UnitObj(selectedUnit).LogType(ii) = 8 Then
                                    FuelRequired += game.Data.UnitObj(selectedUnit).LogData3(ii) * game.Data.ReinfRatio(e)
                                End If

                            End If
                        Next
                        ' A pair gets a row only when one of its four totals is positive.
                        If SupplyAvailable > 0 Or SupplyRequired > 0 Or fuelAvailable > 0 Or FuelRequired > 0 Then
                            rlist2obj.add(TempS2, -1, SupplyAvailable.ToString, SupplyRequired.ToString, fuelAvailable.ToString, FuelRequired.ToString, -1, Nothing, -1)

                        End If
                    Next
                Next
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False,
                OwnBitmap, tx, 59, True, Nothing, 16, False, False), tx, 59, 540, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, tx + 7, 41, Color.White, False)
            ElseIf game.EditObj.SetSubViewMode = 3 Then

                ' Mode 3 reads its item list from a string list whose ID is rule value 404;
                ' GetStringListByID turns that ID into an index into StringListObj.
                Dim inum2 As Single = game.Data.RuleVar(404)
                Dim istringlistid As Integer
                Dim presentlogged As Integer
                Dim thisitempresent As Integer
                Dim thisitemdelivered As Integer
                Dim thisitemused As Integer
                Dim logitemid As Integer
                istringlistid = game.HandyFunctionsObj.GetStringListByID(CInt(inum2))
                rlist4obj = New ListClass
                rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)

                ' The loop is inclusive, so Length is used as the last row index. Column 0 of each
                ' row is parsed with Val as the item number.
                For c = 0 To game.Data.StringListObj(istringlistid).Length

                    presentlogged = CInt(Val(game.Data.StringListObj(istringlistid).Data(c, 0)))

                    ' Gives a unit with no item list an empty ItemList, so drawing this view
                    ' changes the unit's data.
                    If game.Data.UnitObj(selectedUnit).items Is Nothing Then game.Data.UnitObj(selectedUnit).items = New ItemList

                    ' FindNr returns a position or -1. The Weight at that position is the amount
                    ' present, and an item that is not found counts as 0.
                    logitemid = game.Data.UnitObj(selectedUnit).items.list.FindNr(presentlogged, -1, -1, -1, -1, -1)

                    thisitempresent = 0
                    If logitemid > -1 Then
                        thisitempresent = game.Data.UnitObj(selectedUnit).items.list.Weight(logitemid)
                    End If

                    thisitemdelivered = 0
                    thisitemused = 0


                    ' Type 101 log entries add to the delivered total and type 102 entries to the
                    ' consumed total. Entries match on LogData1 alone and are not scaled by any
                    ' ratio.
                    For ii = 0 To game.Data.UnitObj(selectedUnit).LogCounter
                        If (game.Data.UnitObj(selectedUnit).LogType(ii) = 101 And
                             game.Data.UnitObj(selectedUnit).LogData1(ii) = presentlogged) Then
                            thisitemdelivered += game.Data.UnitObj(selectedUnit).LogData3(ii)

                        End If
                        If (game.Data.UnitObj(selectedUnit).LogType(ii) = 102 And
                         game.Data.UnitObj(selectedUnit).LogData1(ii) = presentlogged) Then
                            thisitemused += game.Data.UnitObj(selectedUnit).LogData3(ii)

                        End If
                    Next


                    ' The label comes from GetData called with column 0, the item number and
                    ' column 1 of the same string list.
                    TempS2 = game.Data.StringListObj(istringlistid).GetData(0, presentlogged, 1)
                    SupplyAvailable = thisitempresent
                    fuelAvailable = thisitemdelivered
                    cexcess = thisitemused
                    ' With rstaff fixed at 0, an item gets a row only when its present, delivered
                    ' or consumed amount is positive.
                    rstaff = 0
                    If SupplyAvailable > 0 Or cexcess > 0 Or fuelAvailable > 0 Or rstaff > 0 Then
                        rlist4obj.add(TempS2, -1, SupplyAvailable.ToString, cexcess.ToString, fuelAvailable.ToString, rstaff.ToString, -1, Nothing, -1)

                    End If
                Next
                ' Only this table takes the EmpireStyle extra width, matching the wider panel
                ' background.
                rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + cplayer, -1, game, False, "", False, False, 0, True, 360 + cplayer, False,
                OwnBitmap, tx, 59, True, Nothing, 16, False, False), tx, 59, 540 + cplayer, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "ITEMS", game.BradatroFont8b, tx + 7, 41, Color.White, False)

            End If
        End If

    End Sub


End Class
