' Renders one unit as a large 74-pixel map counter, either onto a caller's Graphics at (tx, ty) or
' into the shared bitmap tmpbmp2b, which it then returns. Under one rule-variable and product
' combination it hands the whole job to DrawUnit_DC4. Otherwise it paints in layers: a tinted base
' square, the HQ colour stripe and banner, the unit-type or HQ symbol, the rank name, the power
' figure, and then status bars and outlines. How much is shown depends on the recon level held in
' position. Colour and opacity depend on whose turn it is, whether the unit can still move, and
' the editor preferences. The Overrule parameters let a caller draw a counter for a chosen
' historical, regime and power without reading those values from the unit.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' nr indexes game.Data.UnitObj. Every draw goes through g2, which is not declared in this
    ''' method, so any other code that uses g2 sees it replaced here. With toG supplied, drawing
    ''' lands on toG at (tx, ty) and Nothing is returned. Without it, tmpbmp2b is cleared to
    ''' transparent, drawn at the same (tx, ty) offsets and returned. Option Strict Off lets Single
    ''' colour values flow into Color.FromArgb and DrawMod calls through implicit conversion; for
    ''' example 255 / 1.2 = 212.5 becomes 212 under banker's rounding.
    ''' </summary>
    Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Bitmap
        ' When rule variable 492 is positive and Product is at least 6, DrawUnit_DC4 produces the
        ' whole counter and nothing below runs. Its argument order differs from this method's:
        ' FullRecon comes before the three Overrule values.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return Me.DrawUnit_DC4(nr, 1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If


        ' Several locals are reused for unrelated purposes later. tempint holds the owning regime,
        ' then a number parsed from the counter text, then text widths, then the outline alpha.
        ' maxrank holds the power figure and later the stockpile, supply and readiness
        ' percentages. rankset is a layout flag and later the average readiness. HisColour*2 holds
        ' 0..1 tint factors at some steps and 0..255 channel values at others. Check which meaning
        ' is live before changing any of them.
        Dim leaderid As Integer
        Dim unitselect As Boolean
        Dim maincolour As Integer
        Dim peoplenr As Integer
        Dim tempsurrounded As Boolean
        Dim sizeSrc As SizeF
        Dim rx As Integer
        Dim gfxnr As Integer
        Dim gfxnr2 As Integer
        Dim sfid As Integer
        Dim sfqty As Integer
        Dim sftype As Integer
        Dim sfsymbolgroup As Integer
        Dim sfsymbolweight As Integer
        Dim dominantgroup As Integer
        Dim symboltype As Integer
        Dim maxrank As Integer
        Dim maxrankcount As Integer
        Dim maxrankgroup As Integer
        Dim cardcount As Integer
        Dim tempint As Integer
        Dim corr As Integer
        Dim YCorr As Integer
        Dim rankset As Integer
        Dim basecolour As Integer
        Dim hisnr As Integer
        Dim tempstring As String
        Dim tempstring2 As String
        Dim symbolwidth As Integer
        Dim symbolheight As Integer
        Dim symbolx As Integer
        Dim symboly As Integer
        Dim transMatrix As Matrix
        Dim rect As Rectangle
        ' position.x is the visibility level. Above 1, the real symbol and rank name are drawn.
        ' Exactly 2 passes position.y into GetPower. 3 or more allows the strength bars. 1 or
        ' below gives a '?' counter. Coordinate is a value type, so when OverruleHis skips the
        ' assignment, x stays 0.
        Dim position As Coordinate
        Dim unitdidmove As Boolean
        Dim unitpower As Integer
        Dim barpower As Integer
        Dim startpower As Integer
        Dim barpercent As Integer
        Dim barheight As Integer
        Dim stockpile As Integer
        Dim maxstockpile As Integer
        Dim HisColourRed As Integer
        Dim HisColourGreen As Integer
        Dim HisColourBlue As Integer
        Dim HisColourRed2 As Single
        Dim HisColourGreen2 As Single
        Dim HisColourBlue2 As Single
        Dim HisColourRed3 As Single
        Dim HisColourGreen3 As Single
        Dim HisColourBlue3 As Single
        ' Accumulates weighted quantities: first indexed by symbol group, then reset and indexed
        ' by subformation type. It has at least 101 slots (0 to 100) and grows to SFTypeCounter +
        ' 1 slots when there are more types.
        Dim valueList(0) As Integer

        If game.Data.SFTypeCounter < 101 Then
            ReDim valueList(100)
        Else
            ReDim valueList(game.Data.SFTypeCounter)
        End If

        ' With rule variable 344 at 0, a HideUnit value of 2 is lowered to 1. This writes to the
        ' shared EditObj, so the change persists after this call and affects every counter drawn
        ' later.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' A caller's surface is drawn on as it is. The own bitmap is cleared to fully transparent
        ' first, so the previous counter drawn into that same bitmap does not show through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        If OverruleHis = -1 Then

            ' Own units, anything before round 1, and everything with fog of war off are fully
            ' visible (level 3). Other units get their level from GetReconMinusHide as seen by the
            ' current player.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                position.x = 3
            Else
                position = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            ' An HQ uses its own colours for the stripe, and any other unit uses its HQ's colours.
            ' An HQ value of -1 leaves leaderid at -1, which skips the stripe further down.
            If game.Data.UnitObj(nr).IsHQ Then
                leaderid = nr
            Else
                leaderid = game.Data.UnitObj(nr).HQ
            End If

            ' unitdidmove, as named, is True for every unit that is not the current player's and
            ' for everything before round 1, so only own units can be drawn faded. Own units on
            ' the map take CanUnitMove2's result. Own units off the map (X = -1) get False and are
            ' faded.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    unitdidmove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    unitdidmove = False
                End If
            Else
                unitdidmove = True
            End If


            ' unitselect picks the highlighted base (the +0.4 tint or TempCounterBigHigh). It
            ' starts False, and the checks below only ever set it to True; the TempUnitList checks
            ' set tempsurrounded instead.
            unitselect = False

            ' TempUnitList is created on demand so the CheckIfPresent calls below can run. The new
            ' empty list is stored on EditObj and stays there.
            If IsNothing(game.EditObj.TempUnitList) Then game.EditObj.TempUnitList = New UnitList

            ' For the attack order and order types 11 to 15, a unit found in TempUnitList gets
            ' tempsurrounded. The double border this produces is drawn only when the caller also
            ' passes ShowAttacker.
            If game.EditObj.OrderType = Orders.Attack Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    unitselect = False
                    tempsurrounded = True
                End If
            End If


            ' Order types 9 and 19 highlight both the ordering unit and its target. Types 3 and 33
            ' highlight only the ordering unit.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    unitselect = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    unitselect = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    unitselect = True
                End If
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    unitselect = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    unitselect = True
                End If
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    unitselect = True
                End If
            End If

            ' forcehighlight only highlights the currently selected unit; for any other unit it
            ' has no effect.
            If forcehighlight Then
                If game.EditObj.UnitSelected = nr Then
                    unitselect = True
                End If
            End If


            ' With the supply layer on, every unit whose HQ equals LayerSupplyHQ is highlighted,
            ' so a whole HQ group lights up together.
            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    unitselect = True
                End If
            End If

            ' tempint keeps the owning regime. The tinted bases below read their colours from it
            ' rather than from maincolour.
            tempint = game.Data.UnitObj(nr).Regime

            peoplenr = game.HandyFunctionsObj.GetUnitPeople(nr)

            maincolour = tempint

            ' The colour regime (maincolour) is the owner unless the unit's people define RegCol.
            ' Example: a regime-2 unit whose people have RegCol 5 gets regime 5's plain counter,
            ' national icon and text colour. The tinted-base branches still read regime 2.
            If game.Data.PeopleObj(peoplenr).RegCol > -1 Then
                maincolour = game.Data.PeopleObj(peoplenr).RegCol
            End If

            ' TempCounterBig is built lazily. It is built for both the colour regime and any
            ' OverruleRegime before the DrawSimple calls below read it.
            If IsNothing(game.Data.RegimeObj(maincolour).TempCounterBig) Then
                game.Data.RegimeObj(maincolour).DoTempCounterBig()

            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()

                End If
            End If

            'draw base square

            If game.Data.UnitObj(nr).Regime = -1 Then
                ' A unit with no regime (-1) gets the plain default counter, with no tint and no
                ' selection border.
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                'draw base color

                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    HisColourRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    HisColourGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    HisColourBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' When the people define a colour (Red > -1), the base is the big default counter
                ' tinted by the people colour plus the historical offset. Each channel is divided
                ' by 256, clamped to 0..1 and passed as factor - 1. Example: people Red 128 with
                ' historical Red 0 gives 0.5 and an argument of -0.5. A historical Red of 200
                ' would make 328 / 256 = 1.28, which clamps to 1.0 and passes 0.
                If game.Data.PeopleObj(peoplenr).Red > -1 Then
                    If unitselect = False Then
                        HisColourRed2 = (game.Data.PeopleObj(peoplenr).Red + HisColourRed) / 256
                        HisColourGreen2 = (game.Data.PeopleObj(peoplenr).Green + HisColourGreen) / 256
                        HisColourBlue2 = (game.Data.PeopleObj(peoplenr).Blue + HisColourBlue) / 256
                        If HisColourRed2 > 1.0 Then HisColourRed2 = 1.0
                        If HisColourGreen2 > 1.0 Then HisColourGreen2 = 1.0
                        If HisColourBlue2 > 1.0 Then HisColourBlue2 = 1.0
                        If HisColourRed2 < 0.0 Then HisColourRed2 = 0.0
                        If HisColourGreen2 < 0.0 Then HisColourGreen2 = 0.0
                        If HisColourBlue2 < 0.0 Then HisColourBlue2 = 0.0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                        ' The two one-pixel rectangles form the selection border: a white 74x74 at
                        ' the edge and a black 72x72 just inside it.
                        If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    Else


                        ' The highlighted variant adds 0.4 before clamping. With people Red 128
                        ' the factor becomes 0.9 (argument -0.1) instead of 0.5, and any channel
                        ' value of 154 or more clamps to 1.0.
                        HisColourRed2 = 0.4 + (game.Data.PeopleObj(peoplenr).Red + HisColourRed) / 256
                        HisColourGreen2 = 0.4 + (game.Data.PeopleObj(peoplenr).Green + HisColourGreen) / 256
                        HisColourBlue2 = 0.4 + (game.Data.PeopleObj(peoplenr).Blue + HisColourBlue) / 256
                        If HisColourRed2 > 1.0 Then HisColourRed2 = 1.0
                        If HisColourGreen2 > 1.0 Then HisColourGreen2 = 1.0
                        If HisColourBlue2 > 1.0 Then HisColourBlue2 = 1.0
                        If HisColourRed2 < 0.0 Then HisColourRed2 = 0.0
                        If HisColourGreen2 < 0.0 Then HisColourGreen2 = 0.0
                        If HisColourBlue2 < 0.0 Then HisColourBlue2 = 0.0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                        If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' Without a people colour, the tinted default counter is used only when some
                    ' historical offset is non-zero. The tint then starts from the owning regime's
                    ' colour (tempint), not from maincolour.
                    If HisColourRed <> 0 Or HisColourGreen <> 0 Or HisColourBlue <> 0 Then

                        If unitselect = False Then
                            HisColourRed2 = (game.Data.RegimeObj(tempint).Red + HisColourRed) / 256
                            HisColourGreen2 = (game.Data.RegimeObj(tempint).Green + HisColourGreen) / 256
                            HisColourBlue2 = (game.Data.RegimeObj(tempint).Blue + HisColourBlue) / 256
                            If HisColourRed2 > 1.0 Then HisColourRed2 = 1.0
                            If HisColourGreen2 > 1.0 Then HisColourGreen2 = 1.0
                            If HisColourBlue2 > 1.0 Then HisColourBlue2 = 1.0
                            If HisColourRed2 < 0.0 Then HisColourRed2 = 0.0
                            If HisColourGreen2 < 0.0 Then HisColourGreen2 = 0.0
                            If HisColourBlue2 < 0.0 Then HisColourBlue2 = 0.0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)

                        Else


                            HisColourRed2 = 0.4 + (game.Data.RegimeObj(tempint).Red + HisColourRed) / 256
                            HisColourGreen2 = 0.4 + (game.Data.RegimeObj(tempint).Green + HisColourGreen) / 256
                            HisColourBlue2 = 0.4 + (game.Data.RegimeObj(tempint).Blue + HisColourBlue) / 256
                            If HisColourRed2 > 1.0 Then HisColourRed2 = 1.0
                            If HisColourGreen2 > 1.0 Then HisColourGreen2 = 1.0
                            If HisColourBlue2 > 1.0 Then HisColourBlue2 = 1.0
                            If HisColourRed2 < 0.0 Then HisColourRed2 = 0.0
                            If HisColourGreen2 < 0.0 Then HisColourGreen2 = 0.0
                            If HisColourBlue2 < 0.0 Then HisColourBlue2 = 0.0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)

                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)

                        End If
                    Else
                        ' With no offsets at all, the colour regime's prebuilt counter bitmap is
                        ' drawn unchanged, in its normal or highlighted form.
                        If unitselect = False Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(maincolour).TempCounterBig, tx, ty)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)

                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(maincolour).TempCounterBigHigh, tx, ty)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tempsurrounded And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If
        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If

            DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
        End If

        'hq counter

        If OverruleHis = -1 Then
            ' rx shifts the unit symbol horizontally. It starts at 0 and is adjusted below for
            ' minimalist counters and mirrored regimes.
            rx = 0

            ' The HQ colour stripe needs a visibility level above 1 and a leader. Its gradient
            ' runs from the leader's colour to that colour darkened by 66 per channel, floored at
            ' 0. For example, (100, 50, 200) fades to (34, 0, 134).
            If position.x > 1 AndAlso leaderid > -1 Then
                HisColourRed2 = game.Data.UnitObj(leaderid).Red
                HisColourGreen2 = game.Data.UnitObj(leaderid).Green
                HisColourBlue2 = game.Data.UnitObj(leaderid).Blue
                HisColourRed3 = HisColourRed2 - 66
                HisColourGreen3 = HisColourGreen2 - 66
                HisColourBlue3 = HisColourBlue2 - 66

                If HisColourRed3 < 0 Then HisColourRed3 = 0
                If HisColourGreen3 < 0 Then HisColourGreen3 = 0
                If HisColourBlue3 < 0 Then HisColourBlue3 = 0

                ' Minimalist counters wash the whole 72x72 interior with the leader colour
                ' instead. The alpha is 100 in round 0 or for the current player's own HQ group,
                ' and 20 otherwise.
                If game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(leaderid).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 72, 72, HisColourRed2, HisColourGreen2, HisColourBlue2, 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 72, 72, HisColourRed2, HisColourGreen2, HisColourBlue2, 20)
                    End If
                Else

                    ' Full counters draw a vertical stripe on the left edge. Under rule variable
                    ' 847 it is 18 wide at alpha 170 whoever owns it. Otherwise it is 14 wide:
                    ' opaque for the current player's units or in round 0, and alpha 128 for
                    ' others.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(leaderid).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(170, HisColourRed3, HisColourGreen3, HisColourBlue3))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(255, HisColourRed3, HisColourGreen3, HisColourBlue3))
                        End If
                    Else

                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(170, HisColourRed3, HisColourGreen3, HisColourBlue3))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(128, HisColourRed3, HisColourGreen3, HisColourBlue3))
                        End If
                    End If
                End If
            End If

            'draw hq banner

            If game.EditObj.PrefMinimalistCounter = False Then


                ' maxrankgroup here only caps the number of card markers drawn: 5 normally, 1 when
                ' rule variable 909 is set.
                maxrankgroup = 5

                If game.Data.RuleVar(909) > 0 Then
                    maxrankgroup = 1
                End If

                If game.Data.UnitObj(nr).IsHQ = True Then
                    If game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                        ' Card markers appear only on HQs with a historical whose regime is the
                        ' current player's or allied. HandCardCounter + 1 markers are stacked 6
                        ' pixels apart, starting at ty + 31, up to the cap. HandCardCounter 2
                        ' draws three markers, at ty + 31, 37 and 43; a value of -1 gives 0 and
                        ' draws none.
                        cardcount = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1

                        If cardcount > 0 Then
                            For i As Integer = 1 To Math.Min(cardcount, maxrankgroup)
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARDBIG, 0), tx + 2, ty + 25 + 6 * i)
                            Next
                        End If
                    End If
                End If

                ' With rule variable 909 set, each historical variable whose type equals that rule
                ' value is drawn as vertical text near the left edge. The text is centred on ty +
                ' 62 by subtracting half its measured width, so several matches would land on the
                ' same spot.
                If game.Data.UnitObj(nr).IsHQ = True And game.Data.RuleVar(909) > 0 Then
                    If game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then

                        sftype = game.Data.UnitObj(nr).Historical

                        ' HisVarCount is used as the last index, so entries 0 through HisVarCount
                        ' are checked.
                        For i As Integer = 0 To game.Data.HistoricalUnitObj(sftype).HisVarCount
                            If game.Data.HistoricalUnitObj(sftype).HisVarType(i) = game.Data.RuleVar(909) Then
                                tempstring = Trim(Str(game.Data.HistoricalUnitObj(sftype).HisVarValue(i)))
                                sizeSrc = g2.MeasureString(tempstring, game.BradatroFont16)
                                DrawMod.DrawTextVertEasier(g2, tempstring, game.BradatroFont16, tx - 1, ty + 62 - sizeSrc.Width / 2)
                            End If
                        Next
                    End If
                End If

                'draw national icon

                If game.Data.RuleVar(847) = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(maincolour).NationalIconSprite, 1), tx + 2, ty + 1)
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(maincolour).NationalIconSprite, 0), tx + 4, ty + 1)
                End If
            End If

            'sort units and find dominant symbol

            maxrankcount = -1

            ' The symbol is chosen and drawn only when the visibility level is above 1. Otherwise
            ' the base, stripe and banner stand alone.
            If position.x > 1 Then

                ' Ordinary units get their symbol from a two-stage vote. Stage one totals
                ' SymbolWeight times Qty per symbol group; stage two totals the same product per
                ' subformation type, counting only types in the winning group. Example: 10 of a
                ' weight-2 type in group A (20) against 3 of a weight-5 type in group B (15) picks
                ' group A. The heaviest type within A then supplies the sprite.
                If game.Data.UnitObj(nr).IsHQ = False Then
                    'non HQ

                    For j As Integer = 0 To game.Data.UnitObj(nr).SFCount
                        sfid = game.Data.UnitObj(nr).SFList(j)
                        sftype = game.Data.SFObj(sfid).Type
                        sfqty = game.Data.SFObj(sfid).Qty

                        ' On the map, a subformation type whose Theater is not 1 is left out of
                        ' the group vote when the unit stands on a sea hex.
                        If game.Data.UnitObj(nr).X > -1 Then
                            If sftype > -1 Then
                                If game.Data.SFTypeObj(sftype).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    sftype = -1
                                End If
                            End If
                        End If

                        If sftype > -1 Then
                            sfsymbolgroup = game.Data.SFTypeObj(sftype).SymbolGroup
                            sfsymbolweight = game.Data.SFTypeObj(sftype).SymbolWeight

                            If sfsymbolgroup > -1 Then
                                valueList(sfsymbolgroup) += (sfsymbolweight * sfqty)
                                ' Each running total is compared against the best so far. The
                                ' group with the highest final total ends up recorded, and on a
                                ' tie the group that reached that total first in SFList order
                                ' keeps it, because the test is strictly greater.
                                If valueList(sfsymbolgroup) > maxrankcount Then
                                    maxrankcount = valueList(sfsymbolgroup)
                                    symboltype = sfsymbolgroup
                                End If
                            End If
                        End If
                    Next

                    ' And binds before Or here. The check passes if symboltype is not negative, or
                    ' if the unit has a historical and HideUnit is 2, or if rule variable 344 is
                    ' 0.
                    If symboltype > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then

                        ' The winning group is saved in dominantgroup. symboltype, maxrankcount
                        ' and valueList are then reset so the same variables can run the per-type
                        ' vote.
                        dominantgroup = symboltype
                        symboltype = -1
                        maxrankcount = 0

                        For j As Integer = 0 To game.Data.SFTypeCounter
                            valueList(j) = 0
                        Next

                        ' This pass reads every subformation without the sea check. Only those
                        ' whose type belongs to the winning group add to valueList, which is now
                        ' indexed by type. The strictly-greater tie rule applies again.
                        For j As Integer = 0 To game.Data.UnitObj(nr).SFCount
                            sfid = game.Data.UnitObj(nr).SFList(j)
                            sftype = game.Data.SFObj(sfid).Type
                            sfqty = game.Data.SFObj(sfid).Qty
                            sfsymbolgroup = game.Data.SFTypeObj(sftype).SymbolGroup
                            sfsymbolweight = game.Data.SFTypeObj(sftype).SymbolWeight
                            If sfsymbolgroup = dominantgroup Then
                                valueList(sftype) += (sfsymbolweight * sfqty)
                                If valueList(sftype) > maxrankcount Then
                                    maxrankcount = valueList(sftype)
                                    symboltype = sftype
                                End If
                            End If
                        Next


                        ' A symbol is drawn when a type won, or (And binding before Or) when the
                        ' unit has a historical and HideUnit is 2.
                        If symboltype > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Then

                            ' gfxnr is the main sprite and gfxnr2 an overlay; -1 means none. The
                            ' large coloured pair is tried first when rule variable 871 is
                            ' positive. If neither is found, the small-sprite path below takes
                            ' over.
                            gfxnr = -1
                            gfxnr2 = -1

                            'find gfx

                            If game.Data.RuleVar(871) > 0 And symboltype > -1 Then

                                ' For mirrored regimes, g2 is flipped horizontally. With the
                                ' default prepend order the translation applies before the scale.
                                ' On the own bitmap x maps to 90 - x; on a caller's surface it
                                ' maps to 2·tx + 90 - x, a reflection around tx + 45. The flip
                                ' stays in place until ResetTransform at the end of this block.
                                If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                    transMatrix = New Matrix()
                                    transMatrix.Scale(-1, 1)
                                    If IsNothing(toG) = True Then
                                        transMatrix.Translate(-90, 0)
                                    Else
                                        transMatrix.Translate(-(2 * tx + 90), 0)
                                    End If
                                    g2.Transform = transMatrix
                                End If

                                gfxnr = -1
                                If symboltype > -1 Then gfxnr = game.Data.SFTypeObj(symboltype).SymbolColBigSpriteID

                                ' A sprite whose file name is systemgraphics/trans.bmp counts as
                                ' no sprite here. If the overlay is also empty, this sends the
                                ' type to the small-sprite path.
                                If game.Data.SFTypeObj(symboltype).SymbolColBigFileName = "systemgraphics/trans.bmp" Then gfxnr = -1

                                ' If the owning regime has ExtraGraphicUse set, the type's Extra
                                ' entry with a matching ExtraCode supplies the sprite. The
                                ' people's ExtraGraphicUse is tried only when the regime has none.
                                ' The loop does not stop at a match, so the last matching entry
                                ' wins.
                                If tempint > -1 And symboltype > -1 Then
                                    If game.Data.RegimeObj(tempint).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.RegimeObj(tempint).ExtraGraphicUse Then
                                                gfxnr = game.Data.SFTypeObj(symboltype).ExtraSymbolColBigSpriteID(j)
                                                If game.Data.SFTypeObj(symboltype).ExtraSymbolColBigFileName(j) = "systemgraphics/trans.bmp" Then gfxnr = -1
                                            End If
                                        Next

                                    ElseIf game.Data.PeopleObj(peoplenr).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.PeopleObj(peoplenr).ExtraGraphicUse Then
                                                gfxnr = game.Data.SFTypeObj(symboltype).ExtraSymbolColBigSpriteID(j)
                                                If game.Data.SFTypeObj(symboltype).ExtraSymbolColBigFileName(j) = "systemgraphics/trans.bmp" Then gfxnr = -1
                                            End If
                                        Next
                                    End If
                                End If


                                ' Sprites narrower than 70 pixels are right-aligned and placed 4
                                ' pixels down; a 40-pixel sprite lands at x offset 74 - 40 = 34.
                                ' Wider sprites start at the top-left corner.
                                If gfxnr > -1 Then
                                    symbolx = 0
                                    symboly = 0
                                    symbolwidth = BitmapStore.GetWidth(gfxnr, 0)
                                    symbolheight = BitmapStore.Getheight(gfxnr, 0)

                                    If symbolwidth < 70 Then
                                        symbolx = 74 - symbolwidth
                                        symboly = 4
                                    End If

                                    ' BaseColor picks the tint, always from the owning regime. 0
                                    ' draws the sprite untinted. 1 to 4 use the Red/Green/Blue,
                                    ' Red2, Red3 or Red4 set divided by 256. 5 and 6 add offsets
                                    ' to the first set and divide by 1024 or 512; for 5, Red 200
                                    ' gives (200 + 392) / 1024 ≈ 0.58. Any other value draws
                                    ' nothing.
                                    basecolour = game.Data.SFTypeObj(symboltype).BaseColor

                                    HisColourRed2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red
                                    HisColourGreen2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green
                                    HisColourBlue2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue

                                    If basecolour = 0 Then
                                        DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, False)
                                    ElseIf basecolour = 1 Then
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, HisColourRed2 / 256, HisColourGreen2 / 256, HisColourBlue2 / 256, 1)
                                    ElseIf basecolour = 2 Then
                                        HisColourRed2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red2
                                        HisColourGreen2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green2
                                        HisColourBlue2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue2
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, HisColourRed2 / 256, HisColourGreen2 / 256, HisColourBlue2 / 256, 1)
                                    ElseIf basecolour = 3 Then
                                        HisColourRed2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red3
                                        HisColourGreen2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green3
                                        HisColourBlue2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue3
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, HisColourRed2 / 256, HisColourGreen2 / 256, HisColourBlue2 / 256, 1)
                                    ElseIf basecolour = 4 Then
                                        HisColourRed2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red4
                                        HisColourGreen2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green4
                                        HisColourBlue2 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue4
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, HisColourRed2 / 256, HisColourGreen2 / 256, HisColourBlue2 / 256, 1)
                                    ElseIf basecolour = 5 Then
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, (HisColourRed2 + 392) / 1024, (HisColourGreen2 + 392) / 1024, (HisColourBlue2 + 392) / 1024, 1)
                                    ElseIf basecolour = 6 Then
                                        DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(gfxnr, 0), tx + symbolx, ty + symboly, symbolwidth, symbolheight, symbolwidth, symbolheight, (HisColourRed2 + 80) / 512, (HisColourGreen2 + 200) / 512, (HisColourBlue2 + 80) / 512, 1)
                                    End If
                                End If

                                ' The overlay goes through the same lookup as the main sprite,
                                ' using the second file name and sprite id. It is drawn at its
                                ' natural size with no tint, after the main sprite, so it sits on
                                ' top.
                                gfxnr2 = -1

                                If symboltype > -1 Then
                                    gfxnr2 = game.Data.SFTypeObj(symboltype).SymbolColBigSprite2ID
                                End If

                                If game.Data.SFTypeObj(symboltype).SymbolColBigFileName2 = "systemgraphics/trans.bmp" Then gfxnr2 = -1

                                If tempint > -1 And symboltype > -1 Then
                                    If game.Data.RegimeObj(tempint).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.RegimeObj(tempint).ExtraGraphicUse Then
                                                gfxnr2 = game.Data.SFTypeObj(symboltype).ExtraSymbolColBigSprite2ID(j)
                                                If game.Data.SFTypeObj(symboltype).ExtraSymbolColBigFileName2(j) = "systemgraphics/trans.bmp" Then gfxnr2 = -1
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(peoplenr).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.PeopleObj(peoplenr).ExtraGraphicUse Then
                                                gfxnr2 = game.Data.SFTypeObj(symboltype).ExtraSymbolColBigSprite2ID(j)
                                                If game.Data.SFTypeObj(symboltype).ExtraSymbolColBigFileName2(j) = "systemgraphics/trans.bmp" Then gfxnr2 = -1
                                            End If
                                        Next
                                    End If
                                End If

                                If gfxnr2 > -1 Then
                                    symbolx = 0
                                    symboly = 0
                                    If BitmapStore.GetWidth(gfxnr2, 0) < 70 Then
                                        symbolx = 74 - BitmapStore.GetWidth(gfxnr2, 0)
                                        symboly = 4
                                    End If
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(gfxnr2, 0), tx + symbolx, ty + symboly)
                                End If

                                ' The flip is cleared here so the small-sprite path and all later
                                ' layers start from the identity transform.
                                g2.ResetTransform()
                            End If

                            ' Small-sprite path, used when large graphics are off or none were
                            ' found. gfxnr starts from SymbolSpriteID, with the same
                            ' regime-then-people Extra override, and the overlay starts cleared.
                            If game.Data.RuleVar(871) <= 0 Or (gfxnr2 = -1 And gfxnr = -1) Then
                                If symboltype > -1 Then gfxnr = game.Data.SFTypeObj(symboltype).SymbolSpriteID
                                gfxnr2 = -1

                                If tempint > -1 And symboltype > -1 Then
                                    If game.Data.RegimeObj(tempint).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.RegimeObj(tempint).ExtraGraphicUse Then
                                                gfxnr = game.Data.SFTypeObj(symboltype).ExtraSymbolSpriteID(j)
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(peoplenr).ExtraGraphicUse > -1 Then
                                        For j As Integer = 0 To game.Data.SFTypeObj(symboltype).ExtraCounter
                                            If game.Data.SFTypeObj(symboltype).ExtraCode(j) = game.Data.PeopleObj(peoplenr).ExtraGraphicUse Then
                                                gfxnr = game.Data.SFTypeObj(symboltype).ExtraSymbolSpriteID(j)
                                            End If
                                        Next
                                    End If
                                End If

                                ' In historical display (HideUnit 2, rule variable 344 at 1) the
                                ' sprite comes from the historical's SmallGfx picture. Failing
                                ' that, it comes from the NATO table when Counter is between 1 and
                                ' the table's upper bound; otherwise it stays -1 and nothing is
                                ' drawn. A sub-part designation becomes the overlay:
                                ' DesignationSmall first, then Designation looked up through NATO.
                                If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                        gfxnr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                    Else
                                        gfxnr = -1
                                    End If

                                    If gfxnr = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 _
                                    And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                        gfxnr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                    End If

                                    ' YCorr, the symbol's vertical offset, is set to 12 only in
                                    ' historical display; otherwise it keeps its initial 0. The
                                    ' adjustments below then apply. For example, rule variable 847
                                    ' with HideUnit 1 gives 0 + 5 = 5, and with HideUnit 2 gives
                                    ' 12 - 6 = 6.
                                    YCorr = 12

                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            gfxnr2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            gfxnr2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If

                                End If

                                tempint = game.Data.UnitObj(nr).Regime

                                ' On minimalist counters for products below 6, the symbol shifts 7
                                ' pixels left. A mirrored regime later replaces this with rx = 9.
                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                    rx = rx - 7
                                End If

                                ' Old-product minimalist counters under rule variable 999 and
                                ' HideUnit 1 move ordinary units' symbols 6 pixels lower.
                                If game.EditObj.PrefMinimalistCounter And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then
                                    YCorr = YCorr + 6
                                End If

                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 Then
                                    YCorr = YCorr - 6
                                End If

                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 1 Then
                                    YCorr = YCorr + 5
                                End If

                                ' Both outcomes of the SymbolOverrule test set the factors to 1.0.
                                ' The symbol therefore keeps its own colours, and the all-ones
                                ' test below chooses DrawSimple for a normal draw.
                                If tempint > -1 And symboltype > -1 Then
                                    If game.Data.SFTypeObj(symboltype).SymbolOverrule = True Then
                                        HisColourRed2 = 1.0
                                        HisColourGreen2 = 1.0
                                        HisColourBlue2 = 1.0
                                    Else
                                        HisColourRed2 = 1.0
                                        HisColourGreen2 = 1.0
                                        HisColourBlue2 = 1.0
                                    End If

                                    ' Mirrored regimes flip the main symbol, except when a
                                    ' historical picture is shown in HideUnit 2 mode.
                                    ' ResetTransform is called between the main sprite and the
                                    ' overlay, so the overlay is drawn unflipped.
                                    If game.Data.RegimeObj(tempint).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                        transMatrix = New Matrix()
                                        transMatrix.Scale(-1, 1)
                                        If IsNothing(toG) = True Then
                                            transMatrix.Translate(-90, 0)
                                        Else
                                            transMatrix.Translate(-(2 * tx + 90), 0)
                                        End If
                                        g2.Transform = transMatrix
                                        If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then rx = 9
                                    End If


                                    ' These opacity rules are shared by the symbol, the rank text
                                    ' and the power figure. Units whose unitdidmove is False are
                                    ' drawn at half strength (halved factors with alpha 0.5, or
                                    ' text alpha 128), unless the counter is minimalist. On full
                                    ' counters, the current player's units that already moved or
                                    ' attacked are dimmed by dividing the colour by 1.2.
                                    If unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            ' The tests are gfxnr > 0 rather than > -1, so sprite
                                            ' id 0 is treated as no sprite in every symbol draw of
                                            ' this section.
                                            If gfxnr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 / 1.2 - 1, HisColourGreen2 / 1.2 - 1, HisColourBlue2 / 1.2 - 1, 1.0)
                                            g2.ResetTransform()
                                            If gfxnr2 > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr2, 1), rx + tx, ty + YCorr, HisColourRed2 / 1.2 - 1, HisColourGreen2 / 1.2 - 1, HisColourBlue2 / 1.2 - 1, 1.0)
                                        Else
                                            If HisColourRed2 = 1.0 And HisColourGreen2 = 1.0 And HisColourBlue2 = 1.0 Then
                                                If gfxnr > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr)
                                                g2.ResetTransform()
                                                If gfxnr2 > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(gfxnr2, 1), rx + tx, ty + YCorr)
                                            Else
                                                If gfxnr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                                                g2.ResetTransform()
                                                If gfxnr2 > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr2, 1), rx + tx, ty + YCorr, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                                            End If
                                        End If
                                    Else

                                        ' Half strength halves each factor before the -1 offset
                                        ' and passes 0.5 as the last argument: a factor of 1.0
                                        ' becomes -0.5.
                                        If gfxnr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 / 2 - 1, HisColourGreen2 / 2 - 1, HisColourBlue2 / 2 - 1, 0.5)
                                        g2.ResetTransform()
                                        If gfxnr2 > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr2, 1), rx + tx, ty + YCorr, HisColourRed2 / 2 - 1, HisColourGreen2 / 2 - 1, HisColourBlue2 / 2 - 1, 0.5)
                                    End If
                                Else
                                    If gfxnr > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr)
                                    g2.ResetTransform()
                                    If gfxnr2 > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(gfxnr2, 1), rx + tx, ty + YCorr)
                                End If
                            End If
                        End If
                    End If
                    'hq
                Else

                    ' Only HQs reach this branch, so YCorr ends at 0 and the HQ sprite sits at the
                    ' top edge.
                    If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                        YCorr = 8
                    End If

                    If game.Data.UnitObj(nr).IsHQ = True Then
                        YCorr = 0
                    End If

                    symboltype = -1

                    tempint = game.Data.UnitObj(nr).Regime

                    If tempint > -1 Then
                        ' HQs start from the colour regime's HQ sprite. The historical's SmallGfx
                        ' picture replaces it; otherwise a NATO counter does, when its index is
                        ' above 0.
                        gfxnr = game.Data.RegimeObj(maincolour).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                gfxnr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                gfxnr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If

                        ' Unless HQSpriteOverrule is set, the HQ sprite is tinted with the colour
                        ' regime's second colour set divided by 256; Red2 128 gives a factor of
                        ' 0.5.
                        If game.Data.RegimeObj(maincolour).HQSpriteOverrule = False Then
                            HisColourRed2 = game.Data.RegimeObj(maincolour).Red2 / 256
                            HisColourGreen2 = game.Data.RegimeObj(maincolour).Green2 / 256
                            HisColourBlue2 = game.Data.RegimeObj(maincolour).Blue2 / 256
                        Else
                            HisColourRed2 = 1.0
                            HisColourGreen2 = 1.0
                            HisColourBlue2 = 1.0
                        End If


                        ' On minimalist counters for products below 6, the HQ sprite shifts 9
                        ' pixels left.
                        If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then
                            rx = rx - 9
                        End If

                        ' The HQ sprite follows the same moved/faded rules as the unit symbol.
                        ' Unlike the unit symbol, it is drawn without checking gfxnr.
                        If unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 / 1.2 - 1, HisColourGreen2 / 1.2 - 1, HisColourBlue2 / 1.2 - 1, 1.0)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 1.0)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(gfxnr, 1), rx + tx, ty + YCorr, HisColourRed2 - 1, HisColourGreen2 - 1, HisColourBlue2 - 1, 0.5)
                        End If

                    End If

                End If

            End If
        End If

        ' From here on, HisColour*2 holds 0-255 channel values. The colour regime's second colour
        ' set becomes the text colour for the rank name and the power figure.
        If OverruleHis = -1 Then
            HisColourRed2 = game.Data.RegimeObj(maincolour).Red2
            HisColourGreen2 = game.Data.RegimeObj(maincolour).Green2
            HisColourBlue2 = game.Data.RegimeObj(maincolour).Blue2

            ' At visibility level exactly 2, position.y is passed to GetPower. Otherwise -1 and
            ' the FullRecon flag are passed. The last argument is True only under rule variable
            ' 847.
            If position.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    maxrank = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, position.y, False, True)
                Else
                    maxrank = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, position.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    maxrank = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    maxrank = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        End If
        ' Power is capped at 999, so 1234 is shown as 999. The cap runs before OverrulePower, so
        ' an override above 999 is shown as given.
        If maxrank > 999 Then maxrank = 999

        ' OverrulePower replaces the figure when it is 0 or more. -9999 is kept as a marker that
        ' suppresses the rank name below. Other negative values keep the computed power, which is
        ' 0 when OverruleHis skipped the computation.
        If OverrulePower > -1 Then
            maxrank = OverrulePower
        Else
            If OverrulePower = -9999 Then
                maxrank = -9999
            End If
        End If

        ' unitpower keeps the capped or overridden power for the strength bar, because maxrank is
        ' reused for percentages later.
        unitpower = maxrank
        ' Override draws take their text colour from OverruleRegime's second colour set.
        If OverruleHis > -1 Then
            HisColourRed2 = game.Data.RegimeObj(OverruleRegime).Red2
            HisColourGreen2 = game.Data.RegimeObj(OverruleRegime).Green2
            HisColourBlue2 = game.Data.RegimeObj(OverruleRegime).Blue2
        End If
        ' corr is the x offset of text inside the counter. 16 is the base used by the ordinal and
        ' rule-847 name layouts.
        corr = 16
        ' The rank name and power are drawn for visible units and for override draws. The final
        ' Else shows '?' for units seen at level 1 or below.
        If position.x > 1 Or OverruleHis > -1 Then


            ' hisnr is the unit's historical, or OverruleHis when the caller supplies one.
            If OverruleHis = -1 Then
                hisnr = game.Data.UnitObj(nr).Historical
            Else
                hisnr = OverruleHis
            End If

            'draw rank name


            If game.EditObj.HideUnit = 2 And hisnr > -1 Or game.Data.RuleVar(847) = 1 Then


                ' A power of -9999, or no historical, skips the name. The counter string gets its
                ' first letter capitalised. tempstring2 holds Str(Val(...)), so an all-numeric
                ' string such as '21' compares equal after trimming, while '21st Div' does not and
                ' takes the name path.
                If hisnr > -1 And maxrank <> -9999 Then
                    tempstring = game.Data.HistoricalUnitObj(hisnr).CounterString
                    tempstring = UCase(Left(tempstring, 1)) & Mid(tempstring, 2)
                    tempstring2 = Str(Val(tempstring))

                    YCorr = 0

                    ' YCorr is reused for the name's vertical offset. It is 4 only on old-product
                    ' minimalist counters under rule variable 999 with HideUnit 1, and 0
                    ' otherwise.
                    If game.EditObj.PrefMinimalistCounter And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then
                        YCorr = 4
                    End If

                    ' Numeric designations are drawn as the number followed by an ordinal suffix
                    ' in a smaller font. The suffix is st, nd or rd for last digits 1, 2 or 3,
                    ' unless the last two digits are 11, 12 or 13. Example: 21 gives 31 Mod 10 = 1
                    ' and 121 Mod 100 = 21, so '21st'. For 111, 211 Mod 100 = 11, so it becomes
                    ' '111th'.
                    If Trim(tempstring) = Trim(tempstring2) Then
                        tempstring = Trim(tempstring)
                        tempint = Val(tempstring)
                        tempstring2 = ""
                        If (tempint + 10) Mod 10 = 1 And Not (tempint + 100) Mod 100 = 11 Then
                            tempstring2 = tempstring2 & "st"
                        ElseIf (tempint + 10) Mod 10 = 2 And Not (tempint + 100) Mod 100 = 12 Then
                            tempstring2 = tempstring2 & "nd"
                        ElseIf (tempint + 10) Mod 10 = 3 And Not (tempint + 100) Mod 100 = 13 Then
                            tempstring2 = tempstring2 & "rd"
                        Else
                            tempstring2 = tempstring2 & "th"
                        End If
                        sizeSrc = g2.MeasureString(tempstring2, stdFont2)
                        tempint = sizeSrc.Width
                        sizeSrc = g2.MeasureString(tempstring, stdFont1)
                        tempint = tempint + sizeSrc.Width
                        ' The pair is centred in 58 pixels after the base offset of 16. A 20-pixel
                        ' number with a 10-pixel suffix gives corr = 16 + (58 - 30) / 2 = 30.
                        ' Old-product minimalist counters centre across the whole 74 pixels
                        ' instead.
                        corr = corr + CInt((58 - tempint) / 2)

                        If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                            corr = CInt((74 - tempint) / 2)
                        End If

                        ' rankset 1 puts the name at the top (ty + 2) for ordinary units. HQs and
                        ' override draws get 0 and are placed lower, at ty + 22.
                        rankset = 0

                        If OverruleHis <= -1 AndAlso game.Data.UnitObj(nr).IsHQ = False Then
                            rankset = 1
                        End If

                        If rankset = 1 Then

                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                            ' sizeSrc still holds the number's measured width, so the suffix
                            ' starts right after the number and overlaps it by 2 pixels.
                            corr = corr + (sizeSrc.Width - 2)
                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 2 + YCorr, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                        Else
                            ' An HQ moves the text 28 pixels lower by changing ty itself. ty stays
                            ' shifted for every later drawing in this call, including the supply
                            ' marker and the outlines below.
                            If game.Data.UnitObj(nr).IsHQ = True Then ty = ty + 28
                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 22, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 22, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                ' The faded HQ/override number uses DrawTextColoured rather than
                                ' the Bradatro counter variant used for the other cases in this
                                ' block.
                                DrawMod.DrawTextColoured(g2, Trim(tempstring), stdFont1, tx + corr, ty + 22, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2))
                            End If
                            corr = corr + (sizeSrc.Width - 2)
                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 22, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 22, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring2), stdFont2, tx + corr, ty + 22, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                        End If
                    Else

                        ' Non-numeric names: ordinary units draw the name at the top, centred in
                        ' 56 pixels after offset 16, so a 40-pixel name gets corr = 16 + 8 = 24.
                        rankset = 0

                        If OverruleHis <= -1 AndAlso game.Data.UnitObj(nr).IsHQ = False Then
                            rankset = 1
                        End If


                        If rankset = 1 Then

                            sizeSrc = g2.MeasureString(tempstring, stdFont1)
                            tempint = sizeSrc.Width
                            corr = 16 + CInt((56 - tempint) / 2)
                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                corr = CInt((74 - tempint) / 2) + 2
                            End If


                            ' Names 60 pixels or wider are re-centred on 64 pixels from offset 12
                            ' and drawn without YCorr. A 70-pixel name gives 12 + CInt(-3) = 9.
                            If tempint < 60 Then
                                If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2 + YCorr, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                sizeSrc = g2.MeasureString(tempstring, stdFont1)
                                tempint = sizeSrc.Width
                                corr = 12 + CInt((64 - tempint) / 2)
                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                    corr = CInt((74 - tempint) / 2)
                                End If
                                If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), stdFont1, tx + corr, ty + 2, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            End If

                        ElseIf game.Data.RuleVar(847) = 1 Then
                            tempstring = Left(tempstring, Len(tempstring))
                            sizeSrc = g2.MeasureString(tempstring, game.BradatroFont3)
                            tempint = sizeSrc.Width

                            While tempint > 60
                                tempstring = Left(tempstring, Len(tempstring) - 1)
                                sizeSrc = g2.MeasureString(tempstring, game.BradatroFont3)
                                tempint = sizeSrc.Width
                            End While

                            corr = corr + CInt((64 - tempint) / 2)


                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                corr = CInt((74 - tempint) / 2)
                            End If


                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(tempstring), game.BradatroFont3, tx + corr, ty + 48 - 4, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(tempstring), game.BradatroFont3, tx + corr, ty + 48 - 4, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatro(g2, Trim(tempstring), game.BradatroFont3, tx + corr, ty + 48 - 4, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                        Else
                            ' Otherwise BradatroFont4 is used at ty + 48, with a 99-pixel limit
                            ' and a 56-pixel centring width. A 40-pixel name gives corr 16 + 8 =
                            ' 24.
                            tempstring = Left(tempstring, Len(tempstring))

                            sizeSrc = g2.MeasureString(tempstring, game.BradatroFont4)
                            tempint = sizeSrc.Width

                            While tempint > 99
                                tempstring = Left(tempstring, Len(tempstring) - 1)
                                sizeSrc = g2.MeasureString(tempstring, game.BradatroFont4)
                                tempint = sizeSrc.Width
                            End While

                            corr = corr + CInt((56 - tempint) / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                corr = CInt((74 - tempint) / 2)
                            End If

                            If OverruleHis > -1 Or unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), game.BradatroFont4, tx + corr, ty + 48, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), game.BradatroFont4, tx + corr, ty + 48, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tempstring), game.BradatroFont4, tx + corr, ty + 48, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                        End If
                    End If
                End If

                ' In this branch the power figure is drawn only for ordinary units outside
                ' override draws. Its layout depends on rule variables 847 and 999.
                If OverruleHis = -1 Then

                    If game.Data.UnitObj(nr).IsHQ = False Then

                        If game.Data.RuleVar(847) = 1 Then
                            ' Under rule variable 999 with HideUnit 1, the number is right-aligned
                            ' to x 70; a 20-pixel-wide figure starts at 50. The historical's
                            ' SmallGfx picture fills an 18x18 slot at (21, 58), tinted by the text
                            ' colour divided by 255, or by 305 when dimmed for having moved.
                            ' Minimalist counters draw nothing here.
                            If game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False Then
                                If game.EditObj.PrefMinimalistCounter = False Then
                                    tempstring = Trim(Str(maxrank))

                                    sizeSrc = g2.MeasureString(tempstring, stdFont1)
                                    corr = 70 - sizeSrc.Width

                                    gfxnr = -1
                                    If game.Data.UnitObj(nr).Historical > -1 Then gfxnr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)

                                    If unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                            DrawMod.DrawTextColouredBradatro(g2, tempstring, stdFont1, tx + corr, ty + 60, Color.FromArgb(205, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                            If gfxnr > -1 Then DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(gfxnr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), HisColourRed2 / 305, HisColourGreen2 / 305, HisColourBlue2 / 305, 1.0)
                                        Else
                                            DrawMod.DrawTextColouredBradatro(g2, tempstring, stdFont1, tx + corr, ty + 60, Color.FromArgb(205, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                            If gfxnr > -1 Then DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(gfxnr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), HisColourRed2 / 255, HisColourGreen2 / 255, HisColourBlue2 / 255, 1.0)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatro(g2, tempstring, stdFont1, tx + corr, ty + 60, Color.FromArgb(150, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                        If gfxnr > -1 Then DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(gfxnr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), HisColourRed2 / 255, HisColourGreen2 / 255, HisColourBlue2 / 255, 1.0)
                                    End If
                                End If

                            ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 Then
                                DrawMod.DrawBlock(g2, tx + 25, ty + 49, 40, 20, 255, 255, 255, 100)
                                tempstring = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                                sizeSrc = g2.MeasureString(tempstring, game.BradatroFont3)
                                corr = 14 + (30 - sizeSrc.Width / 2)
                                DrawMod.DrawTextColouredBradatro(g2, tempstring, game.BradatroFont3, tx + corr, ty + 48, Color.White, False)
                            Else
                                ' By default the power figure is centred on x 44 through 14 + (30
                                ' - width / 2); a width of 20 gives corr 34. Old-product
                                ' minimalist counters centre it across 74 pixels, plus 2.
                                sizeSrc = g2.MeasureString(Trim(Str(maxrank)), game.BradatroFont1)
                                corr = 14 + (30 - sizeSrc.Width / 2)

                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                    corr = CInt((74 - sizeSrc.Width) / 2) + 2
                                End If

                                If unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                        DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), game.BradatroFont1, tx + corr, ty + 42, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), game.BradatroFont1, tx + corr, ty + 42, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), game.BradatroFont1, tx + corr, ty + 42, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            End If
                        Else
                            ' Without rule variable 847, the figure uses Stdfont4 at ty + 52 with
                            ' the same centring on x 44.
                            sizeSrc = g2.MeasureString(Trim(Str(maxrank)), Stdfont4)
                            corr = 14 + (30 - sizeSrc.Width / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                corr = CInt((74 - sizeSrc.Width) / 2) + 2
                            End If

                            If unitdidmove = True Or game.EditObj.PrefMinimalistCounter Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), Stdfont4, tx + corr, ty + 52, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), Stdfont4, tx + corr, ty + 52, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatro(g2, Trim(Str(maxrank)), Stdfont4, tx + corr, ty + 52, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), False)
                            End If
                        End If
                    End If
                End If
            Else

                ' This branch runs when the name is not shown. With rule variable 331 at 1, the
                ' power is hidden when the first subformation's type is Unique, or when the unit
                ' has no subformations (SFCount -1).
                rankset = 1
                If game.Data.RuleVar(331) = 1 Then

                    If game.Data.UnitObj(nr).SFCount > -1 Then

                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            rankset = 0
                        End If
                    Else
                        rankset = 0
                    End If
                End If


                If rankset = 1 Then

                    ' The figure is centred on x 43 (13 + 30) and drawn with DrawTextPridania3
                    ' using a translucent black second colour. Only unitdidmove controls fading
                    ' here; the minimalist preference does not.
                    sizeSrc = g2.MeasureString(Trim(Str(maxrank)), Stdfont3)
                    corr = 13 + (30 - sizeSrc.Width / 2)


                    If unitdidmove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                            DrawMod.DrawTextPridania3(g2, Trim(Str(maxrank)), Stdfont3, tx + corr, ty + 32 + 16, Color.FromArgb(255, HisColourRed2 / 1.2, HisColourGreen2 / 1.2, HisColourBlue2 / 1.2), Color.FromArgb(196, 0, 0, 0))
                        Else
                            DrawMod.DrawTextPridania3(g2, Trim(Str(maxrank)), Stdfont3, tx + corr, ty + 32 + 16, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(196, 0, 0, 0))
                        End If
                    Else
                        DrawMod.DrawTextPridania3(g2, Trim(Str(maxrank)), Stdfont3, tx + corr, ty + 32 + 16, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(196, 0, 0, 0))
                    End If
                End If
            End If


        Else

            ' Units seen at level 1 or below show '?' centred on x 38, with the same rule-331
            ' exception. Its colour is still the colour regime's second set.
            rankset = 1

            If game.Data.RuleVar(331) = 1 Then

                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        rankset = 0
                    End If
                Else
                    rankset = 0
                End If

            End If


            If rankset = 1 Then

                sizeSrc = g2.MeasureString("?", Stdfont3)
                corr = 38 - sizeSrc.Width / 2

                If unitdidmove = True Then
                    DrawMod.DrawTextPridania3(g2, "?", Stdfont3, tx + corr, ty + 32 + 16, Color.FromArgb(255, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawMod.DrawTextPridania3(g2, "?", Stdfont3, tx + corr, ty + 32 + 16, Color.FromArgb(128, HisColourRed2, HisColourGreen2, HisColourBlue2), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        End If


        ' The status bars and the supply marker appear only on full counters.
        If game.EditObj.PrefMinimalistCounter = False Then

            ' With rule variable 434 non-zero on product 6 or later, fully visible ordinary units
            ' under rule variable 847 get two 5x35 vertical bars at the left edge. The first shows
            ' strength; the second, 7 pixels to its right, shows the offensive modifier.
            If game.Data.RuleVar(434) And game.Data.Product >= 6 Then

                If game.Data.RuleVar(847) = 1 And OverruleHis = -1 And game.Data.UnitObj(nr).IsHQ = False And position.x >= 3 Then
                    barpower = unitpower
                    startpower = game.HandyFunctionsObj.GetStartPower(nr)
                    ' A start power of 0 falls back to the current power (at least 1), which gives a
                    ' full bar.
                    If startpower = 0 Then startpower = Math.Max(barpower, 1)
                    ' Fill height is power over start power, scaled to 34 pixels and measured down
                    ' from the top. Power 50 of 100 gives 34 - 17 = 17, so the fill starts 17
                    ' pixels down and is 18 high. Power above start power makes barheight
                    ' negative, which is clamped to 0 for a full bar.
                    barheight = 34 - Int(barpower / startpower * 34)

                    ' rankset is reused for the average readiness, which only chooses the fill
                    ' colour: green at 90 or more, yellow-green at 70, yellow at 50, blue at 30
                    ' and red below that.
                    rankset = game.HandyFunctionsObj.GetAverageRdn(nr)

                    If barheight < 0 Then barheight = 0
                    ' The strength bar is drawn only for positive power. SmoothingMode is set to
                    ' None on g2 and stays that way for the rest of this call.
                    If barpower > 0 Then
                        g2.SmoothingMode = SmoothingMode.None
                        rect.X = tx + 3 + 1
                        rect.Y = ty + 6 + 28
                        rect.Width = 5
                        rect.Height = 35
                        DrawMod.DrawBlock(g2, rect.X, rect.Y, rect.Width, rect.Height, 0, 0, 0, 158)
                        If rankset >= 90 Then
                            DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 0, 255, 0, 175)
                        ElseIf rankset >= 70 Then
                            DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 200, 255, 0, 175)
                        ElseIf rankset >= 50 Then
                            DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 255, 255, 0, 175)
                        ElseIf rankset >= 30 Then
                            DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 0, 155, 255, 175)
                        Else
                            DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 235, 0, 0, 175)
                        End If
                        DrawMod.DrawRectangle(g2, rect.X, rect.Y, rect.Width, rect.Height, 0, 0, 0, 205, 1)
                    End If


                    ' The offensive modifier is clamped to -100..0 and shifted up by 100, so -30
                    ' becomes 70. The fill then starts 34 - Int(23.8) = 11 pixels down, with alpha
                    ' 70 + 50 = 120. A modifier of 0 or more gives a full white bar at alpha 150.
                    barheight = game.HandyFunctionsObj.GetAverageOffensiveMod(nr, -1, False)

                    If barheight < -100 Then barheight = -100
                    If barheight > 0 Then barheight = 0
                    barheight = barheight + 100
                    startpower = 100

                    barpercent = Int(barheight / startpower * 100)
                    barheight = 34 - Int(barheight / startpower * 34)

                    rect.X = tx + 3 + 1 + 7
                    rect.Y = ty + 6 + 28
                    rect.Width = 5
                    rect.Height = 35

                    DrawMod.DrawBlock(g2, rect.X, rect.Y, rect.Width, rect.Height, 0, 0, 0, 158)
                    DrawMod.DrawBlock(g2, rect.X, rect.Y + barheight, rect.Width, rect.Height - barheight, 255, 255, 255, CInt(100 * barpercent / 100) + 50)

                    DrawMod.DrawRectangle(g2, rect.X, rect.Y, rect.Width, rect.Height, 0, 0, 0, 205, 1)
                End If
            End If


            ' The stockpile and supply indicators appear only on the current player's own units,
            ' outside override draws, and with rule variable 334 at 0.
            If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then

                ' The stockpile bar is skipped while the rule-434 bars are in use. Otherwise it
                ' needs some stockpile use per round and a GetArtPercent(nr, True) result of at
                ' least rule variable 899.
                If game.Data.RuleVar(434) And game.Data.Product >= 6 Then
                ElseIf game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 AndAlso game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
                    stockpile = game.Data.UnitObj(nr).StockpileCurrent
                    maxstockpile = game.HandyFunctionsObj.GetMaxStockpile(nr)

                    ' The fill is the stockpile as a percentage of the maximum. 30 of 40 gives 75,
                    ' which is green and fills 24 of the 32 pixels. Bands: 75 and above green, 50
                    ' yellow, 25 blue, below that red.
                    maxrank = Int(stockpile * 100 / maxstockpile)

                    If maxrank >= 75 Then
                        HisColourRed2 = 0
                        HisColourGreen2 = 255
                        HisColourBlue2 = 0
                    ElseIf maxrank >= 50 Then
                        HisColourRed2 = 255
                        HisColourGreen2 = 255
                        HisColourBlue2 = 0
                    ElseIf maxrank >= 25 Then
                        HisColourRed2 = 0
                        HisColourGreen2 = 170
                        HisColourBlue2 = 255
                    Else
                        HisColourRed2 = 255
                        HisColourGreen2 = 0
                        HisColourBlue2 = 0
                    End If

                    DrawMod.DrawBlock(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 148)

                    DrawMod.DrawBlock(g2, tx + 29, ty + 70, CInt(32 * (maxrank / 100)), 4, HisColourRed2, HisColourGreen2, HisColourBlue2, 200)

                    DrawMod.DrawRectangle(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 200, 1)

                End If

                'supply

                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                    ' The supply ratio counts fuel together with supply: received (SupplyIn +
                    ' FuelReceived) over requested. Receiving 50 + 10 of 100 + 20 is 50 percent,
                    ' shown yellow. Nothing requested, or no HQ, gives green; the remaining case
                    ' gives black.
                    If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                        maxrank = Int((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100 / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))
                        If maxrank >= 75 Then
                            HisColourRed2 = 0
                            HisColourGreen2 = 255
                            HisColourBlue2 = 0
                        ElseIf maxrank >= 50 Then
                            HisColourRed2 = 255
                            HisColourGreen2 = 255
                            HisColourBlue2 = 0
                        ElseIf maxrank >= 25 Then
                            HisColourRed2 = 0
                            HisColourGreen2 = 170
                            HisColourBlue2 = 255
                        Else
                            HisColourRed2 = 255
                            HisColourGreen2 = 0
                            HisColourBlue2 = 0
                        End If
                    ElseIf game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0 Then
                        HisColourRed2 = 0
                        HisColourGreen2 = 255
                        HisColourBlue2 = 0
                    Else
                        HisColourRed2 = 0
                        HisColourGreen2 = 0
                        HisColourBlue2 = 0
                    End If


                    ' The 6x6 supply square sits at (7, 20) under rule variable 847 and at (5, 63)
                    ' otherwise.
                    If game.Data.RuleVar(847) = 1 Then
                        DrawMod.DrawBlock(g2, tx + 7, ty + 20, 6, 6, HisColourRed2, HisColourGreen2, HisColourBlue2, 255)
                        DrawMod.DrawRectangle(g2, tx + 7, ty + 20, 6, 6, 0, 0, 0, 200, 1)
                    Else
                        DrawMod.DrawBlock(g2, tx + 5, ty + 63, 6, 6, HisColourRed2, HisColourGreen2, HisColourBlue2, 255)
                        DrawMod.DrawRectangle(g2, tx + 5, ty + 63, 6, 6, 0, 0, 0, 200, 1)

                    End If
                End If

            End If

        End If

        ' tempint now holds the alpha, 172, of the white outlines below.
        tempint = 172

        ' With ShowSameHistorical on and a unit selected, a 4-pixel white outline marks related
        ' counters. Under rule variable 976, when the selected unit is not an HQ, it marks units
        ' sharing its HQ as well as that HQ. Otherwise it marks units of the same historical, but
        ' only when that historical has more than one sub unit. The selected unit itself matches
        ' either test.
        If game.EditObj.ShowSameHistorical AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1) Then
            If game.Data.RuleVar(976) = 1 Then
                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False Then
                    If game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ _
                    Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, tempint, 4)
                    End If
                End If
            Else

                If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                    If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                        If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, tempint, 4)
                        End If
                    End If
                End If
            End If
        End If

        If OverruleHis = -1 Then

            ' Products below 4 show a readiness gauge on own ordinary full counters, drawn only
            ' under rule variable 847. maxrank is reused for the average readiness, with the same
            ' colour bands as the stockpile bar.
            If game.Data.Product < 4 And game.Data.Turn = game.Data.UnitObj(nr).Regime And game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.UnitObj(nr).IsHQ = False Then
                maxrank = game.HandyFunctionsObj.GetAverageRdn(nr)

                If maxrank >= 75 Then
                    HisColourRed2 = 0
                    HisColourGreen2 = 255
                    HisColourBlue2 = 0
                ElseIf maxrank >= 50 Then
                    HisColourRed2 = 255
                    HisColourGreen2 = 255
                    HisColourBlue2 = 0
                ElseIf maxrank >= 25 Then
                    HisColourRed2 = 0
                    HisColourGreen2 = 170
                    HisColourBlue2 = 255
                Else
                    HisColourRed2 = 255
                    HisColourGreen2 = 0
                    HisColourBlue2 = 0
                End If

                If game.Data.RuleVar(847) = 1 Then
                    ' Outside historical display, the gauge is a 7x22 bar at x 64 filling upward.
                    ' Readiness 60 gives Int(13.2) = 13 pixels, starting 9 below ty + 20. In
                    ' historical display it becomes a solid 5x10 chip at (67, 6).
                    If game.EditObj.HideUnit <> 2 Then
                        DrawMod.DrawBlock(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150)
                        DrawMod.DrawBlock(g2, 64 + tx, ty + 20 + (22 - Int(22 * (maxrank / 100))), 7, Int(22 * (maxrank / 100)), HisColourRed2, HisColourGreen2, HisColourBlue2, 190)
                        DrawMod.DrawRectangle(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150, 1)
                    Else
                        DrawMod.DrawBlock(g2, 67 + tx, ty + 6, 5, 10, HisColourRed2, HisColourGreen2, HisColourBlue2, 255)
                        DrawMod.DrawRectangle(g2, 67 + tx, ty + 6, 5, 10, 0, 0, 0, 255, 1)
                    End If
                End If
            End If

            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then

                ' With ShowUnderHQ on and an HQ selected, every own unit directly under that HQ
                ' gets the same white 4-pixel outline.
                If game.EditObj.ShowUnderHQ = True AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                    HisColourRed2 = 255
                    HisColourGreen2 = 255
                    HisColourBlue2 = 255

                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, HisColourRed2, HisColourGreen2, HisColourBlue2, 172, 4)
                End If

                ' Under rule variable 983, an own unit that CheckIfInCorrectFrontzone rejects at
                ' its real position gets a red 77x77 outline from the counter's corner. The
                ' outline is slightly larger than the 74-pixel counter.
                If game.Data.RuleVar(983) > 0 Then
                    If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then
                        DrawMod.DrawRectangle(g2, tx, ty, 77, 77, 255, 0, 0, 172, 2)
                    End If
                End If

            End If

        End If

        ' Only the own-bitmap path returns a bitmap. tmpbmp2b is shared, so the next call without
        ' toG redraws into the same object; use or copy the result before calling again.
        If IsNothing(toG) Then
            Return tmpbmp2b
        End If
        Return Nothing
    End Function


End Class
