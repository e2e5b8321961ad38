' Draws the location panel for the currently selected hex in the play window. DrawLocInfo reads
' the hex's second location slot and that location's type, then paints a header with the type's
' small picture and name. Beneath the header it paints a row of 75-pixel stat cells with hover
' text. For a supply base it adds five clickable mode buttons and one or two stat lists. It
' computes two flags, markPic and extraWindow, that hide real numbers (shown as "?") and suppress
' the interactive parts when the hex belongs to another regime or FOWOn is False.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PlayExtraWindowClass2
	Inherits WindowClass

    ''' <summary>
    ''' Paints onto g and registers hover/click regions through AddMouse as it goes. Every position
    ''' is an offset from x, which centres a 1024-pixel-wide layout in the window width w.
    ''' </summary>
    Public Sub DrawLocInfo(ByVal g As System.Drawing.Graphics)
        ' When rule variable 701 is positive and left/right click mode is on, the alternate 1280
        ' layout draws the panel instead and nothing below runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            DrawLocInfo1280(g)
            Exit Sub
        End If

        Dim x As Integer
        Dim h, ii, i, j, id, loctype As Integer
        Dim txt, txt2, txt3, txt4 As String
        Dim ss As SizeF
        Dim bm As Bitmap
        Dim markPic As Boolean
        Dim extraWindow As Boolean
        Dim col As Color
        ss = New SizeF

        ' markPic gates the clickable mode buttons and extraWindow gates real numbers and the
        ' whole lower section. Both start True and can only be cleared below.
        id = -1 : loctype = -1 : markPic = True : extraWindow = True

        ' Location2 of map 0 at the selected hex; -1 means the hex has no such location, so
        ' nothing is drawn.
        id = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
        If id = -1 Then Exit Sub
        loctype = game.Data.LocObj(id).Type

        ' A hex owned by a regime other than the one whose turn it is shows no real values and no
        ' buttons.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            markPic = False : extraWindow = False
        End If
        ' With FOWOn False the numbers and lower section are also hidden, even for the player's
        ' own hex.
        If game.Data.FOWOn = False Then extraWindow = False
        ' Centres the 1024-wide layout, e.g. w = 1280 gives x = 128; a window narrower than 1024
        ' gives a negative offset.
        x = CInt((w - 1024) / 2)

        ' The background gradient is one pixel smaller than the frame drawn over it, so the frame
        ' edge covers the block's border.
        DrawMod.DrawBlockGradient2(g, x + 20, 5, 30 + 379, 99, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 30 + 380, 100, -1, -1)

        h = game.Data.LocTypeObj(loctype).SmallGraphic
        ' state selects which 128-pixel-wide frame of the location type's picture strip is shown,
        ' taken from the base's current mode.
        Dim state As Integer = game.Data.LocObj(id).supplyBaseMode
        ' Mode 1 falls back to frame 0 once both supply and fuel are at or above the type's
        ' maxima.
        If state = 1 AndAlso game.Data.LocObj(id).supply >= game.Data.LocTypeObj(loctype).maxSupply AndAlso game.Data.LocObj(id).fuel >= game.Data.LocTypeObj(loctype).maxFuel Then
            state = 0
        End If
        ' Viewers without extraWindow always see frame 0, so the picture does not reveal the
        ' base's mode.
        If extraWindow = False Then state = 0


        Dim test As Integer

        Dim bitm1 As Bitmap = BitmapStore.GetBitmap(game.Data.SmallPicNr(h), 1)
        ' Source rectangle steps 128 pixels per state, e.g. state 3 copies x 384 to 511 of the
        ' strip.
        DrawMod.DrawSimplePart2(g, bitm1, New Rectangle(128 * state, 0, 128, 96), New Rectangle(x + 10, 5, 128, 96))

        If True Then
            'base  name

            txt = game.Data.LocObj(id).Name
            DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont8b, x + 20 + 108, 10, Color.White, False)
            'type name
            txt = game.Data.LocTypeObj(loctype).Name
            DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont13, x + 20 + 108, 30, Color.White, False)
            'lines, dividers
            i = 128
            ' A horizontal rule under the names, followed by vertical dividers that mark the
            ' 75-pixel stat cells.
            DrawMod.DrawBlock(g, x + i, 50, 300, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
            ' Dividers land at offsets 128, 203, 278 and 353; the next step, 428, passes 370 and
            ' ends the loop, giving four dividers.
            Do Until i >= 370
                DrawMod.DrawBlockGradient2(g, x + i, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
                i += 75
            Loop
        End If

        If True Then
            'supply,fuel
            j = x + 20 + 108

            ' Each cell spans 75 pixels starting at j. The value is centred 39 pixels in, the icon
            ' sits 23 pixels in, and j advances 23 + 52 = 75 to the next cell.
            txt = CStr(game.Data.LocObj(id).supply)
            txt2 = CStr(game.Data.LocTypeObj(loctype).maxSupply)
            If extraWindow = False Then
                txt = "?" : txt2 = "?"
            End If
            ss = g.MeasureString(txt, game.BradatroFont8b)
            ' Centres the text on the cell's midpoint by subtracting half its measured width.
            i = CInt(j + 39 - ss.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont8b, i, 79, Color.White, False)
            j += 23

            bm = BitmapStore.GetBitmap(game.ICONSUP2, 0)
            DrawMod.DrawSimple(g, bm, j, 58)
            ' The hover rectangle starts back at the cell's left edge (j - 23) and covers the full
            ' 75 by 50 cell.
            AddMouse(New Rectangle(j - 23, 51, 75, 1 + 49), "SUPPLY POINTS", "This Supply Dump has " & txt & " of its ideal " & txt2 & " Supply reserves.", 0, -1)
            j += 52


            txt = CStr(game.Data.LocObj(id).fuel)
            txt2 = CStr(game.Data.LocTypeObj(loctype).maxFuel)
            If extraWindow = False Then txt = "?" : txt2 = "?"
            ss = g.MeasureString(txt, game.BradatroFont8b)
            i = CInt(j + 39 - ss.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont8b, i, 79, Color.White, False)
            j += 23

            bm = BitmapStore.GetBitmap(game.ICONSU1, 0)
            DrawMod.DrawSimple(g, bm, j, 58)
            AddMouse(New Rectangle(j - 23, 51, 75, 1 + 49), "FUEL POINTS", "This Supply Dump has " & txt & " of its ideal " & txt2 & " Fuel reserves.", 0, -1)
            j += 52


            ' Structural and logistical-bonus cells appear only for supply-base location types;
            ' other types show just supply and fuel.
            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then

                txt = CStr(game.Data.LocObj(id).StructuralPts)
                txt2 = CStr(game.Data.LocTypeObj(loctype).StructuralPts)
                ' Shows current structural points as a rounded percentage of the type's ideal,
                ' e.g. 30 of 40 gives "75%".
                txt3 = CStr(CInt(100 * game.Data.LocObj(id).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts)) & "%"
                If extraWindow = False Then
                    txt = "?" : txt2 = "?" : txt3 = "?"
                End If
                ss = g.MeasureString(txt3, game.BradatroFont8b)
                i = CInt(j + 39 - ss.Width / 2)
                DrawMod.DrawTextColouredBradatro(g, txt3, game.BradatroFont8b, i, 79, Color.White, False)
                j += 23

                bm = BitmapStore.GetBitmap(game.ICONSTR, 0)
                DrawMod.DrawSimple(g, bm, j, 58)
                AddMouse(New Rectangle(j - 23, 51, 75, 1 + 49), "STRUCTURAL POINTS", "This Supply Dump has " & txt & " of its ideal " & txt2 & " Structural points.", 0, -1)
                j += 52


                'AP bonus
                txt = CStr(CInt(100 * (game.Data.LocObj(id).fuel / game.Data.LocTypeObj(loctype).maxFuel))) & "%"
                txt2 = CStr(CInt(100 * (game.Data.LocObj(id).supply / game.Data.LocTypeObj(loctype).maxSupply))) & "%"
                txt4 = CStr(CInt(100 * (game.Data.LocObj(id).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))) & "%"
                ' The bonus is the type's Logistical value scaled only by the structural ratio,
                ' e.g. 10 × 30/40 = 7.5, which CInt rounds to 8. The supply and fuel percentages
                ' appear only in the tooltip text.
                txt3 = "+" & CStr(CInt(game.Data.LocTypeObj(loctype).Logistical * (game.Data.LocObj(id).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts)))
                Dim ideal As String = CStr(game.Data.LocTypeObj(loctype).Logistical)

                ' On a single-line If, every colon-separated assignment is conditional, so all
                ' five values become "?".
                If extraWindow = False Then txt = "?" : txt2 = "?" : txt3 = "?" : txt4 = "?" : ideal = "?"
                ss = g.MeasureString(txt3, game.BradatroFont8b)
                i = CInt(j + 39 - ss.Width / 2)
                DrawMod.DrawTextColouredBradatro(g, txt3, game.BradatroFont8b, i, 79, Color.White, False)
                j += 23

                bm = BitmapStore.GetBitmap(game.ICONAP1, 0)
                DrawMod.DrawSimple(g, bm, j, 58)
                AddMouse(New Rectangle(j - 23, 51, 75, 1 + 49), "LOGISTICAL BONUS", "This Supply Dump gives " & txt3 & " of its ideal +" & ideal & " AP of Logistical Bonus. This is because the base has " & txt2 & " Supply reserves and " & txt & " Fuel reserves. Structural Points are at " & txt4 & ".", 0, -1)
                j += 52
            End If
            ' i becomes the left edge of the first mode button in the row below the header.
            i = x + 22
        End If


#If EDITOR = False Then
        ' The buttons and stat lists are compiled only when EDITOR is False and drawn only when
        ' extraWindow is True.
        If extraWindow = True Then
            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then

                ' Five mode buttons 75 pixels wide, placed 83 pixels apart, so button 5 starts at
                ' x + 22 + 332. The loop index ii equals the supplyBaseMode value the button
                ' represents.
                For ii = 1 To 5
                    Dim col4, col5 As Color
                    col4 = game.BradatroCol1
                    col5 = game.BradatroCol2
                    col = Color.White

                    ' Buttons other than the current mode are dimmed. The dimming is stronger
                    ' (-130/-150) when the mode is fixed, and milder (-70) otherwise.
                    If game.Data.LocObj(id).supplyBaseFixed > 0 Then  ' dark it
                        If ii <> game.Data.LocObj(id).supplyBaseMode Then
                            col4 = DrawMod.LightenColor(col4, -130)
                            col5 = DrawMod.LightenColor(col5, -130)
                            col = DrawMod.LightenColor(col, -150)
                        End If
                    Else
                        If ii <> game.Data.LocObj(id).supplyBaseMode Then
                            col4 = DrawMod.LightenColor(col4, -70)
                            col5 = DrawMod.LightenColor(col5, -70)
                            col = DrawMod.LightenColor(col, -70)
                        End If
                    End If
                    DrawMod.DrawBlockGradient2(g, i, 110, 75, 100 - 1, col4, col5)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, i, 110, 75, 100, -1, -1)
                    txt = ""

                    If ii = 1 Then
                        txt = "Regular" : txt2 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    End If
                    If ii = 2 Then
                        txt = "Build-Up" : txt2 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    End If
                    If ii = 3 Then
                        txt = "Deplete" : txt2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be used by your Units."
                    End If
                    If ii = 4 Then
                        txt = "Evacuate" : txt2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    End If
                    If ii = 5 Then
                        txt = "Destroy" : txt2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be destroyed."
                    End If

                    ss = g.MeasureString(txt, game.BradatroFont8b)
                    j = CInt(i + 37 - ss.Width / 2)
                    DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont8b, j, 120, col, False)

                    ' A flag icon marks the button of the active mode.
                    If ii = game.Data.LocObj(id).supplyBaseMode Then
                        bm = BitmapStore.GetBitmap(game.ICONFLAG, 0) : DrawMod.DrawSimple(g, bm, i + 24, 140)
                    End If

                    ' "FIXED" is written only under the active mode's button, and only when
                    ' supplyBaseFixed is positive.
                    If game.Data.LocObj(id).supplyBaseFixed > 0 And ii = game.Data.LocObj(id).supplyBaseMode Then
                        txt3 = "FIXED"
                        ss = g.MeasureString(txt3, game.BradatroFont8b)
                        j = CInt(i + 37 - ss.Width / 2)
                        DrawMod.DrawTextColouredBradatro(g, txt3, game.BradatroFont8b, j, 182, col, False)
                    End If


                    ' A click on an available button reports code 200 + mode, e.g. 203 for
                    ' Deplete. The active mode, and every button while the mode is fixed, get -1
                    ' instead.
                    test = 200 + ii
                    If ii = game.Data.LocObj(id).supplyBaseMode Then test = -1
                    If game.Data.LocObj(id).supplyBaseFixed > 0 Then test = -1

                    ' Each button's region carries its upper-cased label as the title and its
                    ' explanation as the tooltip text.
                    If markPic = True Then
                        AddMouse(New Rectangle(i, 110, 75, 1 + 99), txt.ToUpper, txt2, test, -1)
                    End If

                    i += 83
                Next ii
            End If

            ' Recomputes the centred offset, then moves 460 pixels right to the stats column
            ' beside the header box.
            x = CInt((w - 1024) / 2)
            x += 460

            ' Rows are label/value pairs; the same ListClass collects supply-base rows and, for
            ' supply-source types, off-map rows.
            Dim list = New ListClass
            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, x + 7, 11, Color.White, False)

            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                txt = game.Data.LocObj(id).supply.ToString : list.add("Supply reserves", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuel.ToString : list.add("Fuel reserves", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyIn.ToString & "/" & game.Data.LocObj(id).supplyReq.ToString : list.add("Supply In/Req", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelIn.ToString & "/" & game.Data.LocObj(id).fuelReq.ToString : list.add("Fuel In/Req", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyOutUnits.ToString : list.add("Supply to Units", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelOutUnits.ToString : list.add("Fuel to Units", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyEvacuated.ToString : list.add("Supply evacuated", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelEvacuated.ToString : list.add("Fuel evacuated", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyDestroyed.ToString : list.add("Supply destroyed", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelDestroyed.ToString : list.add("Fuel destroyed", -1, txt, "", "", "", -1, Nothing, -1)
            End If
            ' A type flagged as both base and source gets both sets of rows in one list.
            If game.Data.LocTypeObj(loctype).isSupplySource = True Then
                txt = game.Data.LocObj(id).supply.ToString : list.add("Supply reserves Off-Map", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuel.ToString : list.add("Fuel reserves Off Map", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyIn.ToString : list.add("Supply In", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelIn.ToString : list.add("Fuel In", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyOutUnits.ToString : list.add("Supply to Units", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelOutUnits.ToString : list.add("Fuel to Units", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).supplyEvacuated.ToString : list.add("Supply evacuated", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocObj(id).fuelEvacuated.ToString : list.add("Fuel evacuated", -1, txt, "", "", "", -1, Nothing, -1)
            End If
            ' The list is rendered to a bitmap, drawn at y 29 under its heading, and the renderer
            ' is disposed straight after painting.
            Dim listPic = New ListSubPartClass(list, 0 + 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x, 16 + 13, True, Nothing, 16, False, False)
            bm = listPic.Paint : DrawMod.DrawSimple(g, bm, x, 29) : listPic.Dispose()
            ' A fresh list is needed so the type-stats panel does not repeat the rows above.
            list = New ListClass
            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then

                ' The type-stats panel sits 285 pixels right of the supply-stats panel.
                x += 285

                DrawMod.DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", game.BradatroFont8b, x + 7, 11, Color.White, False)

                txt = CStr(game.Data.LocTypeObj(loctype).maxSupply) : list.add("Max Supply reserve", -1, txt, "", "", "", -1, Nothing, -1)
                txt = CStr(game.Data.LocTypeObj(loctype).maxFuel) : list.add("Max Fuel reserve", -1, txt, "", "", "", -1, Nothing, -1)
                txt = CStr(game.Data.LocTypeObj(loctype).Logistical) : list.add("Max Logistical bonus", -1, txt, "", "", "", -1, Nothing, -1)
                txt = CStr(game.Data.LocTypeObj(loctype).StructuralPts) : list.add("Ideal Structural points", -1, txt, "", "", "", -1, Nothing, -1)
                txt = CStr(game.Data.LocTypeObj(loctype).AutoRecoverPts) : list.add("Auto-Repair", -1, txt, "", "", "", -1, Nothing, -1)
                ' Supply range is shown in AP, while evacuate and destroy limits are shown as
                ' per-turn percentages.
                txt = game.Data.LocTypeObj(loctype).supplyRange.ToString & " AP" : list.add("Supply Range", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocTypeObj(loctype).maxEvacuate.ToString & "%" : list.add("Max Evacuate per Turn", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.LocTypeObj(loctype).maxDestroy.ToString & "%" : list.add("Max Destroy per Turn", -1, txt, "", "", "", -1, Nothing, -1)

                listPic = New ListSubPartClass(list, 0 + 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x, 16 + 13, True, Nothing, 16, False, False)
                bm = listPic.Paint : DrawMod.DrawSimple(g, bm, x, 29) : listPic.Dispose()

            End If
        End If
#End If


    End Sub

End Class
