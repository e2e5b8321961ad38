' Draws the small counter for unit nr, either into the class's scratch bitmap tmpbmp2b, which it
' returns, or onto a caller-supplied Graphics at tx,ty, in which case it returns Nothing. When
' rule variable 492 is positive and Product is at least 6, the whole job goes to DrawUnit_DC4.
' Otherwise the layers are drawn in a fixed order: the tinted background counter, the HQ colour
' stripe, the unit or HQ symbol chosen by subformation weights, the strength text, and then the
' outline rectangles. The recon level from GetReconMinusHide decides how much of the symbol and
' strength is revealed. The background, stripe, symbol, strength and front-zone steps run only
' when OverruleHis is -1; the same-historical and under-HQ outlines run for any OverruleHis.
Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Drawing.Drawing2D

Imports PdfSharp.Pdf
Imports System.Security
Imports System.Text.RegularExpressions

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Renders one small counter through the shared Graphics field g2. forcehighlight brightens the
    ''' counter only when nr is the selected unit. FullRecon is passed on to GetPower for the
    ''' strength value. OverruleHis, OverrulePower and OverruleRegime are passed to DrawUnit_DC4. In
    ''' this path, OverruleRegime only gets its small counter prepared. A non -1 OverruleHis skips
    ''' most of the drawing. Because g2 and tmpbmp2b are shared members, each call that has no toG
    ''' clears and overwrites the bitmap returned by the previous call.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Bitmap

        ' The DC4 call reorders the arguments: FullRecon comes before the three overrule values,
        ' and -1 and False fill DC4's extra parameters. Its result is returned unchanged, so none
        ' of the code below runs.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return DrawUnit_DC4(nr, -1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim qty As Integer
        Dim symbolgroup As Integer
        Dim weight As Integer
        Dim maxgroup As Integer
        Dim designation As Integer
        Dim orgsymbol As Integer
        Dim index1 As Integer
        Dim regime As Integer
        Dim regime2 As Integer
        Dim labelSprite As Integer
        Dim SurroundCheck As Boolean
        Dim MoveOK As Boolean
        Dim people As Integer
        Dim ox As Integer = 0
        Dim oy As Integer = 0
        Dim symbol As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim MaxPop As Integer
        Dim symb As Boolean
        Dim pt As SizeF
        Dim reg As Boolean
        Dim hq As Integer
        Dim gx As Integer
        Dim dr As Integer = 0
        Dim dg As Integer = 0
        Dim db As Integer = 0
        Dim dr2 As Single
        Dim dg2 As Single
        Dim db2 As Single
        ' Only x and y are read. x is the recon level tested against 1 and 2 below, and y is the
        ' partial-recon value given to GetPower.
        Dim reconMinusHide As Coordinate = New Coordinate
        Dim r3 As Single
        Dim g3 As Single
        Dim b3 As Single
        Dim text As String
        Dim mx As Matrix
        ' Holds weight times quantity totals. The first pass indexes it by symbol group. The
        ' second pass zeroes it and indexes it by subformation type.
        Dim AmountInSymbolGroup(0) As Integer

        ' The array always has at least 101 slots (0..100). Otherwise it has SFTypeCounter+1
        ' slots, so every type index fits in the second pass. For example, SFTypeCounter 40 gives
        ' 101 slots, and 250 gives 251.
        If game.Data.SFTypeCounter < 101 Then
            ReDim AmountInSymbolGroup(100)
        Else
            ReDim AmountInSymbolGroup(game.Data.SFTypeCounter)
        End If
        'only draw strengh stat (if designer allows us too)
        If game.Data.RuleVar(344) = 1 And game.EditObj.HideUnit = 0 Then
            ' The change is written to the shared EditObj, so it persists after this call. Later
            ' tests compare HideUnit with 2 to choose historical graphics and designations.
            game.EditObj.HideUnit = 2
        End If

        ' With a caller Graphics, drawing lands on the caller's surface at tx,ty. Otherwise the
        ' scratch bitmap is cleared to fully transparent first, so nothing from an earlier counter
        ' shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        'given un unit, draw the SF's on top of it 
        If OverruleHis = -1 Then
            ' reconMinusHide.x = 3 stands for full knowledge: the unit is your own, the game is before round
            ' 1, or fog of war is off. Later steps read reconMinusHide.x. Values above 1 allow the HQ stripe
            ' and symbol, 2 passes reconMinusHide.y into the strength calculation, and values below 2 show
            ' "?".
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                reconMinusHide.x = 3
            Else
                ' For units of other regimes while fog of war is on, recon depends on what the
                ' current turn's regime can see of nr.
                reconMinusHide = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False) 'this function returns how many SF this unit know about
            End If

            index1 = nr

            ' hq is the unit itself for an HQ, or its parent otherwise. A value of -1 skips the
            ' colour stripe below.
            If game.Data.UnitObj(nr).IsHQ = True Then
                hq = nr
            Else
                hq = game.Data.UnitObj(nr).HQ
            End If

            ' Only the current regime's units after round 0 can show as unable to move. Units with
            ' X of -1 or less count as unable to move. Every other unit counts as able, so it is
            ' drawn at full strength.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    'traditional moveok function
                    MoveOK = game.HandyFunctionsObj.CanUnitMove2(index1)
                Else
                    MoveOK = False
                End If
            Else
                MoveOK = True
            End If

            ' reg selects the brightened counter and stripe-free highlight, while SurroundCheck
            ' only adds the white and black outline. The two are set independently by the order
            ' checks below.
            reg = False

            ' The list is created on demand, so the CheckIfPresent calls below always have a list
            ' to query.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If
            'highight units selected for surrounding
            If game.EditObj.OrderType = Orders.Attack AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'Highlight supporting units
            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'Highlight attacking units
            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'HighLight defending units
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'HighLight Conditional Ambush units
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'HighLight Air Patrols
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(index1) = True Then
                reg = False
                SurroundCheck = True
            End If

            'register damage (highlight the unit to be rebuild and the loose SF)
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = index1 Then
                    reg = True
                End If
                If game.EditObj.OrderTarget = index1 Then
                    reg = True
                End If
            End If

            'register damage (highlight the unit to be rebuild and the loose SF)
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = index1 Then
                    reg = True
                End If
            End If

            'register damage (highlight the unit to be rebuild and the loose SF)
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = index1 Then
                    reg = True
                End If
                If game.EditObj.OrderTarget = index1 Then
                    reg = True
                End If
            End If

            'register damage (highlight the unit to be rebuild and the loose SF)
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = index1 Then
                    reg = True
                End If
            End If

            'Used when a blob of SF is selected
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = index1 Then
                    reg = True
                End If
            End If

            ' With the supply layer on, every unit whose parent HQ equals LayerSupplyHQ is
            ' brightened. An HQ is included only if its own HQ field matches.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    reg = True
                End If
            End If

            ' regime2 stays the owning regime and is used for tint colours and mirroring. regime
            ' may be replaced by the people's RegCol and then drives the counter images, text
            ' colours, HQ sprite and national icon.
            regime2 = game.Data.UnitObj(nr).Regime
            people = game.HandyFunctionsObj.GetUnitPeople(nr)
            regime = regime2

            If game.Data.PeopleObj(people).RegCol > -1 Then
                regime = game.Data.PeopleObj(people).RegCol
            End If

            ' DoTempCounterSmall runs only while TempCountersmall is Nothing, so each regime's
            ' small counter is prepared on its first use.
            If regime > -1 AndAlso IsNothing(game.Data.RegimeObj(regime).TempCountersmall) = True Then
                game.Data.RegimeObj(regime).DoTempCounterSmall()
            End If

            ' The overrule regime's counter is only prepared here. The drawing below still picks
            ' images through regime.
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If
            End If

            ' Units without a regime get the default counter, untinted and never highlighted.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' dr, dg and db are signed offsets added to the base colour. They stay 0 unless
                ' the unit has a historical and rule variable 344 is 1.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    dr = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    dg = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    db = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                ' A people colour (Red above -1) takes precedence. Next comes the owning regime's
                ' colour when historical offsets exist. Otherwise the regime's prepared counter
                ' image is used.
                If game.Data.PeopleObj(people).Red > -1 Then
                    If reg = False Then
                        ' Each channel becomes a 0..1 factor. DrawMod.Draw receives the factor
                        ' minus 1, so a full channel passes 0 and black passes -1. For example,
                        ' people Red 128 plus dr 64 gives 192/256 = 0.75, and -0.25 is passed.
                        dr2 = CType(game.Data.PeopleObj(people).Red + dr, Single) / 256.0
                        dg2 = CType(game.Data.PeopleObj(people).Green + dg, Single) / 256.0
                        db2 = CType(game.Data.PeopleObj(people).Blue + db, Single) / 256.0
                        ' The clamp keeps factors in 0..1 when offsets overflow or go negative.
                        ' For example, Red 200 plus dr 100 gives 300/256 ≈ 1.17, which is clamped
                        ' to 1 and passes 0.
                        If dr2 > 1 Then dr2 = 1
                        If dg2 > 1 Then dg2 = 1
                        If db2 > 1 Then db2 = 1
                        If 0 > dr2 Then dr2 = 0
                        If 0 > dg2 Then dg2 = 0
                        If 0 > db2 Then db2 = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (dr2 - 1), (dg2 - 1), (db2 - 1), 1.0F)
                        ' The outline is a white 17x17 rectangle with a black 15x15 one inset by a
                        ' pixel. It is drawn only for units in TempUnitList under the current
                        ' order, and only when the caller's flag asks for it.
                        If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                        If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)
                    Else
                        ' In the highlighted variant, 0.4 is added after dividing by 256, so each
                        ' factor rises by 0.4 before clamping.
                        dr2 = 0.4 + (game.Data.PeopleObj(people).Red + dr) / 256.0
                        dg2 = 0.4 + (game.Data.PeopleObj(people).Green + dg) / 256.0
                        db2 = 0.4 + (game.Data.PeopleObj(people).Blue + db) / 256.0
                        ' For example, in the highlighted variant Red 128 gives 0.4 + 0.5 = 0.9
                        ' and passes -0.1. Red 200 gives about 1.18 and is clamped to 1.
                        If dr2 > 1 Then dr2 = 1
                        If dg2 > 1 Then dg2 = 1
                        If db2 > 1 Then db2 = 1
                        If 0 > dr2 Then dr2 = 0
                        If 0 > dg2 Then dg2 = 0
                        If 0 > db2 Then db2 = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (dr2 - 1), (dg2 - 1), (db2 - 1), 1.0F)
                        If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                        If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)
                    End If
                Else
                    'draw flag of regime the unit belongs to
                    If dr <> 0 Or dg <> 0 Or db <> 0 Then
                        If reg = False Then
                            dr2 = CType(game.Data.RegimeObj(regime2).Red + dr, Single) / 256.0
                            dg2 = CType(game.Data.RegimeObj(regime2).Green + dg, Single) / 256.0
                            db2 = CType(game.Data.RegimeObj(regime2).Blue + db, Single) / 256.0
                            If dr2 > 1 Then dr2 = 1
                            If dg2 > 1 Then dg2 = 1
                            If db2 > 1 Then db2 = 1
                            If 0 > dr2 Then dr2 = 0
                            If 0 > dg2 Then dg2 = 0
                            If 0 > db2 Then db2 = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (dr2 - 1), (dg2 - 1), (db2 - 1), 1.0F)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)
                        Else
                            dr2 = 0.4 + (game.Data.RegimeObj(regime2).Red + dr) / 256.0
                            dg2 = 0.4 + (game.Data.RegimeObj(regime2).Green + dg) / 256.0
                            db2 = 0.4 + (game.Data.RegimeObj(regime2).Blue + db) / 256.0
                            If dr2 > 1 Then dr2 = 1
                            If dg2 > 1 Then dg2 = 1
                            If db2 > 1 Then db2 = 1
                            If 0 > dr2 Then dr2 = 0
                            If 0 > dg2 Then dg2 = 0
                            If 0 > db2 Then db2 = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (dr2 - 1), (dg2 - 1), (db2 - 1), 1.0F)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)
                        End If
                    Else
                        If reg = False Then
                            ' reg chooses between the regime's normal and highlighted prepared
                            ' counters.
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regime).TempCountersmall, tx, ty)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regime).TempCountersmallHigh, tx, ty)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 16 + 1, 16 + 1, 255, 255, 255, 255, 1)
                            If SurroundCheck And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16 - 1, 16 - 1, 0, 0, 0, 255, 1)

                        End If
                    End If
                End If
            End If
        End If

        If OverruleHis = -1 Then
            ox = 0
            ' This test leaves ox at 0 either way. ox changes only in the minimalist and mirror
            ' cases further down.
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                ox = 0
            End If

            'color stripe of the HQ
            If reconMinusHide.x > 1 AndAlso hq > -1 Then
                dr2 = game.Data.UnitObj(hq).Red
                dg2 = game.Data.UnitObj(hq).Green
                db2 = game.Data.UnitObj(hq).Blue
                r3 = dr2 - 66
                g3 = dg2 - 66
                b3 = db2 - 66
                If 0 > r3 Then r3 = 0
                If 0 > g3 Then g3 = 0
                If 0 > b3 Then b3 = 0
                ' Minimalist counters fill the 16x16 area at alpha 100 for own units or round 0,
                ' and at alpha 20 otherwise.
                If game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hq).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, CInt(dr2), CInt(dg2), CInt(db2), 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, CInt(dr2), CInt(dg2), CInt(db2), 20)
                    End If
                ElseIf game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hq).Regime Then
                    If game.Data.RuleVar(847) = 1 Then
                        If game.Data.UnitObj(nr).IsHQ Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(130, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(130, CInt(r3), CInt(g3), CInt(b3)))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(170, CInt(r3), CInt(g3), CInt(b3)))
                        End If
                    Else
                        DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(255, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(255, CInt(r3), CInt(g3), CInt(b3)))
                    End If
                ElseIf game.Data.RuleVar(847) = 1 Then
                    If game.Data.UnitObj(nr).IsHQ Then
                        DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(170, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(170, CInt(r3), CInt(g3), CInt(b3)))
                    Else
                        DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(170, CInt(r3), CInt(g3), CInt(b3)))
                    End If
                Else
                    DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(128, CInt(dr2), CInt(dg2), CInt(db2)), Color.FromArgb(128, CInt(r3), CInt(g3), CInt(b3)))
                End If
            End If

            ' The national icon of regime (not regime2) is drawn only when minimalist counters are
            ' off and rule variable 847 is 1.
            If Not game.EditObj.PrefMinimalistCounter AndAlso game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(regime).NationalIconSprite, 0), tx, ty, 4, 4, False)
            End If

            labelSprite = -1
            ' Starting at -1 lets a group whose total is 0 still be chosen in the first pass.
            MaxPop = -1
            ' Unit symbols need reconMinusHide.x above 1, and HQs take the separate HQ branch below.
            If reconMinusHide.x > 1 Then
                If Not game.Data.UnitObj(nr).IsHQ Then
                    'find the symbol group with the most weight
                    For i2 = 0 To game.Data.UnitObj(nr).SFCount
                        sfnr = game.Data.UnitObj(nr).SFList(i2)
                        sftype = game.Data.SFObj(sfnr).Type
                        qty = game.Data.SFObj(sfnr).Qty
                        ' While the unit is on the map in a sea hex, subformations whose type's
                        ' Theater is not 1 are left out of the group choice.
                        If game.Data.UnitObj(nr).X > -1 AndAlso sftype > -1 AndAlso (game.Data.SFTypeObj(sftype).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea) Then
                            sftype = -1
                        End If
                        If sftype > -1 Then
                            symbolgroup = game.Data.SFTypeObj(sftype).SymbolGroup
                            weight = game.Data.SFTypeObj(sftype).SymbolWeight
                            If symbolgroup > -1 Then
                                AmountInSymbolGroup(symbolgroup) = AmountInSymbolGroup(symbolgroup) + weight * qty
                                If AmountInSymbolGroup(symbolgroup) > MaxPop Then
                                    MaxPop = AmountInSymbolGroup(symbolgroup)
                                    symbol = symbolgroup
                                End If
                            End If
                        End If
                    Next
                    If symbol > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                        'within that group find the subformation type with the most weight
                        maxgroup = symbol
                        ' Second pass: only types in the winning group maxgroup add to the zeroed
                        ' array, and the heaviest type becomes symbol. MaxPop restarts at 0, so
                        ' types totalling 0 never win and symbol can stay -1.
                        symbol = -1
                        MaxPop = 0
                        For i3 = 0 To game.Data.SFTypeCounter
                            AmountInSymbolGroup(i3) = 0
                        Next
                        For i3 = 0 To game.Data.UnitObj(nr).SFCount
                            sfnr = game.Data.UnitObj(nr).SFList(i3)
                            sftype = game.Data.SFObj(sfnr).Type
                            qty = game.Data.SFObj(sfnr).Qty
                            symbolgroup = game.Data.SFTypeObj(sftype).SymbolGroup
                            weight = game.Data.SFTypeObj(sftype).SymbolWeight
                            If symbolgroup = maxgroup Then
                                AmountInSymbolGroup(sftype) = AmountInSymbolGroup(sftype) + weight * qty
                                If AmountInSymbolGroup(sftype) > MaxPop Then
                                    MaxPop = AmountInSymbolGroup(sftype)
                                    symbol = sftype
                                End If
                            End If
                        Next
                        If symbol > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                            If symbol > -1 Then
                                ' From here on, sfnr holds a sprite id rather than a subformation
                                ' index.
                                sfnr = game.Data.SFTypeObj(symbol).SymbolSpriteID
                            End If
                            ' designation is an extra overlay sprite taken from a historical
                            ' sub-part. A value of -1 means none is drawn.
                            designation = -1
                            If regime2 > -1 And symbol > -1 Then
                                ' The regime's ExtraGraphicUse takes precedence over the people's.
                                ' Each loop runs through ExtraCounter without stopping, so the
                                ' last matching ExtraCode decides the sprite.
                                If game.Data.RegimeObj(regime2).ExtraGraphicUse > -1 Then
                                    For i4 = 0 To game.Data.SFTypeObj(symbol).ExtraCounter
                                        If game.Data.SFTypeObj(symbol).ExtraCode(i4) = game.Data.RegimeObj(regime2).ExtraGraphicUse Then
                                            sfnr = game.Data.SFTypeObj(symbol).ExtraSymbolSpriteID(i4)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                    For i4 = 0 To game.Data.SFTypeObj(symbol).ExtraCounter
                                        If game.Data.SFTypeObj(symbol).ExtraCode(i4) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                            sfnr = game.Data.SFTypeObj(symbol).ExtraSymbolSpriteID(i4)
                                        End If
                                    Next
                                End If
                            End If
                            ' orgsymbol keeps the type-based sprite from before any historical
                            ' replacement.
                            orgsymbol = sfnr
                            'historical unit graphics
                            If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    sfnr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    sfnr = -1
                                End If
                                If sfnr = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                    sfnr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                                symb = True
                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        designation = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                    ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        designation = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                    End If
                                End If
                            End If
                            labelSprite = sfnr
                            regime2 = game.Data.UnitObj(nr).Regime
                            If regime2 > -1 And symbol > -1 Then
                                ' Symbols are tinted with the regime's second colour divided by
                                ' 255. SymbolOverrule or historical graphics force 1,1,1, which
                                ' means no tint.
                                If game.Data.SFTypeObj(symbol).SymbolOverrule Then
                                    dr2 = 1
                                    dg2 = 1
                                    db2 = 1
                                Else
                                    dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 255)
                                    dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 255)
                                    db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 255)
                                End If
                                If symb Then
                                    dr2 = 1
                                    dg2 = 1
                                    db2 = 1
                                End If
                                ' Minimalist counters shift the symbol 1 pixel left, or 2 pixels
                                ' right when mirrored.
                                If game.EditObj.PrefMinimalistCounter Then
                                    ox = -1
                                End If
                                'mirror the symbol
                                If game.Data.RegimeObj(regime2).Mirror And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    mx = New Matrix
                                    mx.Scale(-1, 1)
                                    If IsNothing(toG) Then
                                        mx.Translate(-22, 0)
                                    Else
                                        mx.Translate(-(2 * tx + 22), 0)
                                    End If
                                    g2.Transform = mx
                                    If game.EditObj.PrefMinimalistCounter Then
                                        ox = 2
                                    End If
                                End If
                                ' Three looks are used. An own unit that moved or attacked has its
                                ' factors divided by 1.2, making it darker. All-1 factors are
                                ' drawn plain with DrawSimple. Other factors are tinted. For
                                ' example, dr2 0.6 passes -0.5 when moved and -0.4 normally.
                                If MoveOK Or game.EditObj.PrefMinimalistCounter Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And Not game.EditObj.PrefMinimalistCounter Then
                                        If game.Data.RuleVar(847) = 0 Then
                                            If sfnr > 0 Then
                                                ' Rule variable 847 at 1 moves the symbol 2 pixels
                                                ' down and drops the designation overlay. A sprite
                                                ' id of 0 or less draws no symbol.
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, CSng(-1 + dr2 / 1.2), CSng(-1 + dg2 / 1.2), CSng(-1 + db2 / 1.2), 1)
                                            End If
                                        ElseIf sfnr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, 2 + ty + oy, CSng(-1 + dr2 / 1.2), CSng(-1 + dg2 / 1.2), CSng(-1 + db2 / 1.2), 1)
                                        End If
                                        ' The transform is reset before the designation, so the
                                        ' overlay is never mirrored. The reset also runs when no
                                        ' mirror was set.
                                        g2.ResetTransform()
                                        If designation > -1 And game.Data.RuleVar(847) <> 1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(designation, -1), ox + tx, ty + oy, CSng(-1 + dr2 / 1.2), CSng(-1 + dg2 / 1.2), CSng(-1 + db2 / 1.2), 1)
                                        End If
                                    ElseIf dr2 = 1 And dg2 = 1 And db2 = 1 Then
                                        If game.Data.RuleVar(847) = 0 Then
                                            If sfnr > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy)
                                            End If
                                        ElseIf sfnr > 0 Then
                                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + 2 + oy)
                                        End If
                                        g2.ResetTransform()
                                        If designation > -1 And game.Data.RuleVar(847) <> 1 Then
                                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designation, -1), ox + tx, ty + oy)
                                        End If
                                    Else
                                        If game.Data.RuleVar(847) = 0 Then
                                            If sfnr > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 1)
                                            End If
                                        ElseIf sfnr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + 2 + oy, -1 + dr2, -1 + dg2, -1 + db2, 1)
                                        End If
                                        g2.ResetTransform()
                                        If designation > -1 And game.Data.RuleVar(847) <> 1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(designation, -1), ox + tx, ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 1)
                                        End If
                                    End If
                                Else
                                    ' Units that cannot move, on non-minimalist counters, use
                                    ' halved factors at alpha 0.5. For example, dr2 0.6 passes
                                    ' -0.7.
                                    If game.Data.RuleVar(847) = 0 Then
                                        If sfnr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, -1 + dr2 / 2, -1 + dg2 / 2, -1 + db2 / 2, 0.5F)
                                        End If
                                    ElseIf sfnr > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy + 2, -1 + dr2 / 2, -1 + dg2 / 2, -1 + db2 / 2, 0.5F)
                                    End If
                                    g2.ResetTransform()
                                    If designation > -1 And game.Data.RuleVar(847) <> 1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(designation, -1), ox + tx, ty + oy, -1 + dr2 / 2, -1 + dg2 / 2, -1 + db2 / 2, 0.5F)
                                    End If
                                End If
                            Else
                                ' Reached when there is no regime or no symbol type, as with
                                ' historical-only graphics. The sprite is drawn untinted.
                                If game.Data.RuleVar(847) = 0 Then
                                    If sfnr > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy)
                                    End If
                                ElseIf sfnr > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + 2 + oy)
                                End If
                                g2.ResetTransform()
                                If designation > -1 And game.Data.RuleVar(847) <> 1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designation, -1), ox + tx, ty + oy)
                                End If
                            End If
                        End If
                    End If
                Else
                    'HQ symbol
                    If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                        oy = 8
                    End If
                    If game.Data.UnitObj(nr).IsHQ Then
                        oy = 0
                    End If
                    symbol = -1
                    regime2 = game.Data.UnitObj(nr).Regime
                    If regime2 > -1 Then
                        ' The HQ sprite defaults to the regime's HQSpriteNr. A historical SmallGfx
                        ' or NATO counter replaces it.
                        sfnr = game.Data.RegimeObj(regime).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                sfnr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                sfnr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If
                        If Not game.Data.RegimeObj(regime).HQSpriteOverrule Then
                            ' HQ tints divide by 256, while unit symbols divide by 255. For
                            ' example, Red2 255 gives about 0.996 here.
                            dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 256)
                            dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 256)
                            db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 256)
                        Else
                            dr2 = 1
                            dg2 = 1
                            db2 = 1
                        End If
                        If MoveOK Or game.EditObj.PrefMinimalistCounter Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And Not game.EditObj.PrefMinimalistCounter Then
                                ' Rule variable 847 at 1 moves the HQ sprite 2 pixels left and 2
                                ' down. Unable-to-move HQs, on non-minimalist counters, keep full
                                ' factors but use alpha 0.5.
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx - 2, 2 + ty + oy, CSng(-1 + dr2 / 1.2), CSng(-1 + dg2 / 1.2), CSng(-1 + db2 / 1.2), 1)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, CSng(-1 + dr2 / 1.2), CSng(-1 + dg2 / 1.2), CSng(-1 + db2 / 1.2), 1)
                                End If
                            ElseIf game.Data.RuleVar(847) = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx - 2, 2 + ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 1)
                            End If
                        ElseIf game.Data.RuleVar(847) = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx - 2, 2 + ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 0.5F)
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(sfnr, -1), ox + tx, ty + oy, -1 + dr2, -1 + dg2, -1 + db2, 0.5F)
                        End If
                    End If
                End If
            Else
                ' With reconMinusHide.x of 1 or less no symbol is drawn. Only the text colour is prepared
                ' here.
                regime2 = game.Data.UnitObj(nr).Regime
                ' Only the text colour is set here. It feeds the "?" label drawn in the strength
                ' step.
                If regime2 > -1 Then
                    If game.Data.UnitObj(nr).IsHQ Then
                        If Not game.Data.RegimeObj(regime).HQSpriteOverrule Then
                            dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 256)
                            dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 256)
                            db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 256)
                        Else
                            dr2 = 1
                            dg2 = 1
                            db2 = 1
                        End If
                    ElseIf game.Data.SFTypeObj(symbol).SymbolOverrule Then
                        dr2 = 1
                        dg2 = 1
                        db2 = 1
                    Else
                        dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 255)
                        dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 255)
                        db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 255)
                    End If
                End If
            End If

            'strength value
            If game.Data.RuleVar(847) < 1 Then
                If game.Data.UnitObj(nr).IsHQ Then
                    If Not game.Data.RegimeObj(regime).HQSpriteOverrule Then
                        dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 256)
                        dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 256)
                        db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 256)
                    Else
                        dr2 = 1
                        dg2 = 1
                        db2 = 1
                    End If
                ElseIf symbol > -1 Then
                    If game.Data.SFTypeObj(symbol).SymbolOverrule Then
                        dr2 = 1
                        dg2 = 1
                        db2 = 1
                    Else
                        dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 255)
                        dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 255)
                        db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 255)
                    End If
                Else
                    dr2 = CSng(game.Data.RegimeObj(regime).Red2 / 255)
                    dg2 = CSng(game.Data.RegimeObj(regime).Green2 / 255)
                    db2 = CSng(game.Data.RegimeObj(regime).Blue2 / 255)
                End If
                ' Partial recon (reconMinusHide.x = 2) passes reconMinusHide.y to GetPower. Otherwise -1 and FullRecon
                ' are passed.
                If reconMinusHide.x = 2 Then
                    If game.Data.RuleVar(847) = 1 Then
                        i2 = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, reconMinusHide.y, False, True)
                    Else
                        i2 = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, reconMinusHide.y, False, False)
                    End If
                ElseIf game.Data.RuleVar(847) = 1 Then
                    i2 = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    i2 = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
                ' Str puts a leading space before non-negative numbers, and Trim removes it. "?"
                ' hides the number under partial recon or when GetPower returns a negative value.
                text = Trim(Str(i2))
                If reconMinusHide.x < 2 Or i2 < 0 Then
                    text = "?"
                End If
                pt = g2.MeasureString(text, game.VicFont6)
                ' The text x offset is 7 for one character and 4 for two. Longer text is centred
                ' on tx + 10: a width of 14 gives 2 + 8 - 7 = 3.
                If text.Length <= 1 Then
                    gx = 7
                ElseIf text.Length <= 2 Then
                    gx = 4
                Else
                    gx = CInt(2 + (8 - pt.Width / 2))
                End If
                ' Only the upper bound is clamped before scaling to 0..255. The text is drawn at
                ' alpha 255 for units that can move and 128 otherwise, over a black shadow at
                ' alpha 196.
                If dr2 > 1 Then dr2 = 1
                If dg2 > 1 Then dg2 = 1
                If db2 > 1 Then db2 = 1
                If MoveOK Then
                    DrawMod.DrawTextVic3(g2, text, game.VicFont6, tx + gx, ty + 9, Color.FromArgb(255, CInt(dr2 * 255), CInt(dg2 * 255), CInt(db2 * 255)), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawMod.DrawTextVic3(g2, text, game.VicFont6, tx + gx, ty + 9, Color.FromArgb(128, CInt(dr2 * 255), CInt(dg2 * 255), CInt(db2 * 255)), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        End If

        Dim alpha As Integer

        ' Both highlight outlines below use this alpha at width 2. The front-zone outline uses it
        ' at width 1.
        alpha = 172

        'SCMR7 - highlight all units with the same historical as the selected
        If game.EditObj.ShowSameHistorical = True Then
            If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
                'if units can fall back to subordinates that daisychain to the same other, then only show units that share the parent HQ
                If game.Data.RuleVar(976) = 1 Then
                    If Not game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                        If game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, alpha, 2)
                        End If
                    End If
                Else 'else show units with the same historical
                    If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                        If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                            ' Same-historical outlines appear only when the historical has more
                            ' than one sub-unit, so single units are not outlined.
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, alpha, 2)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If game.EditObj.ShowUnderHQ = True Then
            If game.EditObj.UnitSelected > -1 Then
                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                    ' Only direct subordinates of the selected HQ are outlined. The HQ itself is
                    ' not.
                    If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                        dr2 = 255
                        dg2 = 255
                        db2 = 255
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, CInt(dr2), CInt(dg2), CInt(db2), alpha, 2)
                    End If
                End If
            End If
        End If


        'active unit selected: check for units that can intercept
        If OverruleHis = -1 Then
            If game.Data.RuleVar(983) > 0 Then
                'counter will have a red outline if it can intercept
                'we cannot story all this in a database, it is simply too slow!
                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    ' The check uses the unit's RealX and RealY, and only the current regime's
                    ' units are tested each time a counter is drawn.
                    If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 0, 0, alpha, 1)
                    End If
                End If
            End If
        End If

        ' The returned scratch bitmap is the shared tmpbmp2b, so the next call without toG clears
        ' it.
        If IsNothing(toG) Then
            Return tmpbmp2b
        Else
            Return Nothing
        End If

    End Function

End Class
