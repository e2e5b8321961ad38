' Draws the extra panels of the play window: the unit icons on the selected hex, and the
' event-driven extra tab. OtherUnits reads the selected hex on the selected map and lays out up to
' 16 visible units as clickable icons. It uses one of three layouts: OtherUnits1280 when
' RuleVar(701) and left/right-click mode are both on, a 4-row panel when Product > 6 and
' RuleVar(410) > 0, and a 2-row panel otherwise. DrawViewModeExtra runs a scenario event chosen by
' tab number and shows its output as a sub part, or lists item totals for the selected location.
' Both add tooltip areas through AddMouse, and the extra tab stores its sub part ids in extraTabId
' and smallTabId.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws the icon panel for units on the selected hex. It does nothing unless a hex is selected
    ''' and that hex has LandscapeType and SpriteNr above -1.
    ''' </summary>
    Public Sub OtherUnits(g As Graphics)
        ' VB's And evaluates both sides, so RuleVar(701) and the click-mode flag are both read
        ' every time. The 1280 layout is used only when both are on.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            OtherUnits1280(g)
        Else
            ' Several of these locals, and w, are declared here but play no part in the drawing
            ' below.
            Dim q, a, b, c, w, Counter, e As Integer
            w = 0

            ' A SelectX of -1 means no hex is selected. Every HexObj lookup below depends on it,
            ' so the method must return first.
            If game.SelectX = -1 Then Exit Sub


            e = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType

            Dim LocNr, SStealth As Integer
            ' SpriteNr is read here because the panel is drawn only when both it and the landscape
            ' type are above -1.
            Dim SpriteNr As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr

            Dim TurnName As String
            Dim HideIt As Boolean

            'UNITS ARE HERE NOW - LOOK AT THEM


            SStealth = -1
            ' LocNr is a running slot index that starts at -1, so the first visible unit it counts
            ' lands at 0.
            LocNr = -1

            ' UnitCounter is treated as the last valid index of UnitList, so the loop runs 0 To b
            ' inclusive. Capping it at 15 limits the panel to 16 entries, which is what the slot
            ' rows below can hold.
            b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            If b > 15 Then b = 15

            For c = 0 To b
                ' This pass only counts the units the current regime can see. Its result is copied
                ' into q2 at the start of each layout and then overwritten before use, so the
                ' drawing passes number their icons independently.
                Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(c)
                If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 Then
                    LocNr += 1
                End If
            Next

            'PLAYER CAN SEE UNITS
            If e > -1 And SpriteNr > -1 Then
                Dim y, x, q2 As Integer
                ' This is the wide layout: 4 rows of 4 icons, 48 pixels apart, in a 220 by 210
                ' panel.
                If game.Data.Product > 6 And game.Data.RuleVar(410) > 0 Then
                    ' The panel is centred on a 1280 area and shifted 250 pixels left. For w =
                    ' 1800, x = (1800-1280)/2 - 250 = 10, so the panel starts at x = 30.
                    x = CInt((Me.w - 1280) / 2 - 250)

                    DrawMod.DrawLeather(g, x + 20, 10, 220, 210)
                    DrawMod.DrawBlockGradient2(g, x + 20, 10, 209, 199, game.MarcCol1, game.MarcCol2)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, x + 20, 10, 210, 200, -1, -1)

                    q2 = LocNr
                    ' LocNr is reset so this pass gives each visible unit a slot from 0 upward.
                    ' Hidden units take no slot, so no gaps appear.
                    LocNr = -1
                    b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                    If b > 15 Then b = 15

                    For c = 0 To b
                        Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(c)
                        If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 Then
                            LocNr += 1
                            ' Each group of 4 slots is one row; rows sit at y = 15, 60, 105 and
                            ' 150. For example, LocNr 6 falls in the second row at column 6 - 4 =
                            ' 2, giving x + 30 + 96 and q2 = 60. Note that the variable y holds
                            ' the horizontal position and q2 the vertical one.
                            If LocNr <= 3 Then
                                y = x + 30 + (LocNr) * 48
                                q2 = 15
                            ElseIf LocNr <= 7 Then
                                y = x + 30 + (LocNr - 4) * 48
                                q2 = 60
                            ElseIf LocNr <= 11 Then
                                y = x + 30 + (LocNr - 8) * 48
                                q2 = 105
                            Else
                                y = x + 30 + (LocNr - 12) * 48
                                q2 = 150
                            End If

                            HideIt = False
                            ' The unit that is already selected is drawn with the HideIt flag set.
                            ' It also gets the "SELECTED UNIT" tooltip instead of "OTHER UNIT".
                            If game.EditObj.UnitSelected = Counter Then HideIt = True

                            game.CustomBitmapObj.DrawUnit(Counter, HideIt, g, y, q2, True, -1, -1, -1, False, -1)


                            ' In round 0 the tooltip lists the unit name and, if it has a
                            ' historical unit, that unit's name and ID. These entries carry -1 as
                            ' their value. In later rounds the entry carries 10000 + the unit
                            ' index as its value.
                            If game.Data.Round = 0 Then
                                TurnName = game.Data.UnitObj(Counter).Name
                                TurnName &= vbCrLf
                                If game.Data.UnitObj(Counter).Historical > -1 Then
                                    TurnName &= game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).Name
                                    TurnName &= vbCrLf
                                    TurnName &= "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).ID.ToString
                                    TurnName &= vbCrLf
                                End If
                                AddMouse(New Rectangle(y, q2, 37, 37), "UNIT INFO", TurnName, -1, -1)

                            Else
                                If game.EditObj.UnitSelected = Counter Then
                                    AddMouse(New Rectangle(y, q2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + Counter, -1)
                                Else
                                    AddMouse(New Rectangle(y, q2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + Counter, -1)

                                End If
                            End If
                        End If
                    Next
                Else

                    ' This is the default layout: a 420 by 110 panel centred on a 1024 area,
                    ' holding two rows of 8 icons, 48 pixels apart.
                    x = CInt((Me.w - 1024) / 2)

                    DrawMod.DrawLeather(g, x + 20, 110, 420, 110)
                    DrawMod.DrawBlockGradient2(g, x + 20, 110, 409, 99, game.MarcCol1, game.MarcCol2)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, x + 20, 110, 410, 100, -1, -1)

                    q2 = LocNr
                    LocNr = -1
                    b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                    If b > 15 Then b = 15

                    ' Checked marks UnitList positions that have already been drawn. The passenger
                    ' pass can draw a unit before the outer loop reaches it, and this stops that
                    ' unit from being drawn twice. Only indices 0 to 15 are ever used.
                    Dim Checked(99) As Boolean

                    For c = 0 To b
                        Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(c)
                        If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 And Checked(c) = False Then

                            ' Own units attached to something are skipped here. They appear only
                            ' in the passenger pass below, directly after their transport. An own
                            ' attached unit whose transport is not listed, or whose transport has
                            ' TransportCounter of -1, is not drawn.
                            If game.Data.UnitObj(Counter).attachedTo = -1 Or game.Data.UnitObj(Counter).Regime <> game.Data.Turn Then
                                LocNr += 1
                                Checked(c) = True
                                ' Slots 0 to 7 go in the top row (q2 = 118) and slots 8 to 15 in
                                ' the second row (q2 = 162). For example, LocNr 9 gives x + 30 +
                                ' (9 - 8) * 48 = x + 78 on the lower row.
                                If LocNr <= 7 Then
                                    y = x + 30 + (LocNr) * 48
                                    q2 = 118
                                Else
                                    y = x + 30 + (LocNr - 8) * 48
                                    q2 = 162
                                End If
                                HideIt = False
                                If game.EditObj.UnitSelected = Counter Then HideIt = True

                                ' An own unit with TransportCounter above -1 gets a 48 by 44
                                ' backing block behind its icon. Its passengers get the same
                                ' block, so the group reads as one.
                                If game.Data.UnitObj(Counter).TransportCounter > -1 And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                                    DrawMod.DrawBlock(g, y - 4, q2 - 4, 48, 44, 255, 255, 255, 100)
                                End If

                                game.CustomBitmapObj.DrawUnit(Counter, HideIt, g, y, q2, True, -1, -1, -1, False, -1)


                                If game.Data.Round = 0 Then
                                    TurnName = game.Data.UnitObj(Counter).Name
                                    TurnName &= vbCrLf
                                    If game.Data.UnitObj(Counter).Historical > -1 Then
                                        TurnName &= game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).Name
                                        TurnName &= vbCrLf
                                        TurnName &= "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).ID.ToString
                                        TurnName &= vbCrLf
                                    End If
                                    AddMouse(New Rectangle(y, q2, 37, 37), "UNIT INFO", TurnName, -1, -1)
                                Else

                                    If game.EditObj.UnitSelected = Counter Then
                                        AddMouse(New Rectangle(y, q2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + Counter, -1)
                                    Else
                                        AddMouse(New Rectangle(y, q2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + Counter, -1)

                                    End If
                                End If

                                ' After an own transport is drawn, the whole hex list is scanned
                                ' again from index 0. This places its passengers in the slots
                                ' right after it, even when they come earlier in UnitList.
                                If game.Data.UnitObj(Counter).TransportCounter > -1 And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                                    Dim transportpassenger As Integer = Counter
                                    ' The inner loop reuses a and overwrites Counter. The outer
                                    ' loop reassigns Counter from UnitList(c) on its next step, so
                                    ' its own position is not lost.
                                    For a = 0 To b
                                        Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
                                        If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 And Checked(a) = False Then
                                            ' A unit counts as a passenger only if it is attached
                                            ' to this transport and belongs to the current regime.
                                            If game.Data.UnitObj(Counter).attachedTo = transportpassenger And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                                                LocNr += 1
                                                Checked(a) = True
                                                If LocNr <= 7 Then
                                                    y = x + 30 + (LocNr) * 48
                                                    q2 = 118
                                                Else
                                                    y = x + 30 + (LocNr - 8) * 48
                                                    q2 = 162
                                                End If
                                                HideIt = False
                                                If game.EditObj.UnitSelected = Counter Then HideIt = True
                                                ' Passengers always get the backing block, matching
                                                ' the one drawn behind their transport.
                                                DrawMod.DrawBlock(g, y - 4, q2 - 4, 48, 44, 255, 255, 255, 100)
                                                game.CustomBitmapObj.DrawUnit(Counter, HideIt, g, y, q2, True, -1, -1, -1, False, -1)

                                                If game.Data.Round = 0 Then
                                                    TurnName = game.Data.UnitObj(Counter).Name
                                                    TurnName &= vbCrLf
                                                    If game.Data.UnitObj(Counter).Historical > -1 Then
                                                        TurnName &= game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).Name
                                                        TurnName &= vbCrLf
                                                        TurnName &= "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).ID.ToString
                                                        TurnName &= vbCrLf
                                                    End If
                                                    AddMouse(New Rectangle(y, q2, 37, 37), "UNIT INFO", TurnName, -1, -1)
                                                Else

                                                    If game.EditObj.UnitSelected = Counter Then
                                                        AddMouse(New Rectangle(y, q2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + Counter, -1)
                                                    Else
                                                        AddMouse(New Rectangle(y, q2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + Counter, -1)

                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compact version of the default layout, used in left/right-click mode. It uses the same
    ''' transport and passenger grouping and the same tooltip rules, but with a fixed left edge and
    ''' 43-pixel spacing.
    ''' </summary>
    Public Sub OtherUnits1280(g As Graphics)
        Dim q, a, b, c, w, Counter, e As Integer
        w = 0

        ' Same guard as in OtherUnits: no hex is selected, so there is nothing to draw.
        If game.SelectX = -1 Then Exit Sub


        e = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType

        Dim LocNr, SStealth As Integer
        Dim SpriteNr As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr

        Dim TurnName As String
        Dim HideIt As Boolean

        'UNITS ARE HERE NOW - LOOK AT THEM


        SStealth = -1
        LocNr = -1

        ' The cap of 15 again limits the panel to 16 icons, which fills both 8-slot rows.
        b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
        If b > 15 Then b = 15

        ' This count only feeds q2, which is overwritten once slots are assigned.
        For c = 0 To b
            Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(c)
            If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 Then
                LocNr += 1
            End If
        Next

        'PLAYER CAN SEE UNITS
        If e > -1 And SpriteNr > -1 Then
            Dim y, x, q2 As Integer

            ' The centred value is replaced on the next line, so the panel's left edge ends up
            ' fixed at x = 33 whatever the window width. The panel itself starts at 53.
            x = CInt((Me.w - 1280) / 2)
            x = 0
            x += 33

            ' The panel is 357 by 90 at y = 120, sized for two rows of 8 icons at 43-pixel steps.
            DrawMod.DrawLeather(g, x + 20, 120, 357, 90)
            DrawMod.DrawBlockGradient2(g, x + 20, 120, 356, 89, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, x + 20, 120, 357, 90, -1, -1)

            q2 = LocNr
            LocNr = -1
            b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            If b > 15 Then b = 15

            ' As in OtherUnits, Checked prevents a passenger that was drawn after its transport
            ' from being drawn again by the outer loop.
            Dim Checked(99) As Boolean

            For c = 0 To b
                Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(c)
                If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 And Checked(c) = False Then

                    ' Only unattached units and units of other regimes get a top-level slot. Own
                    ' attached units wait for their transport.
                    If game.Data.UnitObj(Counter).attachedTo = -1 Or game.Data.UnitObj(Counter).Regime <> game.Data.Turn Then
                        LocNr += 1
                        Checked(c) = True
                        ' Rows sit at q2 = 125 and 166. For example, LocNr 3 gives y = 33 + 30 + 3
                        ' * 43 = 192.
                        If LocNr <= 7 Then
                            y = x + 30 + (LocNr) * 43
                            q2 = 125
                        Else
                            y = x + 30 + (LocNr - 8) * 43
                            q2 = 166
                        End If
                        HideIt = False
                        If game.EditObj.UnitSelected = Counter Then HideIt = True

                        ' The backing block is still 48 pixels wide with a 43-pixel step, so
                        ' neighbouring blocks overlap by 5 pixels.
                        If game.Data.UnitObj(Counter).TransportCounter > -1 And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                            DrawMod.DrawBlock(g, y - 4, q2 - 4, 48, 44, 255, 255, 255, 100)
                        End If

                        game.CustomBitmapObj.DrawUnit(Counter, HideIt, g, y, q2, True, -1, -1, -1, False, -1)


                        If game.Data.Round = 0 Then
                            TurnName = game.Data.UnitObj(Counter).Name
                            TurnName &= vbCrLf
                            If game.Data.UnitObj(Counter).Historical > -1 Then
                                TurnName &= game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).Name
                                TurnName &= vbCrLf
                                TurnName &= "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).ID.ToString
                                TurnName &= vbCrLf
                            End If
                            AddMouse(New Rectangle(y, q2, 37, 37), "UNIT INFO", TurnName, -1, -1)
                        Else

                            If game.EditObj.UnitSelected = Counter Then
                                AddMouse(New Rectangle(y, q2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + Counter, -1)
                            Else
                                AddMouse(New Rectangle(y, q2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + Counter, -1)

                            End If
                        End If

                        ' This transport's passengers are gathered from the whole hex list and
                        ' take the slots that follow it.
                        If game.Data.UnitObj(Counter).TransportCounter > -1 And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                            Dim transportpassenger As Integer = Counter
                            For a = 0 To b
                                Counter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
                                If game.HandyFunctionsObj.CanWeSeeUnit(Counter, game.Data.Turn, -1, -1) > 0 And Checked(a) = False Then
                                    ' The unit must be attached to this transport and owned by the
                                    ' current regime; otherwise it is left for the outer loop.
                                    If game.Data.UnitObj(Counter).attachedTo = transportpassenger And game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                                        LocNr += 1
                                        Checked(a) = True
                                        If LocNr <= 7 Then
                                            y = x + 30 + (LocNr) * 43
                                            q2 = 125
                                        Else
                                            y = x + 30 + (LocNr - 8) * 43
                                            q2 = 166
                                        End If
                                        HideIt = False
                                        If game.EditObj.UnitSelected = Counter Then HideIt = True
                                        DrawMod.DrawBlock(g, y - 4, q2 - 4, 48, 44, 255, 255, 255, 100)
                                        game.CustomBitmapObj.DrawUnit(Counter, HideIt, g, y, q2, True, -1, -1, -1, False, -1)

                                        If game.Data.Round = 0 Then
                                            TurnName = game.Data.UnitObj(Counter).Name
                                            TurnName &= vbCrLf
                                            If game.Data.UnitObj(Counter).Historical > -1 Then
                                                TurnName &= game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).Name
                                                TurnName &= vbCrLf
                                                TurnName &= "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(Counter).Historical).ID.ToString
                                                TurnName &= vbCrLf
                                            End If
                                            AddMouse(New Rectangle(y, q2, 37, 37), "UNIT INFO", TurnName, -1, -1)
                                        Else

                                            If game.EditObj.UnitSelected = Counter Then
                                                AddMouse(New Rectangle(y, q2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + Counter, -1)
                                            Else
                                                AddMouse(New Rectangle(y, q2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + Counter, -1)

                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Fills the extra tab area for tab tabNr, using one of three paths. When RuleVar(440) &lt; 1,
    ''' it shows a message generated by an event. Otherwise, an eventnr of -2 shows the location
    ''' item list, and any other value shows the UDS text written by running the event.
    ''' </summary>
    Public Sub DrawViewModeExtra(g As Graphics, tabNr As Integer)
        Dim eventnr, eventnr2, UDSw, x, y, LandscapeType, TextWidth, xmarge, r, q, Counter, a As Integer
        Dim TextSize As SizeF = New SizeF

        ' xstart centres a 1024-wide area. For w = 1280, xstart = 128.
        Dim xstart As Integer = CInt((Me.w - 1024) / 2)


        'PARTS OF MENU
        eventnr = game.Data.ExtraTabEvent
        ' Tabs 2 to 4 have their own event fields; any other tabNr uses ExtraTabEvent.
        If tabNr = 2 Then eventnr = game.Data.ExtraTabEvent2
        If tabNr = 3 Then eventnr = game.Data.ExtraTabEvent3
        If tabNr = 4 Then eventnr = game.Data.ExtraTabEvent4

        ' The second, narrow panel is used only on screens at least 1920 wide, and only when
        ' RuleVar(450) is positive. Its event number is that rule value.
        eventnr2 = -1
        If game.Data.RuleVar(450) > 0 And game.ScreenWidth >= 1920 Then
            eventnr2 = CInt(Val(game.Data.RuleVar(450)))
        End If

        ' In this path the event is expected to post a regime message, whose text is shown in a
        ' DynamicArea.
        If game.Data.RuleVar(440) < 1 Then

            DrawMod.DrawBlockGradient2(g, xstart + 6, 5, 1012, 210, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, xstart + 6, 5, 1012, 210, -1, -1)

            'EVENT MESSAGE
            If extraTabId = 0 And eventnr >= 0 And game.Data.Turn > -1 Then
                ' The event is run only while extraTabId is 0. Once the sub part exists its id is
                ' non-zero, so later redraws do not run the event again.
                Dim counter2 As Integer
                Dim countermem As Integer
                counter2 = 2
                ' MessCounter is saved so the code can tell whether the event added a message, and
                ' can roll it back afterwards.
                countermem = game.Data.RegimeObj(game.Data.Turn).MessCounter

                game.EventRelatedObj.DoCheckSpecificEvent(eventnr, 0, 0, 0, 0, 0, 0, 0, 0, False)

                ' If the count did not change, the event posted nothing for this regime. The error
                ' is shown and message 0 is displayed instead. Otherwise the newest message, at
                ' the new MessCounter index, is used.
                If game.Data.RegimeObj(game.Data.Turn).MessCounter = countermem Then
                    MsgBox("Error!!! The event called specified by ExecSetExtraTabEvent did not generate a message for our current regime.")
                    counter2 = 0
                Else
                    counter2 = game.Data.RegimeObj(game.Data.Turn).MessCounter
                End If
                Dim mess As String = game.Data.RegimeObj(game.Data.Turn).MessString(counter2)
                ' The message text goes into a 1000 by 200 area at xstart + 12, 10, and its id
                ' becomes extraTabId.
                extraTabId = AddSubPart(New DynamicArea(game, 1000, 200, mess, OwnBitmap, xstart + 12, 10, True, False, False), xstart + 12, 10, 1000, 200, 0)


                ' Resetting MessCounter to the saved value means the message used for the tab no
                ' longer counts among the regime's messages.
                If game.Data.RegimeObj(game.Data.Turn).MessCounter > countermem Then
                    game.Data.RegimeObj(game.Data.Turn).MessCounter = countermem
                End If
            End If
        Else


            ' An eventnr of -2 is reserved for the built-in location item list instead of an
            ' event.
            If eventnr = -2 Then
                'LOCATION ITEMS
                Dim LocationID As Integer = -1
                ' The location is read from map 0, not from MapSelected.
                If game.SelectX > -1 Then LocationID = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location

                If LocationID > -1 Then
                    'LIST HEADER
                    Dim StringListID As Integer = game.Data.RuleVar(404)
                    ' RuleVar(404) is a string list ID; GetStringListByID turns it into an index
                    ' into StringListObj. Each row's column 0 holds an item number.
                    Dim stringid As Integer = game.HandyFunctionsObj.GetStringListByID(StringListID)

                    ' A new list is built on every draw and starts with the header row. The later
                    ' adds fill its columns in order: present, loc in, loc out, consumed.
                    rlist5obj = New ListClass

                    rlist5obj.add("ITEM TYPE", -1, "PRESENT", "LOC IN", "LOC OUT", "CONSUMED", -1, Nothing, -1)
                    Dim LocNr As Integer
                    Dim ItemNr As Integer

                    ' The loop runs 0 To Length inclusive.
                    For LocNr = 0 To game.Data.StringListObj(stringid).Length
                        ItemNr = Val(game.Data.StringListObj(stringid).Data(LocNr, 0))

                        ' A location with no item list gets an empty one, so the FindNr lookup
                        ' below never works on Nothing.
                        If IsNothing(game.Data.LocObj(LocationID).items) Then
                            game.Data.LocObj(LocationID).items = New ItemList()
                        End If

                        ' FindNr returns -1 when the location holds none of this item. In that
                        ' case the present amount j2 stays 0; otherwise it is the stored Weight.
                        Dim j As Integer = game.Data.LocObj(LocationID).items.list.FindNr(ItemNr, -1, -1, -1, -1, -1)

                        Dim j2 As Integer = 0
                        If j > -1 Then j2 = game.Data.LocObj(LocationID).items.list.Weight(j)
                        Dim ItemsLoaded As Integer = 0
                        Dim ItemsUnloaded As Integer = 0
                        Dim ItemsGained As Integer = 0
                        Dim ItemsStored As Integer = 0

                        ' Every log entry of the location is scanned. LogData3 is summed into four
                        ' totals by LogType (102, 101, 103 and 202), counting only entries whose
                        ' LogData1 is this item.
                        For a = 0 To game.Data.LocObj(LocationID).LogCounter
                            If game.Data.LocObj(LocationID).LogType(a) = 102 And game.Data.LocObj(LocationID).LogData1(a) = ItemNr Then ItemsLoaded += game.Data.LocObj(LocationID).LogData3(a)
                            If game.Data.LocObj(LocationID).LogType(a) = 101 And game.Data.LocObj(LocationID).LogData1(a) = ItemNr Then ItemsUnloaded += game.Data.LocObj(LocationID).LogData3(a)
                            If game.Data.LocObj(LocationID).LogType(a) = 103 And game.Data.LocObj(LocationID).LogData1(a) = ItemNr Then ItemsGained += game.Data.LocObj(LocationID).LogData3(a)
                            If game.Data.LocObj(LocationID).LogType(a) = 202 And game.Data.LocObj(LocationID).LogData1(a) = ItemNr Then ItemsStored += game.Data.LocObj(LocationID).LogData3(a) 'arrive
                        Next

                        Dim ItemDescr As String = game.Data.StringListObj(stringid).GetData(0, ItemNr, 1)

                        ' The totals are copied into the short general-purpose locals used by the
                        ' add calls below.
                        a = j2
                        q = ItemsLoaded
                        r = ItemsUnloaded
                        x = ItemsGained
                        y = ItemsStored

                        'Now add the list entry
                        If (a > 0 Or q > 0 Or r > 0 Or x > 0) And y < 1 Then
                            ' An item is listed only if some total is positive. When stored (y) is
                            ' 0 or below, the plain values are shown. For example, present 4,
                            ' loaded 2, unloaded 0 and gained 1 show as "4", "2", "0", "1".
                            rlist5obj.add(ItemDescr, -1, a.ToString, q.ToString, r.ToString, x.ToString, -1, Nothing, -1)
                        ElseIf a > 0 Or q > 0 Or r > 0 Or x > 0 Or y > 0 Then
                            ' When the stored total is positive, it is appended in brackets to the
                            ' loaded column. For example, loaded 5 with stored 3 shows "5(3)".
                            rlist5obj.add(ItemDescr, -1, a.ToString, q.ToString & "(" & y.ToString & ")", r.ToString, x.ToString, -1, Nothing, -1)
                        End If

                    Next

                    ' The list is shown as a sub part at xstart, 59, sized 500 by 144, and its id
                    ' is kept in rlist5id.
                    rlist5id = AddSubPart(New ListSubPartClass(rlist5obj, 8, 500, -1, game, False, "", False, False, 0, True, 350, False, OwnBitmap, xstart, 59, True, Nothing, 16, False, False), xstart, 59, 500, 144, 0)


                    ' The title is drawn directly on the graphics at xstart + 7, 41, above the
                    ' list.
                    DrawMod.DrawTextColouredMarc(g, "LOCATION ITEMS", game.MarcFont8b, xstart + 7, 41, Color.White, False)

                Else
                    DrawMod.DrawTextColouredMarc(g, "NO LOCATION SELECTED", game.MarcFont8b, xstart + 7, 41, Color.White, False)

                End If
            Else

                ' AreaX and AreaY are pointed at the selected hex only while the event runs, so
                ' the event sees that hex. They are restored right after, so the rest of the
                ' program keeps its own area values.
                Dim locX As Integer = game.EditObj.AreaX
                Dim locY As Integer = game.EditObj.AreaY
                game.EditObj.AreaX = game.SelectX
                game.EditObj.AreaY = game.SelectY
                ' The selected unit is passed to the event. The event's output is read back from
                ' EditObj.UDSbottomText on the next step.
                game.EventRelatedObj.DoCheckSpecificEvent(eventnr, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
                game.EditObj.AreaX = locX
                game.EditObj.AreaY = locY

                ' The UDS panel is 1280 wide and starts 128 pixels left of xstart. For w = 1280,
                ' xstart = 128, so it starts at x = 0.
                extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, xstart - 128, 7, True, False, False, False, False, False), xstart - 128, 7, 1280, 210, 1)

                ' The second event is run with the same save, set and restore of AreaX and AreaY.
                ' Its UDSbottomText fills the narrow panel.
                If eventnr2 > 0 Then
                    locX = game.EditObj.AreaX
                    locY = game.EditObj.AreaY
                    game.EditObj.AreaX = game.SelectX
                    game.EditObj.AreaY = game.SelectY
                    game.EventRelatedObj.DoCheckSpecificEvent(eventnr2, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
                    game.EditObj.AreaX = locX
                    game.EditObj.AreaY = locY

                    ' The narrow panel sits 16 pixels right of the 1280-wide panel's right edge.
                    ' For w = 1920, xstart = 448, so it starts at x = 1616 and is 154 pixels wide.
                    smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, xstart + 16 + 1280 - 128, 7, True, False, False, False, False, False), xstart + 16 + 1280 - 128, 7, 154, 210, 1)

                End If
            End If
        End If 'RULEVAR440

    End Sub

End Class
