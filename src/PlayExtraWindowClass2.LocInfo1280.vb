' Draws the 1280-wide information panel for the location on the selected hex of map 0. A framed
' header shows the location picture, its name and its type name, followed by value columns for
' supply, fuel and, for supply bases, structure and logistical bonus. When the viewer may see the
' location's values, five supply-base mode buttons and up to two stat lists are drawn below and to
' the right. Every readout also registers a hover rectangle through AddMouse, and only the mode
' buttons pass an action code. Ownership by the regime whose turn it is decides whether values are
' hidden as "?" and whether mode buttons get hover regions at all.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Exits without drawing anything when no hex is selected (SelectX is -1) or the selected hex
    ''' holds no location (Location2 is -1), so callers can invoke it on every repaint.
    ''' </summary>
    Public Sub DrawLocInfo1280(ByVal g As Graphics)
        Dim Name, Txt As String
        Dim i, c, t, Add As Integer
        Dim canOrder As Boolean
        Dim FOW As Boolean
        Dim LocNr As Integer
        Dim SizeF As New SizeF
        Dim LocType As Integer
        Dim ListPart As ListSubPartClass
        Dim col1, col2, col3 As Color


        LocNr = -1
        LocType = -1
        canOrder = True
        FOW = True

        If game.SelectX = -1 Then Exit Sub
        ' Only map 0 is consulted, whatever map the selection came from.
        LocNr = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
        If LocNr = -1 Then Exit Sub
        LocType = game.Data.LocObj(LocNr).Type

        ' Ownership alone sets both flags: the owner sees real values and may order, and every
        ' other regime gets fogged values and no orders.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
            canOrder = True
            FOW = False
        Else
            canOrder = False
            FOW = True
        End If
        ' With fog of war off, other regimes' values are shown, but canOrder stays False, so their
        ' modes still cannot be changed.
        If Me.game.Data.FOWOn = False Then FOW = False

        'draw name

        Dim firstx1 As Integer = (w - 1280) / 2
        ' The centred offset is overwritten, so the header always starts at x 33 whatever the
        ' window width is.
        firstx1 = 0
        firstx1 += 33
        DrawMod.DrawBlockGradient2(g, firstx1 + 20, 5, 409, 99, Me.game.bradatroCol1, Me.game.bradatroCol2)
        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, firstx1 + 20, 5, 410, 100, -1, -1)
        Dim LocPic As Integer = Me.game.Data.LocTypeObj(LocType).SmallGraphic
        ' The location picture is a strip of 128-pixel frames, and supplyBaseMode picks the frame.
        Dim LocPicMode As Integer = Me.game.Data.LocObj(LocNr).supplyBaseMode
        ' A base in mode 1 whose supply and fuel are both at or above the type maximums falls back
        ' to frame 0. For example, 500/500 supply and 300/300 fuel draws source x 0 instead of
        ' 128.
        If LocPicMode = 1 Then
            If Me.game.Data.LocObj(LocNr).supply >= Me.game.Data.LocTypeObj(LocType).maxSupply Then
                If Me.game.Data.LocObj(LocNr).fuel >= Me.game.Data.LocTypeObj(LocType).maxFuel Then
                    LocPicMode = 0
                End If
            End If
        End If
        ' Under fog the picture always uses frame 0, so the base's mode cannot be read from the
        ' image.
        If FOW = True Then
            LocPicMode = 0
        End If
        ' Source x is 128 times the frame number, so mode 2 reads from x 256.
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(Me.game.Data.SmallPicNr(LocPic), 1), New Rectangle(128 * LocPicMode, 0, 128, 96), New Rectangle(firstx1 + 10, 5, 128, 96))
        Name = Me.game.Data.LocObj(LocNr).Name
        DrawMod.DrawTextColouredBradatro(g, Name, Me.game.bradatroFont8b, firstx1 + 20 + 108, 10, Color.White, False)
        Name = Me.game.Data.LocTypeObj(LocType).Name
        DrawMod.DrawTextColouredBradatro(g, Name, Me.game.bradatroFont13, firstx1 + 20 + 108, 30, Color.White, False)

        ' Draws a horizontal divider at y 50 and then vertical bars at t = 128, 203, 278 and 353.
        ' The loop stops once t reaches 428, leaving 75-pixel columns that match the value columns
        ' below.
        t = 128
        DrawMod.DrawBlock(g, firstx1 + t, 50, 300, 2, Me.game.bradatroCol3.R, Me.game.bradatroCol3.G, Me.game.bradatroCol3.B, 255)
        Do
            DrawMod.DrawBlockGradient2(g, firstx1 + t, 51, 2, 51, Me.game.bradatroCol3, Me.game.bradatroCol2)
            t += 75
        Loop Until t >= 370

        '-----supply
        i = firstx1 + 20 + 108
        Dim supply, maxsupply As String
        Dim cc As Color
        ' The numbers are converted implicitly to strings, so under fog the same variables can
        ' hold "?".
        supply = Me.game.Data.LocObj(LocNr).supply
        maxsupply = Me.game.Data.LocTypeObj(LocType).maxSupply
        If FOW = True Then
            supply = "?"
            maxsupply = "?"
        End If
        cc = Color.White
        SizeF = g.MeasureString(supply, Me.game.bradatroFont8b)
        ' Centres the value text on column offset 39. A 20-pixel-wide value in the first column
        ' starts at 161 + 39 - 10 = 190.
        t = CInt(i + 39 - (SizeF.Width / 2.0F))
        DrawMod.DrawTextColouredBradatro(g, supply, Me.game.bradatroFont8b, t, 79, cc, False)
        i += 23
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Me.game.ICONSUP2, 0), i, 58)
        ' After i was advanced by 23, the hover rectangle starts at i - 23, which is the column's
        ' left edge, and covers the full 75x50 cell.
        Me.AddMouse(New Rectangle(i - 23, 51, 75, 50), "SUPPLY POINTS", "This Supply Dump has " & supply & " of its ideal " & maxsupply & " Supply reserves.", 0, -1)
        i += 52
        '-----fuel
        supply = Me.game.Data.LocObj(LocNr).fuel
        maxsupply = Me.game.Data.LocTypeObj(LocType).maxFuel
        If FOW = True Then
            supply = "?"
            maxsupply = "?"
        End If
        cc = Color.White
        SizeF = g.MeasureString(supply, Me.game.bradatroFont8b)
        t = CInt(i + 39 - (SizeF.Width / 2.0F))
        DrawMod.DrawTextColouredBradatro(g, supply, Me.game.bradatroFont8b, t, 79, cc, False)
        i += 23
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Me.game.ICONSU1, 0), i, 58)
        Me.AddMouse(New Rectangle(i - 23, 51, 75, 50), "FUEL POINTS", "This Supply Dump has " & supply & " of its ideal " & maxsupply & " Fuel reserves.", 0, -1)
        i += 52
        ' Structure and logistical-bonus columns exist only for supply-base types, so other
        ' locations show just two columns.
        If Me.game.Data.LocTypeObj(LocType).isSupplyBase = True Then
            'STRUCTURAL PTS
            supply = Me.game.Data.LocObj(LocNr).StructuralPts
            maxsupply = Me.game.Data.LocTypeObj(LocType).StructuralPts
            ' Shows the current structural points as a rounded percentage of the type's ideal. For
            ' example, 30 of 40 gives "75%".
            Dim max As String = CInt(100 * Me.game.Data.LocObj(LocNr).StructuralPts / Me.game.Data.LocTypeObj(LocType).StructuralPts).ToString & "%"
            If FOW = True Then
                supply = "?"
                maxsupply = "?"
                max = "?"
            End If
            cc = Color.White
            SizeF = g.MeasureString(max, Me.game.bradatroFont8b)
            t = CInt(i + 39 - (SizeF.Width / 2.0F))
            DrawMod.DrawTextColouredBradatro(g, max, Me.game.bradatroFont8b, t, 79, cc, False)
            i += 23
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Me.game.ICONSTR, 0), i, 58)
            Me.AddMouse(New Rectangle(i - 23, 51, 75, 50), "STRUCTURAL POINTS", "This Supply Dump has " & supply & " of its ideal " & maxsupply & " Structural points.", 0, -1)
            i += 52
            '-------
            supply = CInt(100 * (Me.game.Data.LocObj(LocNr).fuel / Me.game.Data.LocTypeObj(LocType).maxFuel)).ToString & "%"
            maxsupply = CInt(100 * (Me.game.Data.LocObj(LocNr).supply / Me.game.Data.LocTypeObj(LocType).maxSupply)).ToString & "%"
            Dim max2 As String = CInt(100 * (Me.game.Data.LocObj(LocNr).StructuralPts / Me.game.Data.LocTypeObj(LocType).StructuralPts)).ToString & "%"
            ' The shown bonus is the type's Logistical value scaled by the structural fraction.
            ' For example, Logistical 12 at 30/40 structure gives "+9".
            max = "+" & CInt(Me.game.Data.LocTypeObj(LocType).Logistical * (Me.game.Data.LocObj(LocNr).StructuralPts / Me.game.Data.LocTypeObj(LocType).StructuralPts)).ToString
            Dim max3 As String = Me.game.Data.LocTypeObj(LocType).Logistical.ToString
            If FOW = True Then
                supply = "?"
                maxsupply = "?"
                max = "?"
                max2 = "?"
                max3 = "?"
            End If
            cc = Color.White
            SizeF = g.MeasureString(max, Me.game.bradatroFont8b)
            t = CInt(i + 39 - (SizeF.Width / 2.0F))
            DrawMod.DrawTextColouredBradatro(g, max, Me.game.bradatroFont8b, t, 79, cc, False)
            i += 23
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Me.game.ICONAP1, 0), i, 58)
            ' max3 is the unscaled type value, so the tooltip contrasts the current bonus with the
            ' ideal one.
            Me.AddMouse(New Rectangle(i - 23, 51, 75, 50), "LOGISTICAL BONUS", "This Supply Dump gives " & max & " of its ideal +" & max3 & " AP of Logistical Bonus." & _
                        " This is because the base has " & maxsupply & " Supply reserves and " & supply & " Fuel reserves." & _
                        " Structural Points are at " & max2 & ".", 0, -1)
            i += 52
        End If
        ' Mode buttons start just inside the header's left edge and are laid out left to right.
        t = firstx1 + 22
        '----------------------
        If FOW = False Then
            If Me.game.Data.LocTypeObj(LocType).isSupplyBase = True Then
                For c = 1 To 5
                    col1 = Me.game.bradatroCol1
                    col2 = Me.game.bradatroCol2
                    col3 = Color.White
                    ' On a fixed base the unselected modes are darkened more strongly (-130 for
                    ' the background, -150 for the text) than on a free base (-70), so they look
                    ' unavailable.
                    If Me.game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then
                        If c <> Me.game.Data.LocObj(LocNr).supplyBaseMode Then
                            col1 = DrawMod.LightenColor(col1, -130)
                            col2 = DrawMod.LightenColor(col2, -130)
                            col3 = DrawMod.LightenColor(col3, -150)
                        End If
                    Else
                        If c <> Me.game.Data.LocObj(LocNr).supplyBaseMode Then
                            col1 = DrawMod.LightenColor(col1, -70)
                            col2 = DrawMod.LightenColor(col2, -70)
                            col3 = DrawMod.LightenColor(col3, -70)
                        End If
                    End If
                    ' Each button is a 75x100 gradient block with a frame, at y 110 below the
                    ' header.
                    DrawMod.DrawBlockGradient2(g, t, 110, 75, 99, col1, col2)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, t, 110, 75, 100, -1, -1)
                    Name = ""
                    If c = 1 Then Name = "Regular"
                    If c = 2 Then Name = "Build-Up"
                    If c = 3 Then Name = "Deplete"
                    If c = 4 Then Name = "Evacuate"
                    If c = 5 Then Name = "Destroy"
                    SizeF = g.MeasureString(Name, Me.game.bradatroFont8b)
                    ' Centres the mode name on the button's offset 37.
                    i = CInt(t + 37 - (SizeF.Width / 2.0F))
                    DrawMod.DrawTextColouredBradatro(g, Name, Me.game.bradatroFont8b, i, 120, col3, False)
                    ' A flag icon marks the base's current mode.
                    If c = Me.game.Data.LocObj(LocNr).supplyBaseMode Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Me.game.ICONFLAG, 0), t + 24, 140)
                    End If
                    ' "FIXED" appears only under the current mode's flag, and only when the mode
                    ' is locked.
                    If Me.game.Data.LocObj(LocNr).supplyBaseFixed > 0 And c = Me.game.Data.LocObj(LocNr).supplyBaseMode Then
                        Txt = "FIXED"
                        SizeF = g.MeasureString(Txt, Me.game.bradatroFont8b)
                        i = CInt(t + 37 - (SizeF.Width / 2.0F))
                        DrawMod.DrawTextColouredBradatro(g, Txt, Me.game.bradatroFont8b, i, 182, col3, False)
                    End If

                    ' The action code is 200 plus the mode number, so "Deplete" carries 203. The
                    ' current mode and every button of a fixed base get -1 instead, so they carry
                    ' no action.
                    Add = 200 + c
                    If c = Me.game.Data.LocObj(LocNr).supplyBaseMode Then
                        Add = -1
                    End If
                    If Me.game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then
                        Add = -1
                    End If
                    ' The supply variable is reused here as the tooltip text for the mode being
                    ' drawn.
                    If c = 1 Then
                        supply = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    End If
                    If c = 2 Then
                        supply = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    End If
                    If c = 3 Then
                        supply = "The Supply Base has not Logistical function. Its Supply and Fuel will be used by your Units."
                    End If
                    If c = 4 Then
                        supply = "The Supply Base has not Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    End If
                    If c = 5 Then
                        supply = "The Supply Base has not Logistical function. Its Supply and Fuel will be destroyed."
                    End If
                    ' Hover regions, and with them the action codes, are registered only for the
                    ' owner. With fog of war off, a foreign base shows its buttons with no
                    ' tooltips.
                    If canOrder = True Then
                        Me.AddMouse(New Rectangle(t, 110, 75, 100), Name.ToUpper, supply, Add, -1)
                    End If
                    ' Buttons are 75 wide with an 8-pixel gap between them.
                    t += 83
                Next
            End If

            '----------------------
            t = 700

            'draw stats

            Dim ListC As New ListClass
            ' The stats column starts at a fixed x of 700, independent of firstx1.
            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", Me.game.bradatroFont8b, t + 7, 11, Color.White, False)
            ' A type flagged as both supply base and supply source gets both groups of rows
            ' appended to the same list.
            If Me.game.Data.LocTypeObj(LocType).isSupplyBase = True Then
                Txt = Me.game.Data.LocObj(LocNr).supply.ToString
                ListC.add("Supply reserves", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuel.ToString
                ListC.add("Fuel reserves", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyIn.ToString & "/" & Me.game.Data.LocObj(LocNr).supplyReq.ToString
                ListC.add("Supply In/Req", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelIn.ToString & "/" & Me.game.Data.LocObj(LocNr).fuelReq.ToString
                ListC.add("Fuel In/Req", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyOutUnits.ToString
                ListC.add("Supply to Units", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelOutUnits.ToString
                ListC.add("Fuel to Units", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyEvacuated.ToString
                ListC.add("Supply evacuated", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelEvacuated.ToString
                ListC.add("Fuel evacuated", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyDestroyed.ToString
                ListC.add("Supply destroyed", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelDestroyed.ToString
                ListC.add("Fuel destroyed", -1, Txt, "", "", "", -1, Nothing, -1)
            End If
            ' For supply sources the reserves are labelled off-map, and In has no Req counterpart,
            ' unlike supply bases.
            If Me.game.Data.LocTypeObj(LocType).isSupplySource = True Then
                Txt = Me.game.Data.LocObj(LocNr).supply.ToString
                ListC.add("Supply reserves Off-Map", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuel.ToString
                ListC.add("Fuel reserves Off Map", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyIn.ToString
                ListC.add("Supply In", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelIn.ToString
                ListC.add("Fuel In", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyOutUnits.ToString
                ListC.add("Supply to Units", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelOutUnits.ToString
                ListC.add("Fuel to Units", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).supplyEvacuated.ToString
                ListC.add("Supply evacuated", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocObj(LocNr).fuelEvacuated.ToString
                ListC.add("Fuel evacuated", -1, Txt, "", "", "", -1, Nothing, -1)
            End If
            ' The list is rendered to its own bitmap, copied onto g at the same position, and
            ' disposed at once. No list part outlives this call.
            ListPart = New ListSubPartClass(ListC, 10, 270, -1, Me.game, False, "", False, False, 0, True, 60, False, Me.OwnBitmap, t, 29, True, Nothing, 16, False, False)
            DrawMod.DrawSimple(g, ListPart.Paint(), t, 29)
            ListPart.Dispose()

            '-------------------------

            ListC = New ListClass
            If Me.game.Data.LocTypeObj(LocType).isSupplyBase = True Then
                ' The type-stats column sits 285 pixels to the right of the supply-stats column,
                ' at x 985.
                t += 285
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", Me.game.bradatroFont8b, t + 7, 11, Color.White, False)
                ' Type values are converted implicitly to strings. Range and the per-turn limits
                ' get " AP" and "%" suffixes further down.
                Txt = Me.game.Data.LocTypeObj(LocType).maxSupply
                ListC.add("Max Supply reserve", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).maxFuel
                ListC.add("Max Fuel reserve", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).Logistical
                ListC.add("Max Logistical bonus", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).StructuralPts
                ListC.add("Ideal Structural points", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).AutoRecoverPts
                ListC.add("Auto-Repair", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).supplyRange.ToString & " AP"
                ListC.add("Supply Range", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).maxEvacuate.ToString & "%"
                ListC.add("Max Evacuate per Turn", -1, Txt, "", "", "", -1, Nothing, -1)
                Txt = Me.game.Data.LocTypeObj(LocType).maxDestroy.ToString & "%"
                ListC.add("Max Destroy per Turn", -1, Txt, "", "", "", -1, Nothing, -1)
                ListPart = New ListSubPartClass(ListC, 10, 270, -1, Me.game, False, "", False, False, 0, True, 60, False, Me.OwnBitmap, t, 29, True, Nothing, 16, False, False)
                DrawMod.DrawSimple(g, ListPart.Paint(), t, 29)
                ListPart.Dispose()
            End If
        End If

    End Sub

End Class
