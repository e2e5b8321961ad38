' Paints the officer panel for the selected unit onto the given Graphics and registers its
' tooltips and click regions through AddMouse and AddSubPart. OfficerTab either hands the work to
' OfficerTab1280 or draws staff ratio boxes, the computed staff combat bonus, the commander
' portrait with either his description or a strip of his HisVar icons, and a grid of up to 16 hand
' and deck card slots. The grid reads the cardsel and cardhover fields, encoded as 5000 plus a
' hand index or 7000 plus a deck index, to mark the chosen slot and draw an enlarged copy with a
' VIEW CARD button whose id lands in playcardid, fakeid or playcard2id. Nothing is drawn unless
' the unit passes the visibility check and has a historical commander.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' Every panel element is positioned from topoffset, so the same layout shifts sideways as the
    ''' window width changes.
    ''' </summary>
    Public Sub OfficerTab(ByVal g As Graphics)
        ' With rule 701 active and left/right click mode on, OfficerTab1280 paints the whole tab
        ' and this method stops.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            OfficerTab1280(g)
            Exit Sub
        End If

        Dim j, k, l, i, x, y, o, p, he, hg As Integer
        Dim isDeckCard As Boolean
        Dim z, z2 As Integer
        Dim t As String
        Dim size As New SizeF
        Dim bmp11 As Bitmap
        Dim SelUnit, SelHisUnit As Integer
        Dim repeat2, multipleexist As Boolean
        Dim Regime As Integer
        Dim check As Coordinate
        Dim holdtext As TextAreaClass2

        Dim topoffset As Integer
        ' Worked example: w = 1280 gives 440 + 256 / 2 = 568, while w = 1024 gives 440.
        topoffset = CInt(440 + (w - 1024) / 2)

        ' SelHisUnit stays -1 when no unit is selected, which keeps every drawing branch below
        ' from running.
        SelUnit = game.EditObj.UnitSelected
        If SelUnit > -1 Then
            SelHisUnit = game.Data.UnitObj(SelUnit).Historical
        Else
            SelHisUnit = -1
        End If
        ' check.x acts as a visibility level: own units, round 0 or fog of war off count as 3,
        ' otherwise GetReconMinusHide decides; the panel is drawn only when the level exceeds 1.
        If SelUnit > -1 Then
            If game.Data.UnitObj(SelUnit).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
                check.x = 3
            Else
                check = game.HandyFunctionsObj.GetReconMinusHide(SelUnit, game.Data.Turn, False)
            End If
        Else
            check.x = 3
        End If
        If check.x > 1 Then
            If SelHisUnit > -1 Then
                ' A commander without a sprite (CommanderSpriteID below 0) gets only the staff to
                ' troops box; the bonus, portrait and card sections live in the other branch.
                If game.Data.HistoricalUnitObj(SelHisUnit).CommanderSpriteID < 0 Then
                    j = game.HandyFunctionsObj.GetStaffPoints(SelUnit)
                    k = game.HandyFunctionsObj.GetStaffNeeded(SelUnit)
                    DrawMod.DrawBlockGradient2(g, topoffset + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, topoffset + 5, 191, 80, 19, -1, -1)
                    ' k is forced to at least 1 so the ratio never divides by zero; 150 staff
                    ' points over 100 needed prints S:T = 1.5, with Trim removing the leading
                    ' space Str adds to positive numbers.
                    If k = 0 Then k = 1
                    t = Trim(Str(Math.Round((j / k), 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " & t, game.BradatroFont5, topoffset + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(topoffset + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1, -1)
                Else
                    j = game.HandyFunctionsObj.GetStaffPoints(SelUnit)
                    k = game.HandyFunctionsObj.GetStaffNeeded(SelUnit)
                    If k = 0 Then k = 1

                    o = CInt(40 * (j / k))
                    If o > 80 Then o = 80

                    ' p holds the commander's StaffSize, the most staff points he can handle; it
                    ' feeds the O:S ratio below before being reused as the card slot counter.
                    p = game.Data.HistoricalUnitObj(SelHisUnit).StaffSize
                    o = CInt(40 * (p / k))
                    If o > 80 Then o = 80

                    Dim ChistoricalmodReal As Integer
                    Dim CstaffmodReal As Integer
                    Dim CstaffmodRealsum As Integer
                    Dim CstaffmodRealnouse As Integer
                    Dim CmouseoverbarReal2 As Integer

                    Dim StaffXp As Integer
                    Dim StaffXpsum As Integer

                    'Xp modifier for commander, also affects staff effectiveness
                    If game.Data.UnitObj(SelUnit).Historical > -1 Then
                        ' The skill modifier counts only when the commander has a staff size, and
                        ' for Type 6 and above only when rule 927 is 0; with StaffSize 0 it keeps
                        ' its starting value of 0.
                        If game.Data.HistoricalUnitObj(SelHisUnit).StaffSize > 0 Then
                            If game.Data.HistoricalUnitObj(SelHisUnit).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                                ' When more staff is needed than the commander can handle, his
                                ' CombatMod is scaled by StaffSize / k: CombatMod 20, StaffSize 50
                                ' and k 100 give 20 * 0.5 = 10.
                                If k > game.Data.HistoricalUnitObj(SelHisUnit).StaffSize Then
                                    ChistoricalmodReal = CInt(game.Data.HistoricalUnitObj(SelHisUnit).CombatMod * Math.Min(1.0, game.Data.HistoricalUnitObj(SelHisUnit).StaffSize / k))
                                Else
                                    ChistoricalmodReal = game.Data.HistoricalUnitObj(SelHisUnit).CombatMod
                                End If
                            Else
                                ChistoricalmodReal = 0
                            End If
                        End If
                    End If


                    ' Each subformation adds StaffPts * Qty to the raw total, and the same amount
                    ' weighted by Xp / 100, its type's StaffCombatMod and the staff coverage
                    ' min(1, j / k) to the weighted total.
                    If game.Data.UnitObj(SelUnit).SFCount > -1 Then
                        For t2 = 0 To game.Data.UnitObj(SelUnit).SFCount
                            CstaffmodRealnouse += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Type).StaffPts _
                            * game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Qty
                            CmouseoverbarReal2 += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Type).StaffPts _
                            * game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Qty * (game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(SelUnit).SFList(t2)).Type).StaffCombatMod * Math.Min(1.0, j / k)
                        Next
                    End If
                    If CstaffmodRealnouse > 0 Then
                        ' Weighted over raw total gives the XP-based staff bonus in percent:
                        ' StaffPts 2, Qty 10, Xp 50, StaffCombatMod 0.4 and full coverage give 100
                        ' * 4 / 20 = 20%. With no staff points the bonus is 0 and no division
                        ' happens.
                        CstaffmodReal = CInt(100 * (CmouseoverbarReal2 / CstaffmodRealnouse))
                    Else
                        CstaffmodReal = 0
                    End If
                    ' The commander's skill scales only the XP part: 20% with a skill modifier of
                    ' 10 becomes 20 * 1.1 = 22%.
                    CstaffmodRealsum = CInt(CstaffmodReal * ((100 + ChistoricalmodReal) / 100))
                    ' The base bonus, 100 * RuleVar(140) scaled by staff coverage, is added to
                    ' both totals; with RuleVar(140) = 0.1 and full coverage that adds 10, giving
                    ' CstaffmodReal 30 and CstaffmodRealsum 32 in the running example.
                    CstaffmodReal += CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k))

                    Regime = game.HandyFunctionsObj.GetStaffCombatMod(SelUnit)

                    CstaffmodRealsum += CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k))


                    ' A positive total gets an explicit plus sign; zero prints as 0 and negatives
                    ' keep the minus sign Str produces.
                    If CstaffmodRealsum > 0 Then
                        DrawMod.DrawTextColouredBradatro(g, "+" & Trim(Str(CstaffmodRealsum)) & "%", game.BradatroFont12, (topoffset + 5), 103, Color.White, False)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, "" & Trim(Str(CstaffmodRealsum)) & "%", game.BradatroFont12, (topoffset + 5), 103, Color.White, False)
                    End If
                    ' The tooltip breakdown subtracts the base again: StaffXp recovers the plain
                    ' XP part (20 in the example) and StaffXpsum the skill-scaled part (22).
                    StaffXp = CstaffmodReal - CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k))
                    StaffXpsum = CInt(((100 + ChistoricalmodReal) / 100) * (CstaffmodReal - CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k))))
                    ' Rule 976 below 1 selects the detailed tooltips; commanders of Type below 6,
                    ' or any type when rule 927 is 0, get the wording with the officer-skill line,
                    ' others get the HQ wording without it, matching the zero skill modifier set
                    ' for them above.
                    If game.Data.RuleVar(976) < 1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(SelUnit).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle((topoffset + 5), 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(StaffXp)) & "%. " & vbCrLf & "Staff bonus is increased with " & Trim(Str(ChistoricalmodReal)) & "% for officer skill." & vbCrLf & "Resulting in a modified staff bonus of " & Trim(Str(StaffXpsum)) & "%." & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(CstaffmodRealsum)) & "% total bonus.", -1, -1)
                        Else
                            AddMouse(New Rectangle((topoffset + 5), 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this HQ." & vbCrLf & "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(StaffXp)) & "%. " & vbCrLf & "Base bonus and staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(CstaffmodRealsum)) & "% total bonus.", -1, -1)
                        End If
                    Else
                        AddMouse(New Rectangle((topoffset + 5), 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1.0, j / k)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(StaffXp)) & "%. " & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(CstaffmodRealsum)) & "% total bonus.", -1, -1)

                    End If

                    ' The political value and officer to staff boxes appear only when rule 976 is
                    ' below 1, stacked above the S:T box at y 140 and 165.
                    If game.Data.RuleVar(976) < 1 Then
                        DrawMod.DrawBlockGradient2(g, topoffset + 5, 140, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, topoffset + 5, 141, 80, 19, -1, -1)
                        ' The PP value is shown raw; the tooltip reads a negative value as
                        ' replacement cost and a positive one as appointment cost.
                        t = game.Data.HistoricalUnitObj(SelHisUnit).PP.ToString
                        DrawMod.DrawTextColouredBradatro(g, "POL = " & t, game.BradatroFont5, topoffset + 10, 145, Color.White, False)
                        AddMouse(New Rectangle(topoffset + 10, 141, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." & vbCrLf & "A positive political value is the cost to appoint the officer.", -1, -1)


                        DrawMod.DrawBlockGradient2(g, topoffset + 5, 165, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, topoffset + 5, 166, 80, 19, -1, -1)
                        ' O:S divides the commander's StaffSize by the staff points present,
                        ' floored at 1 to avoid dividing by zero: StaffSize 120 over 100 points
                        ' shows 1.2.
                        t = Trim(Str(Math.Round((p / Math.Max(1, j)), 2)))
                        DrawMod.DrawTextColouredBradatro(g, "O:S = " & t, game.BradatroFont5, topoffset + 10, 170, Color.White, False)
                        AddMouse(New Rectangle(topoffset + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & vbCrLf & "If below 1 the officer has to much staff for his ability." & vbCrLf & "Maximum staff points officer can command = " & Trim(Str(p)) & "." & vbCrLf & "Current staff points under command = " & Trim(Str(j)), -1, -1)
                    End If


                    ' The staff to troops box sits in the same spot as in the sprite-less branch
                    ' but carries the minimum-complement tooltip.
                    DrawMod.DrawBlockGradient2(g, topoffset + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, topoffset + 5, 191, 80, 19, -1, -1)
                    t = Trim(Str(Math.Round((j / k), 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " & t, game.BradatroFont5, topoffset + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(topoffset + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." & vbCrLf & "If below 1.0 there is not enough staff to command all troops. see details tab.", -1, -1)


                    'Display Commander
                    DrawMod.DrawOfficer(g, SelHisUnit, topoffset, 5, 95, 105)
                    ' The portrait region carries click id 50, the same id as the name and
                    ' description regions registered below.
                    AddMouse(New Rectangle(topoffset, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50, -1)

                    ' noportrait becomes true when any HisVar entry with no NATO icon (0 or below)
                    ' or with a small picture is not hidden by a TempString(1400 + type) flag of
                    ' "1" or by a picture name containing trans.; it helps decide whether the icon
                    ' strip replaces the description.
                    Dim noportrait As Boolean
                    noportrait = False
                    For j2 = 0 To game.Data.HistoricalUnitObj(SelHisUnit).HisVarCount
                        If game.Data.HistoricalUnitObj(SelHisUnit).HisVarCount >= j2 Then
                            If game.Data.HistoricalUnitObj(SelHisUnit).HisVarNato(j2) <= 0 Or game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(j2) > -1 Then
                                repeat2 = True
                                If game.Data.HistoricalUnitObj(SelHisUnit).HisVarType(j2) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(SelHisUnit).HisVarType(j2)) = "1" Then repeat2 = False
                                End If
                                If game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(j2) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(j2)), "trans.") > 0 Then repeat2 = False
                                End If
                                If repeat2 = True Then noportrait = True
                            End If
                        End If
                    Next j2
                    ' GetVisibleHisVar's result is combined bitwise with a Boolean here, so any
                    ' nonzero count acts as true; the next line compares it as a number.
                    If game.Data.Product < 4 And game.HandyFunctionsObj.GetVisibleHisVar(SelHisUnit) Then noportrait = True
                    ' The description is shown when rule 879 is below 1, the commander has no
                    ' visible HisVars, or noportrait stayed false; otherwise the HisVar icon strip
                    ' is drawn.
                    If game.Data.RuleVar(879) < 1 Or game.HandyFunctionsObj.GetVisibleHisVar(SelHisUnit) < 1 Or noportrait = False Then

                        ' Two leading blank lines push the description text below the commander
                        ' name drawn at y 15.
                        t = vbCrLf & vbCrLf
                        t = t & game.Data.HistoricalUnitObj(SelHisUnit).Descript
                        holdtext = New TextAreaClass2(game, 340, 5, game.BradatroFont13, t, 12, BackBitmap, topoffset + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False)
                        bmp11 = holdtext.Paint()
                        DrawMod.DrawSimple(g, bmp11, topoffset + 110, -7)
                        AddMouse(New Rectangle(topoffset + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50, -1)

                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(SelHisUnit).CommanderName, game.BradatroFont6, topoffset + 125, 15, Color.White, False)

                    Else
                        ' hisvars

                        holdtext = New TextAreaClass2(game, 340, 5, game.BradatroFont13, "", 12, BackBitmap, topoffset + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False)
                        ' An empty text area still paints the backdrop panel; its mouse region is
                        ' only 45 high so the icon strip below keeps its own tooltips.
                        bmp11 = holdtext.Paint()
                        DrawMod.DrawSimple(g, bmp11, topoffset + 110, -7)
                        AddMouse(New Rectangle(topoffset + 105, 5, 280, 45), "OFFICER INFO", "Click to get full stats and biography", 50, -1)

                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(SelHisUnit).CommanderName, game.BradatroFont6, topoffset + 125, 15, Color.White, False)


                        ' l is the strip's x cursor starting at 110; each shown entry takes a
                        ' 35-pixel slot and the loop ends at 425, so at most 9 entries fit ((425 -
                        ' 110) / 35). z walks the entries and z2 counts those drawn.
                        l = 110
                        z2 = 0
                        z = 0
                        Do While l < 425
                            ' Once z passes HisVarCount, l is set to 425 to end the loop.
                            If game.Data.HistoricalUnitObj(SelHisUnit).HisVarCount >= z Then
                                ' An entry is skipped when its type (up to 99) is flagged with
                                ' TempString(1400 + type) = "1", when its small picture name
                                ' contains trans., or when it has neither a NATO icon nor a small
                                ' picture.
                                multipleexist = True
                                If game.Data.HistoricalUnitObj(SelHisUnit).HisVarType(z) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(SelHisUnit).HisVarType(z)) = "1" Then
                                        multipleexist = False
                                    End If

                                End If

                                If game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(z) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(z)), "trans.") > 0 Then multipleexist = False
                                End If

                                If multipleexist = True And (game.Data.HistoricalUnitObj(SelHisUnit).HisVarNato(z) > 0 Or game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(z) > -1) Then
                                    ' A thin vertical divider marks the right edge of this
                                    ' 35-pixel slot.
                                    DrawMod.DrawBlockGradient2(g, topoffset + l + 35, 51, 2, 41, game.BradatroCol3, game.BradatroCol2)

                                    t = Trim(Str(game.Data.HistoricalUnitObj(SelHisUnit).HisVarValue(z)))
                                    size = g.MeasureString(t, game.BradatroFont8b)
                                    ' The value text is centred on the slot middle (l + 18); the
                                    ' icon is then drawn at that same x.
                                    x = CInt(topoffset + l + 18 - size.Width / 2)
                                    DrawMod.DrawTextColouredBradatro(g, t, game.BradatroFont8b, x, 73, Color.White, False)

                                    ' A small picture takes priority over the NATO icon; a NATO
                                    ' index at or beyond game.NATO's upper bound gets no icon at
                                    ' all.
                                    If game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(z) > -1 Then
                                        bmp11 = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(SelHisUnit).HisVarSmall(z)), 0)
                                        DrawMod.DrawSimple(g, bmp11, x, 54)
                                    ElseIf game.Data.HistoricalUnitObj(SelHisUnit).HisVarNato(z) < game.NATO.GetUpperBound(0) Then
                                        bmp11 = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(SelHisUnit).HisVarNato(z)), 0)
                                        DrawMod.DrawSimple(g, bmp11, x, 54)
                                    End If
                                    ' The type's description tooltip from TempString(1200 + type)
                                    ' is offered only for the player's own units.
                                    If game.Data.Turn = game.Data.UnitObj(SelUnit).Regime Then
                                        AddMouse(New Rectangle(x, 54, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(SelHisUnit).HisVarType(z)), -1, -1)
                                    End If

                                    l += 35
                                    z2 += 1
                                End If

                            Else
                                l = 425
                            End If
                            z += 1
                        Loop
                        l = 110

                        ' The top rule spans the drawn slots, capped at 315 = 9 * 35, the strip's
                        ' widest possible extent.
                        DrawMod.DrawBlock(g, topoffset + l, 50, Math.Min(315, z2 * 35) + 2, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)

                    End If
                    holdtext = Nothing

                    ' Regime is reused as a flag here: 1 allows the hand and deck cards to be
                    ' shown, which holds with fog of war off, for own or allied units, or in round
                    ' 0.
                    Regime = 0
                    If game.Data.FOWOn = False Then Regime = 1
                    If SelUnit > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(SelUnit).Regime Then Regime = 1
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(SelUnit).Regime, False) = True Then Regime = 1
                    End If
                    If SelUnit = -1 Then Regime = 1
                    If game.Data.Round = 0 Then
                        Regime = 1
                    End If

                    If Regime = 1 Then
                        'handkarten
                        o = 0
                        p = 0


                        ' HandCardCounter is treated as the last index, so p = min(15, counter)
                        ' draws at most 16 hand cards, and a counter of -1 draws none.
                        p = Math.Min(15, game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter)

                        ' Slots 0 to 7 form the first row at y 110 and slots 8 to 15 the second at
                        ' y 160, 37 pixels apart: slot 9 lands at x = 37 + topoffset + 110.
                        For i = 0 To p
                            If i <= 7 Then
                                x = i * 37 + topoffset + 110
                                y = 110
                            End If
                            If i > 7 And p <= 15 Then
                                x = (i - 8) * 37 + topoffset + 110
                                y = 160
                            End If

                            ' The selected card, or the hovered one when nothing is selected, goes
                            ' through DrawMod.Draw with 0.2 factors instead of DrawSimple to set
                            ' it apart; hand cards use ids 5000 + index.
                            If cardsel = 5000 + i Or _
                            (cardsel = -1 And cardhover = 5000 + i) Then
                                bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, game.Data.HistoricalUnitObj(SelHisUnit).HandCard(i), -1, 3, False, 0)
                                DrawMod.Draw(g, bmp11, x, y, 0.2, 0.2, 0.2, 1)
                            Else
                                bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, game.Data.HistoricalUnitObj(SelHisUnit).HandCard(i), -1, 3, False, 0)
                                DrawMod.DrawSimple(g, bmp11, x, y)
                            End If
                            AddMouse(New Rectangle(x, y, 33, 46), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(SelHisUnit).HandCard(i)).Title & vbCrLf & "Click it to select it.", 5000 + i, -1)
                        Next


                        ' Deck cards already in the hand are left out, as are cards with
                        ' LimitedShow 1 for commanders of Type above 5 or LimitedShow 2 for Type
                        ' below 6.
                        For i = 0 To game.Data.HistoricalUnitObj(SelHisUnit).DeckCardCounter
                            o = 0
                            For j = 0 To game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter
                                If game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i) = game.Data.HistoricalUnitObj(SelHisUnit).HandCard(j) Then
                                    o = 1
                                End If
                            Next
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i)).LimitedShow = 1 And game.Data.HistoricalUnitObj(SelHisUnit).Type > 5 Then o = 1
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i)).LimitedShow = 2 And game.Data.HistoricalUnitObj(SelHisUnit).Type < 6 Then o = 1

                            ' Shown deck cards continue the slot count p after the hand cards;
                            ' slots past 15 are not drawn though the loop keeps running, and the
                            ' id uses the deck index (7000 + i), not the slot.
                            If o = 0 Then
                                p += 1
                                If p <= 15 Then
                                    If p <= 7 Then
                                        x = p * 37 + topoffset + 110
                                        y = 110
                                    End If
                                    If p > 7 And p <= 15 Then
                                        x = (p - 8) * 37 + topoffset + 110
                                        y = 160
                                    End If

                                    If cardsel = 7000 + i Or _
                                    (cardsel = -1 And cardhover = 7000 + i) Then
                                        bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i), -1, 3, True, game.Data.HistoricalUnitObj(SelHisUnit).DeckChance(i))
                                        DrawMod.Draw(g, bmp11, x, y, 0.2, 0.2, 0.2, 1)
                                    Else
                                        bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i), -1, 3, True, game.Data.HistoricalUnitObj(SelHisUnit).DeckChance(i))
                                        DrawMod.DrawSimple(g, bmp11, x, y)
                                    End If
                                    AddMouse(New Rectangle(x, y, 33, 46), "DECK CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(i)).Title & vbCrLf & Trim(Str(game.Data.HistoricalUnitObj(SelHisUnit).DeckChance(i))) & "% chance to get it as handcard.", 7000 + i, -1)
                                End If
                            End If
                        Next

                        'mouse over
                        If cardsel >= 5000 Then
                            ' The enlarged card and its button sit at a fixed spot right of the
                            ' grid, at topoffset + 457.
                            x = topoffset + 397 + 60
                            y = 10
                            If cardsel < 7000 Then
                                ' A selected hand index beyond the current hand is clamped to the
                                ' last card; with an empty hand (counter -1) this yields 4999 and
                                ' the method exits without drawing the enlarged card.
                                If cardsel - 5000 > game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter Then cardsel = game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter + 5000
                                If cardsel >= 5000 Then
                                    he = game.Data.HistoricalUnitObj(SelHisUnit).HandCard(cardsel - 5000)
                                    If Not IsNothing(game.Data.ActionCardObj(he).MouseOver) Then
                                        If game.Data.ActionCardObj(he).MouseOver.Length > 0 Then
                                            ' Clicking the enlarged hand card reports id cardsel +
                                            ' 4000, that is 9000 + index; no region is added when
                                            ' the card's MouseOver is Nothing.
                                            AddMouse(New Rectangle(x, y, 105, 147), "HAND CARD", game.Data.ActionCardObj(he).MouseOver & vbCrLf & "Click to zoom into card", cardsel + 4000, -1)
                                        Else
                                            AddMouse(New Rectangle(x, y, 105, 147), "HAND CARD", "Click to zoom into card", cardsel + 4000, -1)
                                        End If
                                    End If
                                    isDeckCard = False
                                Else
                                    Exit Sub
                                End If
                            Else
                                ' Deck indices are not clamped, and the enlarged deck card only
                                ' gets an information tooltip.
                                he = game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(cardsel - 7000)
                                AddMouse(New Rectangle(x, y, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1, -1)
                                isDeckCard = True
                            End If

                            ' isDeckCard tells the card renderer whether this is a deck card.
                            bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, he, -1, 2, isDeckCard, 0)
                            DrawMod.DrawSimple(g, bmp11, x, y)

                            ' The button is active only when the turn's regime has ResPts covering
                            ' PPCost (or the card is free) and the commander holds enough of the
                            ' card's HisVar cost, if it has one; its id is stored in playcardid.
                            If isDeckCard = False Then
                                'play button
                                If (game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(he).PPCost Or game.Data.ActionCardObj(he).PPCost = 0) And (game.Data.ActionCardObj(he).HisVarCostType = -1 Or game.Data.HistoricalUnitObj(SelHisUnit).GiveHisVarValue(game.Data.ActionCardObj(he).HisVarCostType) >= game.Data.ActionCardObj(he).HisVarCostQty) Then
                                    playcardid = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, "Click to play this actioncard", OwnBitmap, x, y + 152, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x, y + 152, 105, 40, 1)
                                Else
                                    ' Otherwise a disabled button is added whose tooltip lists
                                    ' each unmet cost, and its id is kept in fakeid.
                                    t = "You cannot play this card yet."
                                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.ActionCardObj(he).PPCost Then t = t & vbCrLf & "You do not have the PP to play card."
                                    If game.Data.HistoricalUnitObj(SelHisUnit).GiveHisVarValue(game.Data.ActionCardObj(he).HisVarCostType) < game.Data.ActionCardObj(he).HisVarCostQty Then t = t & vbCrLf & "The commander is missing points to play card."
                                    fakeid = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, t, OwnBitmap, x, y + 152, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x, y + 152, 105, 40, 1)
                                End If
                            Else
                                ' Deck cards get a disabled button, with its id in playcard2id,
                                ' plus a tooltip region covering it.
                                playcard2id = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, "", OwnBitmap, x, y + 152, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x, y + 152, 105, 40, 1)
                                AddMouse(New Rectangle(x, y + 152, 105, 40), "", "This is a deck card. You cannot play it.", -1, -1)
                            End If

                        Else
                            ' Without a selection, a hovered card gets the same enlarged view at
                            ' the same spot, but no button and no click id.
                            If cardhover >= 5000 Then
                                x = topoffset + 397 + 60
                                y = 10

                                If cardhover < 7000 Then
                                    ' The hover index is clamped like the selection, but an empty
                                    ' hand does not end the method here.
                                    If cardhover - 5000 > game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter Then cardhover = game.Data.HistoricalUnitObj(SelHisUnit).HandCardCounter + 5000
                                    If cardhover >= 5000 Then
                                        hg = game.Data.HistoricalUnitObj(SelHisUnit).HandCard(cardhover - 5000)

                                        If Not IsNothing(game.Data.ActionCardObj(hg).MouseOver) Then
                                            If game.Data.ActionCardObj(hg).MouseOver.Length > 0 Then
                                                AddMouse(New Rectangle(x, y, 105, 147), "DECK CARD", game.Data.ActionCardObj(hg).MouseOver, -1, -1)
                                            Else
                                                AddMouse(New Rectangle(x, y, 105, 147), "DECK CARD", "", -1, -1)
                                            End If
                                        End If
                                        isDeckCard = False
                                    End If
                                Else
                                    hg = game.Data.HistoricalUnitObj(SelHisUnit).DeckCard(cardhover - 7000)
                                    AddMouse(New Rectangle(x, y, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1, -1)
                                    isDeckCard = True
                                End If

                                bmp11 = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(SelUnit).Regime, hg, -1, 2, isDeckCard, 0)
                                DrawMod.DrawSimple(g, bmp11, x, y)
                            End If
                        End If
                    End If
                End If

            End If
        End If
    End Sub

End Class
