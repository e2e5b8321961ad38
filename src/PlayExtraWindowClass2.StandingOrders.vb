' Draws the standing-orders area of the play window for the selected unit and registers its
' interactive regions. StandingOrders draws value boxes for the retreat, supply, air-intercept,
' replacement and intercept-fire settings, and attaches a tooltip region to each with AddMouse.
' When rule 701 is on and left/right-click mode is set, it hands the work to StandingOrders1280
' instead. That method builds button columns with AddSubPart, keeps the returned values in the
' SOmode, SOretr, SOsup, SOrepl and SOintercept arrays, and marks the button that matches the
' unit's current setting as active. Both methods read the selected unit, the current turn and rule
' variables from the shared game object, and stay empty when no unit is selected.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub StandingOrders(ByVal g As System.Drawing.Graphics)
        ' The alternative layout is used only when rule 701 is positive and left/right-click mode
        ' is on; after it draws, this method returns without drawing the boxes below.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            StandingOrders1280(g)
            Exit Sub
        End If


        Dim i As Integer
        Dim text As String
        Dim si As System.Drawing.SizeF = New System.Drawing.SizeF
        Dim ThisMarc As Integer



        ' Centres the 1024-wide layout in the window width w. The division gives a Double, which
        ' Option Strict Off rounds into the Integer, so w = 1281 gives 128.5 and then 128.
        Dim Marc As Integer = (w - 1024) / 2


        ' i sets the access level. It stays 0 for a non-allied unit, so nothing is drawn. It
        ' becomes 2 for an allied unit and 1 for the player's own unit or any unit in round 0. The
        ' second test runs after the first, so an own unit ends at 1 even though it also counts as
        ' allied.
        i = 0
        If game.EditObj.UnitSelected > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then
                i = 2
            End If
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                i = 1
            End If

            If i > 0 Then





                DrawMod.DrawBlockGradient2(g, Marc + 325, 5, 104, 21, game.MarcCol1, game.MarcCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, Marc + 325, 5, 105, 22, -1, -1)

                ' The stored field is the defend share, so the box shows its complement:
                ' SODefendPercent 75 is displayed as "RETR = 25%".
                text = "RETR = " & Trim(Str(100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent)) & "%"
                DrawMod.DrawTextColouredMarc(g, text, game.MarcFont5, Marc + 340 + 5, 10, System.Drawing.Color.White, False)


                ' ThisMarc is the value passed to AddMouse with the region. Own units get a
                ' setting-specific value (2 here, then 3, 4, 6 and 7 for the later boxes). Allied
                ' units get 0 and only see the tooltip.
                If i = 2 Then
                    ThisMarc = 0
                Else
                    ThisMarc = 2
                End If
                AddMouse(New System.Drawing.Rectangle(Marc + 325, 5, 105, 22), "RETREAT PERCENTAGE", "If 100% unit is ordered to fight to the last man." & vbCrLf & "If 25% then unit retreats once losses reach 25%" & vbCrLf & "If you set this for a HQ, the setting will be automaticly copied by" & vbCrLf & "ALL subordinate units. So if you change your top HQ, all subordinate units settings will be changed.", ThisMarc, -1)

                DrawMod.DrawBlockGradient2(g, Marc + 325, 30, 104, 21, game.MarcCol1, game.MarcCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, Marc + 325, 30, 105, 22, -1, -1)

                ' With rule 887 set to 1, the main figure is the aggregated supply request from
                ' GetAggregatedSupplyRequest, and the unit's own SOSupReqPercent is appended in
                ' brackets.
                If game.Data.RuleVar(887) = 1 Then
                    text = "SUPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, -1))) & "%"
                    text += "(" + game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent.ToString + "%)"
                Else
                    text = "SUPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)) & "%"
                End If
                ' ThisMarc is reused here as half the measured text width, which centres the label
                ' on x = Marc + 377. Text 60 pixels wide gives ThisMarc 30 and a start at Marc +
                ' 347.
                si = g.MeasureString(text, game.MarcFont5)
                ThisMarc = si.Width / 2
                DrawMod.DrawTextColouredMarc(g, text, game.MarcFont5, Marc + 372 - ThisMarc + 5, 35, System.Drawing.Color.White, False)

                If i = 2 Then
                    ThisMarc = 0
                Else
                    ThisMarc = 3
                End If
                AddMouse(New System.Drawing.Rectangle(Marc + 325, 30, 105, 22), "SUPPLY REQUEST PERCENTAGE", "If 100% unit will ask all that it optimally needs." & vbCrLf & "If 50% only half of that." & vbCrLf & "Warning! At the 50% level the unit will not recover readiness." + ControlChars.CrLf + "The percentage number shows the cumulative effect of supply settings for the unit and its HQ’s. The number without brackets is the effective percentage after cumulative effects. The number in brackets is the actual specific setting for this unit.", ThisMarc, -1)

                ' xc is the y of the next optional box. It starts at 55 and grows by 25 after each
                ' box drawn, so the air, replacement and intercept-fire boxes stack with no gaps
                ' whichever of them appear.
                Dim xc As Integer = 55
                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then

                    DrawMod.DrawBlockGradient2(g, Marc + 325, 55, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, Marc + 325, 55, 105, 22, -1, -1)

                    text = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop)) & "%"
                    ' An intercept readiness threshold of exactly 100 is shown as "DONT INTC"
                    ' instead of a percentage.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100 Then
                        text = "DONT INTC"
                    End If
                    DrawMod.DrawTextColouredMarc(g, text, game.MarcFont5, Marc + 340 + 5, 60, System.Drawing.Color.White, False)

                    If i = 2 Then
                        ThisMarc = 0
                    Else
                        ThisMarc = 4
                    End If
                    AddMouse(New System.Drawing.Rectangle(Marc + 325, 55, 105, 22), "INTERCEPT PERCENTAGE", "If 75% unit will only intercept if at >75 readiness pts." & vbCrLf & "If 50% it will intercept if >50 readiness pts." & vbCrLf & "Keep in mind bombers and transporters never intercept.", ThisMarc, -1)

                    xc += 25
                End If

                ' The replacement box needs rule 337 and is left out for units that HasUnitNavySF
                ' reports as having naval subformations.
                If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.UnitSelected) = False Then
                    DrawMod.DrawBlockGradient2(g, Marc + 325, xc, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, Marc + 325, xc, 105, 22, -1, -1)

                    If game.Data.RuleVar(887) = 1 Then
                        text = "RPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1))) & "%"
                        ' In aggregated mode, the special values 0 and 999 are shown as words. The
                        ' 999 test comes second, so it would win if both matched. The unit's own
                        ' value follows in brackets, as "PRIO" when it is 999.
                        If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1) = 0 Then
                            text = "DISBAND"
                        End If
                        If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1) = 999 Then
                            text = "PRIORITY"
                        End If

                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 999 Then
                            text += "(" + "PRIO" + ")"
                        Else
                            text += "(" + game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent.ToString + "%)"
                        End If
                    Else
                        text = "RPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent)) & "%"
                        ' In plain mode the unit's own SOReplacementPercent is used directly, with
                        ' 0 shown as "DISBAND" and 999 as "PRIORITY RPL".
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 0 Then
                            text = "DISBAND"
                        End If
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 999 Then
                            text = "PRIORITY RPL"
                        End If
                    End If

                    si = g.MeasureString(text, game.MarcFont5)
                    ThisMarc = si.Width / 2
                    DrawMod.DrawTextColouredMarc(g, text, game.MarcFont5, Marc + 372 - ThisMarc + 5, xc + 5, System.Drawing.Color.White, False)

                    If i = 2 Then
                        ThisMarc = 0
                    Else
                        ThisMarc = 6
                    End If
                    text = "If 75% unit will only start requesting replacements if below 75%." & vbCrLf & "If 50% it will only start requesting replacements if below 50%" & vbCrLf
                    ' The tooltip explains the disband status only when rule 977 is below 1. This
                    ' matches StandingOrders1280, which shows the disband button under the same
                    ' rule.
                    If game.Data.RuleVar(977) < 1 Then
                        text = text + "If at 'DISBANDING' status it is at 0% replacement level and it will never request replacements." & vbCrLf
                    End If
                    text = text + "If at 'PRIORITY RPL' status it will be at 100% replacement level but get precedence above no-priority units." + ControlChars.CrLf + "The number presented is the cumulative effect of the units settings and its HQs." + ControlChars.CrLf + "The number between brackets is this units setting."
                    AddMouse(New System.Drawing.Rectangle(Marc + 325, xc, 105, 22), "REPLACEMENT PERCENTAGE", text, ThisMarc, -1)

                    xc += 25
                End If


                ' Intercept fire is offered only when rule 428 is on and the unit has some direct
                ' or artillery range at the 0 argument of the range helpers.
                If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                    DrawMod.DrawBlockGradient2(g, Marc + 325, xc, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, Marc + 325, xc, 105, 22, -1, -1)


                    Dim ts1 As String = ""
                    text = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire)) & "%"
                    ' SOInterceptFire is sorted into 20-point bands from the top down, so the
                    ' first matching test wins. For example, 70 fails the 100 and 80 tests and
                    ' gives "INTC IF GOOD SHOT+", and anything under 20 gives "ALWAYS INTERCEPT".
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                        ts1 = "NEVER INTERCEPT"
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 80 Then
                        ts1 = "INTC IF TOP SHOT"
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 60 Then
                        ts1 = "INTC IF GOOD SHOT+"
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 40 Then
                        ts1 = "INTC IF AVG SHOT+"
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 20 Then
                        ts1 = "INTC IF BAD SHOT+"
                    Else
                        ts1 = "ALWAYS INTERCEPT"
                    End If
                    text = ts1
                    DrawMod.DrawTextColouredMarc(g, text, game.MarcFont5, Marc + 325 + 10 - 5, xc + 5, System.Drawing.Color.White, False)

                    If i = 2 Then
                        ThisMarc = 0
                    Else
                        ThisMarc = 7
                    End If
                    ' This hit region is 5 pixels wider on each side than the drawn box (x from
                    ' Marc + 320, width 115), because the longer band labels start 5 pixels left
                    ' of the other labels.
                    AddMouse(New System.Drawing.Rectangle(Marc + 325 - 5, xc, 105 + 10, 22), "INTERCEPT FIRE LIMITATION", "Determines if Unit will participate in Intercept Fire on moving enemy. Here the limit can be set. To save ammo or to avoid exposure you can for example order a unit to only do Intercept Fire if the shot is Excellent. Or just good... ", ThisMarc, -1)

                    xc += 25
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the standing orders as columns of clickable buttons in place of value boxes. Each
    ''' column has a darkened panel, a centred header and one TextButtonPartClass2 per preset value.
    ''' Each value returned by AddSubPart is stored by preset index in the matching SO array.
    ''' </summary>
    Public Sub StandingOrders1280(ByVal g As System.Drawing.Graphics)
        Dim i As Integer
        Dim text As String
        Dim tip As String
        Dim si As System.Drawing.SizeF = New System.Drawing.SizeF
        Dim l As Integer


        ' Marc ends at 177 whatever w is, so every column below sits at a fixed x: 422 for move
        ' mode, 497 for loss and intercept fire, 575 for supply and replacement.
        Dim Marc As Integer = (w - 1280) / 2
        Marc = 0
        Marc += 177

        ' The same access test as in StandingOrders is used: 0 for a non-friendly unit, 2 for an
        ' allied unit, 1 for the player's own unit or any unit in round 0. Here, though, a
        ' non-friendly unit gets a placeholder panel instead of nothing.
        i = 0
        If game.EditObj.UnitSelected > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then
                i = 2
            End If
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                i = 1
            End If

            Dim startx As Integer
            Dim starty As Integer
            If i > 0 Then
                Dim lineHeight As Integer
                Dim LineWidth As Integer

                ' With rule 484 on, a move-mode column is drawn 75 pixels left of the loss column.
                ' It has a header line and two double-height buttons: 17 + 34 + 34 = 85 pixels,
                ' starting at y = 212 − 85 = 127.
                If game.Data.RuleVar(484) > 0 Then
                    'move mode
                    LineWidth = 70
                    lineHeight = 17
                    starty = 212 - lineHeight * 5
                    startx = Marc + 319 + 1 - 75 'turn to the left side
                    DrawMod.DrawBlock(g, startx, starty, LineWidth, lineHeight * 5, 0, 0, 0, 128)
                    text = "MOVE MODE"
                    DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2, System.Drawing.Color.White, False)
                    starty += lineHeight

                    For a1 As Integer = 1 To 2
                        If a1 = 1 Then
                            text = "Combat"
                            tip = "The best mode to chose if the Unit can find itself under fire at any time." & vbCrLf & "To switch to Combat Mode is free of cost."
                        End If
                        If a1 = 2 Then
                            text = "March"
                            tip = "In march mode Road Movement costs only half the AP. However if Unit is under fire in this mode it takes a heavy penalty." & vbCrLf & "To switch to March Mode costs 25AP."
                        End If
                        ' The auto-move destination is added to the tip only when autoMoveX is
                        ' set. The tips assigned later for a missing-AP or attached unit replace
                        ' the whole tip, so it is dropped in those cases.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX > -1 Then
                            tip = tip + vbCrLf + "Auto-move destination: " + game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX.ToString + "," + game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY.ToString + "."
                        End If

                        Dim ac As Boolean = False
                        Dim ad As Boolean = False
                        ' The button matching the unit's moveMode (0 for combat, 1 for march) is
                        ' marked active, and the current mode is put in front of its tip.
                        If a1 = 1 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                            ac = True
                            tip = "Unit is currently in COMBAT MODE." + vbCrLf + tip
                        End If
                        If a1 = 2 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                            ac = True
                            tip = "Unit is currently in MARCH MODE." + vbCrLf + tip
                        End If
                        ' March is disabled when the lowest AP is under the 25 the switch costs,
                        ' unless the unit is already marching. The attached-unit test runs
                        ' afterwards, so its tip overrides the AP message.
                        If a1 = 2 And game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) < 25 And ac = False Then
                            'not enough ap
                            ad = True
                            tip = "You do not have the required 25AP to switch to March Mode."
                        End If
                        If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                            ad = True
                            tip = "You cannot change the move mode of attached (transported) Units."
                        End If

                        ' The two calls differ only in the last AddSubPart argument, which is 0
                        ' for a disabled button and 1 otherwise.
                        If ad = True Then
                            SOmode(a1) = AddSubPart(New TextButtonPartClass2(2, text, LineWidth, tip, BackBitmap, startx, starty, ad, ac, lineHeight * 2, 13, Nothing), startx, starty, LineWidth, lineHeight * 2, 0)
                        Else
                            SOmode(a1) = AddSubPart(New TextButtonPartClass2(2, text, LineWidth, tip, BackBitmap, startx, starty, ad, ac, lineHeight * 2, 13, Nothing), startx, starty, LineWidth, lineHeight * 2, 1)
                        End If

                        starty += lineHeight * 2
                    Next a1
                End If


                'retreat
                LineWidth = 70
                lineHeight = 17
                ' The loss column starts at the same y of 127. Its panel is 85 pixels tall: a
                ' header line plus four buttons of 17.
                starty = 212 - lineHeight * 5
                startx = Marc + 319 + 1
                DrawMod.DrawBlock(g, startx, starty, LineWidth, lineHeight * 5, 0, 0, 0, 128)
                text = "MAX LOSS"
                DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2, System.Drawing.Color.White, False)
                starty += lineHeight

                For j As Integer = 1 To 4
                    If j = 1 Then l = 100
                    If j = 2 Then l = 75
                    If j = 3 Then l = 50
                    If j = 4 Then l = 25

                    Dim isActive As Boolean = False, isDisabled As Boolean = False

                    ' A button is active when the displayed loss share 100 − SODefendPercent
                    ' equals its preset. A SODefendPercent of 50 lights the third button, and a
                    ' value off the presets lights none.
                    If (100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent) = l Then isActive = True

                    text = l.ToString + "%"
                    tip = "Retreat at " + l.ToString + "% losses/retreats suffered."
                    SOretr(j) = AddSubPart(New TextButtonPartClass2(2, text, LineWidth, tip, BackBitmap, startx, starty, isDisabled, isActive, lineHeight, 13, Nothing), startx, starty, LineWidth, lineHeight, 1)

                    starty += lineHeight
                Next j
                'supply
                starty = 212 - lineHeight * 5
                ' The supply column sits one column width plus 9 pixels to the right of the loss
                ' column, at x = 575. Its panel holds a header line and three buttons (68 pixels).
                startx = Marc + 319 + LineWidth + 4 + 5
                DrawMod.DrawBlock(g, startx, starty, LineWidth, lineHeight * 4, 0, 0, 0, 128)
                text = "SUPPLY LIM."
                DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2, System.Drawing.Color.White, False)
                starty += lineHeight

                For j As Integer = 1 To 3
                    If j = 1 Then l = 100
                    If j = 2 Then l = 75
                    If j = 3 Then l = 50
                    ' The label shows the aggregated supply figure for this candidate preset. The
                    ' active test compares the unit's own SOSupReqPercent with the preset itself,
                    ' so the label and the test can differ when the HQs also limit supply.
                    Dim l2 As Integer = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, l)
                    Dim isActive As Boolean = False, isDisabled As Boolean = False

                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = l Then isActive = True

                    text = l2.ToString + "%"
                    tip = "Unit only allowed to receive " + l2.ToString + "% of supplies requested."
                    SOsup(j) = AddSubPart(New TextButtonPartClass2(2, text, LineWidth, tip, BackBitmap, startx, starty, isDisabled, isActive, lineHeight, 13, Nothing), startx, starty, LineWidth, lineHeight, 1)

                    starty += lineHeight
                Next j

                If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.UnitSelected) = False Then
                    'replacement
                    starty = 5
                    startx = Marc + 319 + LineWidth + 4 + 5
                    DrawMod.DrawBlock(g, startx, starty, LineWidth, lineHeight * 7, 0, 0, 0, 128)
                    text = "REPL.LIM."
                    DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2, System.Drawing.Color.White, False)
                    starty += lineHeight

                    For j As Integer = 1 To 6
                        If j = 1 Then l = 999
                        If j = 2 Then l = 100
                        If j = 3 Then l = 75
                        If j = 4 Then l = 50
                        If j = 5 Then l = 25
                        If j = 6 Then l = 0
                        Dim l2 As Integer = game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, l)
                        Dim isActive As Boolean = False, isDisabled As Boolean = False

                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = l Then isActive = True

                        text = l2.ToString + "%"
                        ' "PRIO" is used for the first preset or an aggregate of 999, and
                        ' "DISBAND" for the last preset or an aggregate of 0. The DISBAND test
                        ' runs second, so it wins when both apply.
                        If j = 1 Or l2 = 999 Then text = "PRIO"
                        If j = 6 Or l2 = 0 Then text = "DISBAND"

                        tip = "Unit only receives Replacement Troops if strength drops belows " + l2.ToString + "% of its ideal TOE."
                        If j = 1 Then tip = "Units receives replacements before all non-priority Units. If strength drops belows 100% of its ideal TOE."
                        If j = 6 Then tip = "Disband the unit by returning the troops to higher HQ."

                        'if setting disband unavailable do not show it
                        If game.Data.RuleVar(977) < 1 Or j < 6 Then
                            SOrepl(j) = AddSubPart(New TextButtonPartClass2(2, text, LineWidth, tip, BackBitmap, startx, starty, isDisabled, isActive, lineHeight, 13, Nothing), startx, starty, LineWidth, lineHeight, 1)
                            starty += lineHeight
                        End If
                    Next j
                End If


                'intercept
                starty = 5
                startx = Marc + 319 + 1
                DrawMod.DrawBlock(g, startx, starty, LineWidth, lineHeight * 7, 0, 0, 0, 128)
                text = "INTC.FIRE"
                DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2, System.Drawing.Color.White, False)
                starty += lineHeight

                If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                    Dim say As String
                    ' The loop runs from 6 down to 1, so "Always" is drawn at the top and "Never"
                    ' at the bottom. Each button is still stored under its own preset index j in
                    ' SOintercept.
                    For j As Integer = 6 To 1 Step -1
                        If j = 1 Then l = 100 : text = "Never" : say = text
                        If j = 2 Then l = 80 : text = "Top Shots" : say = "Top"
                        If j = 3 Then l = 60 : text = "Good Shots" : say = "Good+"
                        If j = 4 Then l = 40 : text = "Avg Shots" : say = "Avg+"
                        If j = 5 Then l = 20 : text = "Bad Shots" : say = "Bad+"
                        If j = 6 Then l = 0 : text = "Always" : say = text

                        Dim l2 As Integer = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, l)
                        Dim isActive As Boolean = False, isDisabled As Boolean = False

                        ' Only an exact match with a preset (0, 20, 40, 60, 80 or 100) lights a
                        ' button, so a value such as 70 leaves all six unlit. The button shows the
                        ' short label say, and the tip uses the longer text.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = l Then isActive = True

                        tip = "Unit is allowed to use Intercept Fire if it concerns '" + text + "' or better. Which means it has to have at least " + l.ToString + "% effectiveness of its weapon."
                        If j = 1 Then tip = "Unit is forbidden to use Intercept Fire."
                        If j = 6 Then tip = "Unit is always allowed to use Intercept Fire."
                        SOintercept(j) = AddSubPart(New TextButtonPartClass2(2, say, LineWidth, tip, BackBitmap, startx, starty, isDisabled, isActive, lineHeight, 13, Nothing), startx, starty, LineWidth, lineHeight, 1)

                        starty += lineHeight
                    Next j
                Else
                    ' Without a usable ranged weapon, the panel holds only a two-line grey note
                    ' placed on the third and fourth rows.
                    text = "No ranged"
                    DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2 + lineHeight * 2, System.Drawing.Color.LightGray, False)
                    text = "weapons"
                    DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + LineWidth / 2, starty + 2 + lineHeight * 3, System.Drawing.Color.LightGray, False)
                End If
            Else
                'enemy unit
                starty = 5
                ' A non-friendly unit gets one 145 × 205 panel at x 497, wide enough to cover both
                ' button columns, with a centred grey two-line label.
                startx = Marc + 319 + 1
                DrawMod.DrawBlock(g, startx, starty, 145, 205, 0, 0, 0, 128)
                text = "Non-Friendly"
                DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + 75, 90, System.Drawing.Color.LightGray, False)
                text = "Unit"
                DrawMod.DrawTextColouredMarcCenter(g, text, game.MarcFont5, startx + 75, 105, System.Drawing.Color.LightGray, False)
            End If
        End If

    End Sub

End Class
