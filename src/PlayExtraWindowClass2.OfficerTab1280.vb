' Draws the officer panel and the combat-tab unit strips for a window that paints straight onto a
' Graphics object. OfficerTab1280 runs only when the selected unit has a historical record and
' enough recon. It first computes staff ratios and a staff combat bonus from the unit's
' sub-formations. It then draws the ratio boxes, the portrait, a description or a row of HisVar
' icons, and the officer's hand cards. CombatTab lays out the visible units in the target hex and
' the queued attacking units as clickable icons. Every drawn element registers a mouse region
' through AddMouse, and the click values it passes encode which unit or card was hit.
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class PlayExtraWindowClass2
Inherits WindowClass



            
    Sub OfficerTab1280(ByVal g As Graphics)

        Dim c As String
        Dim i As Integer
        Dim extra3 As Integer
        Dim n As Int32
        Dim nn As Int32
        Dim zz As Int32
        Dim sizez As SizeF
        sizez = New SizeF()
        Dim x3 As Int32
        Dim y3 As Int32
        Dim Staff As Int32
        x3 = 650
        y3 = 5
        Dim a2 As TextAreaClass2
        Dim l As Int32
        Dim unr As Int32
        ' unr is the selected unit index and l is that unit's historical (officer) index; either
        ' stays -1 when there is nothing to show, and l is only looked up when a unit is selected.
        unr = game.EditObj.UnitSelected
        l = -1
        If unr > -1 Then l = game.Data.UnitObj(unr).Historical
        Dim reconMinusHide As Coordinate
        Dim recon2 As Int32
        If unr > -1 Then
            ' Full detail (recon 3) is given for your own units, before play starts (round 0) and
            ' with fog of war off; otherwise the x part of recon-minus-hide decides how much is
            ' revealed.
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                recon2 = 3
            Else
                reconMinusHide = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
                recon2 = reconMinusHide.x
            End If
        Else
            recon2 = 3
        End If
        ' Nothing is drawn unless recon exceeds 1 and the unit has a historical record.
        If recon2 > 1 Then

            If l > -1 Then
                Dim yy As Int32
                Dim hisvar As Boolean
                Dim supporttrue As Boolean
                Dim z1 As Int32
                Dim z2 As Int32
                Dim boxheight As Int32
                Dim cx As Int32
                Dim cy As Int32
                Dim highlightcard As Boolean
                Dim staffneeded3 As Int32
                Dim staffbonuspercent As Int32
                Dim staffbonuspercentcombatmod As Int32

                ' A negative CommanderSpriteID means there is no officer to show, so only the
                ' staff-to-troops box is drawn; the else branch draws the full officer panel.
                If game.Data.HistoricalUnitObj(l).CommanderSpriteID < 0 Then
                    Staff = game.HandyFunctionsObj.GetStaffPoints(unr)
                    Dim staffneeded As Int32
                    staffneeded = game.HandyFunctionsObj.GetStaffNeeded(unr)
                    ' Clamping staffneeded to 1 keeps every Staff / staffneeded division below
                    ' finite, and a unit needing no staff then reports its raw staff points as the
                    ' ratio.
                    If staffneeded = 0 Then staffneeded = 1
                    DrawBlockGradient2(g, x3 + 5, 190, 79, 20, game.MarcCol1, game.MarcCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, x3 + 5, 191, 80, 19, -1, -1)
                    ' The ratio is rounded to two decimals, so 30 staff points against 40 needed
                    ' shows "S:T = 0.75".
                    c = VB.Trim(Str(System.Math.Round(Staff / staffneeded, 2)))
                    DrawTextColouredMarc(g, "S:T = " & c, game.MarcFont5, x3 + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(x3 + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1, -1)
                Else
                    Staff = game.HandyFunctionsObj.GetStaffPoints(unr)
                    Dim staffneeded As Int32
                    staffneeded = game.HandyFunctionsObj.GetStaffNeeded(unr)
                    If staffneeded = 0 Then staffneeded = 1
                    Dim staffpercent As Int32
                    staffpercent = System.Math.Round(40 * (Staff / staffneeded))
                    If staffpercent > 80 Then staffpercent = 80
                    Dim stafficon As Int32
                    stafficon = game.Data.HistoricalUnitObj(l).StaffSize
                    staffpercent = System.Math.Round(40 * (stafficon / staffneeded))
                    If staffpercent > 80 Then staffpercent = 80
                    Dim combatmod3 As Int32
                    ' combatmod3 is the officer's skill modifier, reduced in proportion when the
                    ' staff needed exceeds what the officer can command. For example, CombatMod
                    ' 20, StaffSize 50 and staffneeded 100 give 20 * 0.5 = 10. It stays 0 for
                    ' officers with no StaffSize, and for HQ types 6 and up when RuleVar(927) is
                    ' non-zero.
                    If game.Data.UnitObj(unr).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(l).StaffSize > 0 Then
                            If game.Data.HistoricalUnitObj(l).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                                If staffneeded > game.Data.HistoricalUnitObj(l).StaffSize Then
                                    combatmod3 = System.Math.Round(game.Data.HistoricalUnitObj(l).CombatMod * Min(1, (game.Data.HistoricalUnitObj(l).StaffSize / staffneeded)))
                                Else
                                    combatmod3 = game.Data.HistoricalUnitObj(l).CombatMod
                                End If
                            Else
                                combatmod3 = 0
                            End If
                        End If
                    End If

                    ' SFCount is the highest index in SFList, so -1 means no sub-formations and
                    ' both sums stay 0.
                    If game.Data.UnitObj(unr).SFCount > -1 Then
                        For i = 0 To game.Data.UnitObj(unr).SFCount
                            ' extra3 accumulates raw staff points (StaffPts * Qty) over all
                            ' sub-formations and serves as the denominator of the bonus
                            ' percentage.
                            extra3 += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
                            ' Each term weights the same staff points by XP/100, the type's
                            ' StaffCombatMod and the capped staff ratio; staffneeded3 is an Int32,
                            ' so each addition is rounded. For example, StaffPts 2, Qty 10, Xp 50,
                            ' StaffCombatMod 1 and a full ratio add 10.
                            staffneeded3 += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffCombatMod * Min(1, (Staff / staffneeded))
                        Next i
                    End If
                    ' With no staff points there is no XP bonus, which also avoids a division by
                    ' zero.
                    If extra3 > 0 Then
                        staffbonuspercent = System.Math.Round(100 * (staffneeded3 / extra3))
                    Else
                        staffbonuspercent = 0
                    End If
                    ' The officer's skill scales only the XP-based part. For example, a 50% staff
                    ' bonus with combatmod3 20 becomes 50 * 1.2 = 60.
                    staffbonuspercentcombatmod = System.Math.Round(staffbonuspercent * ((100 + combatmod3) / 100))
                    ' The base bonus RuleVar(140) * 100, scaled by the staff ratio capped at 1, is
                    ' added to both totals. With RuleVar(140) 0.1 and full staff, the example
                    ' above gives 60 and 70.
                    staffbonuspercent += System.Math.Round(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded)))
                    nn = System.Math.Round(game.HandyFunctionsObj.GetStaffCombatMod(unr))
                    staffbonuspercentcombatmod += System.Math.Round(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded)))

                    ' Positive totals get an explicit "+" sign; zero and negative values show
                    ' Str's own formatting.
                    If staffbonuspercentcombatmod > 0 Then
                        DrawTextColouredMarc(g, "+" & VB.Trim(Str(staffbonuspercentcombatmod)) & "%", game.MarcFont12, x3 + 5, 103, Color.White, False)
                    Else
                        DrawTextColouredMarc(g, VB.Trim(Str(staffbonuspercentcombatmod)) & "%", game.MarcFont12, x3 + 5, 103, Color.White, False)
                    End If
                    Dim textstring1 As Int32
                    ' textstring1 subtracts the base bonus again to recover the pure XP-based
                    ' staff bonus shown in the tooltip. textstring2 is that value scaled by
                    ' officer skill, matching the earlier combat-mod computation.
                    textstring1 = staffbonuspercent - CInt(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded)))
                    Dim textstring2 As Int32
                    textstring2 = ((100 + combatmod3) / 100) * (staffbonuspercent - CInt(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded))))
                    ' When RuleVar(976) is below 1, the tooltip wording depends on whether this is
                    ' a low-level unit (type below 6 or RuleVar(927) off), which gets the
                    ' officer-skill line, or a higher HQ, which gets the note that its officer
                    ' gives no combat bonus.
                    If (game.Data.RuleVar(976) < 1) Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle(x3 + 5, 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & _
                                                  "under direct command of this officer." & vbCrLf & _
                                                  "Base bonus for full staff complement: " & VB.Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded))))) & "%." & vbCrLf & _
                                                  "Staff bonus (based on staff XP) is: " & VB.Trim(Str(textstring1)) & "%. " & vbCrLf & _
                                                  "Staff bonus is increased with " & VB.Trim(Str(combatmod3)) & "% for officer skill." & vbCrLf & _
                                                  "Resulting in a modified staff bonus of " & VB.Trim(Str(textstring2)) & "%." & vbCrLf & _
                                                  "Base bonus and modified staff bonus are added up. " & vbCrLf & _
                                                  "And results in " & VB.Trim(Str(staffbonuspercentcombatmod)) & "% total bonus.", -1, -1)
                        Else
                            AddMouse(New Rectangle(x3 + 5, 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & _
                                                  "under direct command of this HQ." & vbCrLf & _
                                                  "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & vbCrLf & _
                                                  "Base bonus for full staff complement: " & VB.Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded))))) & "%." & vbCrLf & _
                                                  "Staff bonus (based on staff XP) is: " & VB.Trim(Str(textstring1)) & "%. " & vbCrLf & _
                                                  "Base bonus and staff bonus are added up. " & vbCrLf & _
                                                  "And results in " & VB.Trim(Str(staffbonuspercentcombatmod)) & "% total bonus.", -1, -1)
                        End If
                    Else

                        AddMouse(New Rectangle(x3 + 5, 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & _
                                              "under direct command of this officer." & vbCrLf & _
                                              "Base bonus for full staff complement: " & VB.Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, (Staff / staffneeded))))) & "%." & vbCrLf & _
                                              "Staff bonus (based on staff XP) is: " & VB.Trim(Str(textstring1)) & "%. " & vbCrLf & _
                                              "Base bonus and modified staff bonus are added up. " & vbCrLf & _
                                              "And results in " & VB.Trim(Str(staffbonuspercentcombatmod)) & "% total bonus.", -1, -1)
                   End If

                    ' The political value and officer-to-staff boxes appear only when RuleVar(976)
                    ' is below 1.
                    If (game.Data.RuleVar(976) < 1) Then
                        DrawBlockGradient2(g, x3 + 5, 140, 79, 20, game.MarcCol1, game.MarcCol2)
                        DrawFrame(OwnBitmap, BackBitmap, g, x3 + 5, 141, 80, 19, -1, -1)
                        c = game.Data.HistoricalUnitObj(l).PP.ToString
                        DrawTextColouredMarc(g, "POL = " & c, game.MarcFont5, x3 + 10, 145, Color.White, False)
                        AddMouse(New Rectangle(x3 + 10, 141, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." & vbCrLf & "A positive political value is the cost to appoint the officer.", -1, -1)
                        DrawBlockGradient2(g, x3 + 5, 165, 79, 20, game.MarcCol1, game.MarcCol2)
                        DrawFrame(OwnBitmap, BackBitmap, g, x3 + 5, 166, 80, 19, -1, -1)
                        ' Max(1, Staff) guards against zero staff; for example, StaffSize 60 with
                        ' 40 staff points shows "O:S = 1.5".
                        c = VB.Trim(Str(System.Math.Round(game.Data.HistoricalUnitObj(l).StaffSize / Max(1, Staff), 2)))
                        DrawTextColouredMarc(g, "O:S = " & c, game.MarcFont5, x3 + 10, 170, Color.White, False)
                        AddMouse(New Rectangle(x3 + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & vbCrLf & "If below 1 the officer has to much staff for his ability." & vbCrLf & "Maximum staff points officer can command = " & VB.Trim(Str(game.Data.HistoricalUnitObj(l).StaffSize)) & "." & vbCrLf & "Current staff points under command = " & VB.Trim(Str(Staff)), -1, -1)
                    End If

                    DrawBlockGradient2(g, x3 + 5, 190, 79, 20, game.MarcCol1, game.MarcCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, x3 + 5, 191, 80, 19, -1, -1)
                    c = VB.Trim(Str(System.Math.Round(Staff / staffneeded, 2)))
                    DrawTextColouredMarc(g, "S:T = " & c, game.MarcFont5, x3 + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(x3 + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." & vbCrLf & "If below 1.0 there is not enough staff to command all troops. see details tab.", -1, -1)

                    DrawOfficer(g, l, x3, 5, 95, 105)
                    AddMouse(New Rectangle(x3, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50, -1)
                    hisvar = False

                    ' This first pass only decides whether at least one HisVar entry is
                    ' displayable: it must have a NATO icon or a small picture, must not be
                    ' flagged "1" in TempString(1400 + type) for types up to 99, and must not use
                    ' a small picture whose name contains "trans.".
                    For z2 = 0 To game.Data.HistoricalUnitObj(l).HisVarCount
                        If game.Data.HistoricalUnitObj(l).HisVarCount >= z2 Then
                            If game.Data.HistoricalUnitObj(l).HisVarNato(z2) > 0 Or game.Data.HistoricalUnitObj(l).HisVarSmall(z2) > -1 Then
                                supporttrue = True
                                If game.Data.HistoricalUnitObj(l).HisVarType(z2) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(l).HisVarType(z2)) = "1" Then
                                        supporttrue = False
                                    End If
                                End If
                                If game.Data.HistoricalUnitObj(l).HisVarSmall(z2) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(l).HisVarSmall(z2)), "trans.") > 0 Then
                                        supporttrue = False
                                    End If
                                End If
                                If supporttrue = True Then hisvar = True

                            End If
                        End If
                    Next
                    ' For Product values below 4, any non-zero GetVisibleHisVar forces the HisVar
                    ' row on even when the scan found nothing displayable.
                    If game.Data.Product < 4 And game.HandyFunctionsObj.GetVisibleHisVar(l) <> 0 Then hisvar = True
                    Dim windowwidth As Int32
                    ' The usable width grows with the screen beyond 1280 pixels; a 1600-wide
                    ' screen gives 465 + 320 = 785.
                    windowwidth = 465 + Max(0, game.ScreenWidth - 1280)
                    Dim picture8 As Bitmap
                    ' The description layout is used when the HisVar rule is off, nothing is
                    ' visible or no entry qualified. The two leading line breaks push the
                    ' description text below the commander name drawn on top of it.
                    If game.Data.RuleVar(879) < 1 Or game.HandyFunctionsObj.GetVisibleHisVar(l) < 1 Or hisvar = False Then
                        c = vbCrLf & vbCrLf
                        c = c & game.Data.HistoricalUnitObj(l).Descript
                        a2 = New TextAreaClass2(game, 340, 5, game.MarcFont13, c, 12, BackBitmap, x3 + 110, y3 - 12, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False)
                        picture8 = a2.Paint
                        DrawSimple(g, picture8, x3 + 110, y3 - 12)
                        AddMouse(New Rectangle(x3 + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50, -1)

                        DrawTextColouredMarc(g, game.Data.HistoricalUnitObj(l).CommanderName, game.MarcFont6, x3 + 125, 15, Color.White, False)
                    Else

                        ' In the HisVar layout, the text area is only a short header strip, at
                        ' most 600 wide, with the commander name placed further right to leave
                        ' room for the icons.
                        a2 = New TextAreaClass2(game, Min(600, windowwidth), 2, game.MarcFont13, "", 8, BackBitmap, x3 + 110, y3 - 7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False)
                        picture8 = a2.Paint
                        DrawSimple(g, picture8, x3 + 110, y3 - 7)
                        AddMouse(New Rectangle(x3 + 105, 5, Min(600, windowwidth), 45), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                        DrawTextColouredMarc(g, game.Data.HistoricalUnitObj(l).CommanderName, game.MarcFont6, x3 + 365, 15, Color.White, False)
                        ' boxheight is a fixed vertical offset of -42 that moves the whole icon
                        ' row up into the header area.
                        cx = 110
                        yy = 0
                        boxheight = -42
                        ' Icons are 35 pixels apart starting at cx 110, so the row holds at most
                        ' nine shown entries before cx reaches 425. z1 starts at 0 and advances
                        ' over every entry, shown or not.
                        Do While (cx < 425)
                            ' Once z1 passes HisVarCount, cx is set to 425 to end the loop;
                            ' skipped entries do not advance cx.
                            If game.Data.HistoricalUnitObj(l).HisVarCount >= z1 Then
                                hisvar = True
                                If game.Data.HistoricalUnitObj(l).HisVarType(z1) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(l).HisVarType(z1)) = "1" Then
                                        hisvar = False
                                    End If
                                End If
                                If game.Data.HistoricalUnitObj(l).HisVarSmall(z1) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(l).HisVarSmall(z1)), "trans.") > 0 Then
                                        hisvar = False
                                    End If
                                End If
                                If hisvar = True And (game.Data.HistoricalUnitObj(l).HisVarNato(z1) > 0 Or game.Data.HistoricalUnitObj(l).HisVarSmall(z1) > -1) Then
                                    DrawBlockGradient2(g, x3 + cx + 35, 51 + boxheight, 2, 41, game.MarcCol3, game.MarcCol2)
                                    c = VB.Trim(Str(game.Data.HistoricalUnitObj(l).HisVarValue(z1)))
                                    sizez = g.MeasureString(c, game.MarcFont8b)

                                    ' The value text and the icon share the same left x, derived
                                    ' by centering the value's measured width on cx + 18.
                                    n = x3 + cx + 18 - sizez.Width / 2

                                    DrawTextColouredMarc(g, c, game.MarcFont8b, n, 73 + boxheight, Color.White, False)
                                    If game.Data.HistoricalUnitObj(l).HisVarSmall(z1) > -1 Then
                                        picture8 = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(l).HisVarSmall(z1)), 0)
                                        DrawSimple(g, picture8, n, 54 + boxheight)

                                    Else
                                        ' The NATO icon is only drawn when its index is below the
                                        ' NATO table's upper bound; otherwise only the value and
                                        ' separator appear.
                                        If game.Data.HistoricalUnitObj(l).HisVarNato(z1) < game.NATO.GetUpperBound(0) Then
                                            picture8 = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(l).HisVarNato(z1)), 0)
                                            DrawSimple(g, picture8, n, 54 + boxheight)
                                        End If
                                    End If

                                    ' Tooltips describing each HisVar type are registered only
                                    ' when viewing your own regime's unit.
                                    If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                                        AddMouse(New Rectangle(n, 54 + boxheight, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(l).HisVarType(z1)), -1, -1)

                                    End If
                                    cx += 35

                                    yy += 1
                                End If

                            Else
                                ' Forcing cx to 425 ends the icon row once every HisVar entry has
                                ' been examined.
                                cx = 425
                            End If
                            z1 += 1

                        Loop

                        cx = 110

                    End If

                    a2 = Nothing
                    Dim mode3 As Int32
                    mode3 = 0
                    ' mode3 = 1 allows the hand cards to be shown: fog of war off, own or allied
                    ' unit, no unit selected, or round 0.
                    If game.Data.FOWOn = False Then
                        mode3 = 1
                    End If
                    If unr > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                            mode3 = 1
                        End If

                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) = True Then
                            mode3 = 1
                        End If
                    End If
                    If unr = -1 Then mode3 = 1
                    If game.Data.Round = 0 Then mode3 = 1

                    Dim numbercard As Int32
                    numbercard = game.Data.HistoricalUnitObj(l).HandCardCounter + 1
                    Dim xfactor As Int32
                    ' Cards are spread across windowwidth with at most 107 pixels per step (card
                    ' width 105 plus a gap). For example, six cards in 465 pixels step 465 / 6 =
                    ' 77.5, which rounds to 78, so the cards overlap.
                    If numbercard > 0 Then xfactor = windowwidth / numbercard
                    If xfactor > 107 Then xfactor = 107
                    If mode3 = 1 Then
                        Dim cardshown As Int32
                        cardshown = -1
                        Dim deckcard As Boolean = False
                        ' cardhover encodes the hovered card: 5000 + i is hand slot i and 7000 + i
                        ' is deck slot i. A value below 5000 leaves cardshown at -1 so nothing is
                        ' highlighted.
                        If cardhover < 7000 Then
                            ' A hand index beyond the last card is clamped to the last slot, for
                            ' example after cards have left the hand.
                            If cardhover - 5000 > game.Data.HistoricalUnitObj(l).HandCardCounter Then
                                cardhover = game.Data.HistoricalUnitObj(l).HandCardCounter + 5000
                            End If
                            If cardhover >= 5000 Then
                                cardshown = game.Data.HistoricalUnitObj(l).HandCard(cardhover - 5000)
                            End If
                        Else
                            ' A deck card can be the highlighted ID even though only hand cards
                            ' are drawn below.
                            cardshown = game.Data.HistoricalUnitObj(l).DeckCard(cardhover - 7000)
                            deckcard = True
                        End If

                        ' At most 16 cards (slots 0 to 15) are drawn, whatever HandCardCounter
                        ' holds.
                        zz = Min(15, game.Data.HistoricalUnitObj(l).HandCardCounter)
                        cx = x3 + 110
                        cy = 64
                        For i = 0 To zz

                            highlightcard = False
                            ' Highlighting compares card IDs rather than slots, so every hand copy
                            ' of the hovered card is highlighted.
                            If cardshown = game.Data.HistoricalUnitObj(l).HandCard(i) Then

                                highlightcard = True
                            End If
                            ' Highlighted cards go through Draw with 0.2 colour factors instead of
                            ' DrawSimple; both branches build the same card bitmap.
                            If highlightcard = True Then
                                picture8 = game.CustomBitmapObj.DrawActionCardMarc2(game.Data.UnitObj(unr).Regime, game.Data.HistoricalUnitObj(l).HandCard(i), -1, 2, False, 0)
                                Draw(g, picture8, cx, cy, 0.2, 0.2, 0.2, 1)
                            Else
                                picture8 = game.CustomBitmapObj.DrawActionCardMarc2(game.Data.UnitObj(unr).Regime, game.Data.HistoricalUnitObj(l).HandCard(i), -1, 2, False, 0)
                                DrawSimple(g, picture8, cx, cy)
                            End If
                            ' The click value 5000 + i uses the same encoding that cardhover is
                            ' read with above.
                            AddMouse(New Rectangle(cx, cy, 105, 147), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(l).HandCard(i)).Title & vbCrLf & "Click it to select it.", 5000 + i, -1)
                            cx += xfactor
                        Next
                    End If

                End If


            End If
        End If


    End Sub



    ''' <summary>
    ''' Shows the target hex's visible units and the queued attacking units as two rows of up to 16
    ''' icons each. Clicking an icon that is not the selected unit sends 10000 + the unit index.
    ''' </summary>
    Sub CombatTab(ByVal g As Graphics)
        ' With RuleVar(701) on and left/right click mode active, the 1280 variant draws the tab
        ' instead, and nothing here runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode Then
            CombatTab1280(g)
            Exit Sub
        End If
        Dim i As Int32
        Dim a As Int32
        Dim e As Int32
        Dim g2 As Int32

        Dim land As Int32
        Dim sizez As SizeF

        Dim h As Int32
        Dim sprite As Int32

        sizez = New SizeF()
        Dim x3 As Int32
        Dim terrain1 As Int32
        ' The panel is centred for wider windows; w 1280 gives x3 = 580 + 128 = 708.
        x3 = 580 + (w - 1024) / 2
        Dim y3 As Int32
        e = 0
        Dim unitnr As Int32

        DrawTextColouredMarc(g, "TARGET", game.MarcFont4, x3 - 90, 35, Color.White, False)
        DrawTextColouredMarc(g, "HEX", game.MarcFont4, x3 - 80, 55, Color.White, False)

        DrawTextColouredMarc(g, "ATTACKING", game.MarcFont4, x3 - 105, 140, Color.White, False)
        DrawTextColouredMarc(g, "UNITS", game.MarcFont4, x3 - 85, 160, Color.White, False)

        terrain1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        sprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr

        unitnr = -1
        g2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
        ' This first pass only counts the units the current player can see; unitnr ends at count -
        ' 1, so -1 means none are visible.
        For a = 0 To g2
            h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(a)
            If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then unitnr += 1
        Next
        Dim Highlight As Boolean
        ' Units are drawn only when the hex has valid terrain and sprite data and at least one
        ' unit is visible; otherwise just the empty frame is drawn.
        If terrain1 > -1 And sprite > -1 And unitnr > -1 Then
            land = game.Data.LandscapeTypeObj(terrain1).BasicPicID(sprite)

            i = unitnr
            unitnr = -1
            g2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            DrawLeather(g, x3 + 20, 5, 410, 110)
            DrawBlockGradient2(g, x3 + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawFrame(OwnBitmap, BackBitmap, g, x3 + 20, 5, 400, 100, -1, -1)
            For a = 0 To g2
                h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(a)
                If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then
                    unitnr += 1

                    ' Visible units 0 to 7 fill the top row and 8 onward the second row, each 48
                    ' pixels apart. For w 1280, unit 3 sits at 708 + 30 + 144 = 882; indices
                    ' beyond 15 continue off to the right.
                    If unitnr <= 7 Then
                        y3 = 10
                        x3 = 580 + (w - 1024) / 2
                        x3 += 30 + unitnr * 48
                    Else
                        y3 = 55
                        x3 = 580 + (w - 1024) / 2
                        x3 += 30 + (unitnr - 8) * 48
                    End If

                    Highlight = False
                    ' The currently viewed unit is highlighted and its click region carries 0
                    ' instead of a unit code.
                    If game.EditObj.UnitSelected = h Then
                        Highlight = True
                    End If
                    game.CustomBitmapObj.DrawUnit(h, Highlight, g, x3, y3, True, -1, -1, -1, False, -1)
                    If game.EditObj.UnitSelected = h Then
                        AddMouse(New Rectangle(x3, y3, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)

                    Else
                        ' 10000 + h lets the click handler tell a unit click apart from card
                        ' clicks in the 5000 and 7000 ranges.
                        AddMouse(New Rectangle(x3, y3, 37, 37), "TARGET UNIT", "Click for details.", 10000 + h, -1)
                    End If
                End If
            Next

        Else
            If terrain1 > -1 And sprite > -1 Then land = game.Data.LandscapeTypeObj(terrain1).BasicPicID(sprite)

            DrawLeather(g, x3 + 20, 5, 410, 110)
            DrawBlockGradient2(g, x3 + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawFrame(OwnBitmap, BackBitmap, g, x3 + 20, 5, 400, 100, -1, -1)
        End If



        x3 = 580 + (w - 1024) / 2
        e = 0
        unitnr = -1
        ' TempUnitList holds the attacking units; unlike the target hex, every entry is shown with
        ' no visibility check.
        g2 = game.EditObj.TempUnitList.counter
        For a = 0 To g2
            h = game.EditObj.TempUnitList.unr(a)
            unitnr += 1
        Next
        DrawLeather(g, x3 + 20, 110, 410, 110)
        DrawBlockGradient2(g, x3 + 20, 110, 399, 99, game.MarcCol1, game.MarcCol2)
        DrawFrame(OwnBitmap, BackBitmap, g, x3 + 20, 110, 400, 100, -1, -1)
        ' The attacking-units frame is always drawn, but its icons only when the list has at least
        ' one entry.
        If unitnr > -1 Then
            i = unitnr
            unitnr = -1
            g2 = game.EditObj.TempUnitList.counter
            For a = 0 To g2
                h = game.EditObj.TempUnitList.unr(a)
                unitnr += 1

                ' Same two-row layout as the target hex, shifted down to y 115 and 160.
                If unitnr <= 7 Then
                    y3 = 115
                    x3 = 580 + (w - 1024) / 2
                    x3 += 30 + unitnr * 48
                Else
                    y3 = 160
                    x3 = 580 + (w - 1024) / 2
                    x3 += 30 + (unitnr - 8) * 48
                End If
                Highlight = False
                If game.EditObj.UnitSelected = h Then
                    Highlight = True
                End If
                game.CustomBitmapObj.DrawUnit(h, Highlight, g, x3, y3, True, -1, -1, -1, False, -1)
                If game.EditObj.UnitSelected = h Then
                    AddMouse(New Rectangle(x3, y3, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)

                Else
                    AddMouse(New Rectangle(x3, y3, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + h, -1)
                End If

            Next

        End If

    End Sub


End Class
