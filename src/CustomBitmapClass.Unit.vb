' Renders one unit counter, or a template counter for a historical unit, layer by layer, either
' onto a caller-supplied Graphics at (tx, ty) or onto the class's private tmpbmp2 bitmap, and
' returns tmpbmp2 only in the second case. The single method first works out how much of the unit
' the viewer may see (maxref), whether the unit can still act (cansupply) and whether it is
' highlighted. It then paints, in order, the background tint, the HQ colour stripe, hand cards and
' national icon, the unit-type or historical symbol, the designation or power text, and finally
' status bars, dots and halos. Locals such as counter, phasinglvl, pcn, sfqty, a and dx are reused
' for unrelated purposes from stage to stage, so a value must be read in the context of the stage
' that last set it. game.EditObj.HideUnit may be changed for the duration of the call and is put
' back just before returning, and one rules flag hands the whole job to DrawUnit_DC4 before
' anything else runs.
Option Strict Off
Option Explicit On


Imports System.IO.StringReader
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Imaging
Imports System.Threading.Thread
Imports System.Runtime.InteropServices

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' nr indexes game.Data.UnitObj and is used whenever OverruleHis is -1. Passing OverruleHis (a
    ''' HistoricalUnitObj index) together with OverruleRegime instead draws a template counter that
    ''' needs no live unit. OverrulePower replaces the computed strength, and the value -9999
    ''' suppresses the strength text. ForceHideUnitMode temporarily replaces game.EditObj.HideUnit.
    ''' With toG set, drawing lands on the caller's surface at (tx, ty) and Nothing is returned.
    ''' Otherwise tmpbmp2 is cleared, drawn on and returned.
    ''' </summary>
    Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal ForceHideUnitMode As Integer = -1) As Bitmap
        Dim hisunit As Integer
        Dim phasinglvl As Integer
        Dim isattacker As Boolean
        Dim i As Integer
        Dim p As Integer
        Dim mp As Integer
        Dim sf As Integer
        Dim sft As Integer
        Dim a As Integer
        Dim s As Integer
        Dim ftst As String
        Dim ftstd As String
        Dim counter As Integer
        Dim cansupply As Boolean
        Dim regime As Integer
        Dim iscommand As Boolean
        Dim unitPeople As Integer
        Dim ux As Integer
        Dim uy As Integer
        Dim tf As SizeF
        Dim c As Integer
        Dim dx As Integer
        Dim pcn As Integer
        Dim handCards As Integer
        Dim mysum As Integer
        Dim peop As Integer
        Dim sfqty As Integer
        Dim smallpic As Integer
        Dim textx As Integer
        Dim shortened As Boolean
        Dim maxref As Coordinate
        Dim r As Single
        Dim gg As Single
        Dim b As Single

        Dim unithide As Integer
        ' When this rule is on for the later product line, the DC4 renderer takes over completely.
        ' This happens before HideUnit is saved or changed, so nothing needs restoring on this
        ' path.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return Me.DrawUnit_DC4(nr, 0, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If

        ' unitssft collects symbol weights indexed first by symbol group and later by SF type. It
        ' is never smaller than 101 entries, and it grows to SFTypeCounter + 1 entries when there
        ' are more types, so either index fits.
        Dim unitssft(0) As Integer
        ' The caller's HideUnit mode is kept here and written back at the very end, because
        ' ForceHideUnitMode and the rule below both change the shared EditObj value while drawing.
        unithide = game.EditObj.HideUnit
        If ForceHideUnitMode > -1 Then
            game.EditObj.HideUnit = ForceHideUnitMode
        End If
        If game.Data.SFTypeCounter < 101 Then
            ReDim unitssft(100)
        Else
            ReDim unitssft(game.Data.SFTypeCounter)
        End If

        ' When rule 344 is 0, historical display mode 2 is unavailable, so it is demoted to mode 1
        ' for this call. Every later HideUnit = 2 test therefore fails under that rule.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If
        ' Drawing goes straight to the caller's Graphics when one is given. Otherwise the private
        ' bitmap is wiped to fully transparent black so no earlier counter shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If


        ' With fog of war off, everything about the unit is visible. Forcing FullRecon makes the
        ' branch below set maxref to full detail.
        If Not game.Data.FOWOn Then FullRecon = True
        If OverruleHis = -1 Then
            maxref = New Coordinate
            ' maxref.x is the visibility level: 3 means full detail. The viewer's own units, units
            ' seen before round 1 and any unit when fog is off are fully visible. Otherwise
            ' GetReconMinusHide supplies both the level and a reduction (maxref.y) that is later
            ' handed to GetPower.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                maxref.x = 3
            Else
                maxref = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If
            ' FullRecon overrides any recon result with full detail and no reduction, even for
            ' enemy units.
            If FullRecon Then
                maxref.x = 3
                maxref.y = 0
            End If

            ' Here hisunit is the HQ whose colours paint the side stripe: an HQ uses its own
            ' colours, and other units use their HQ's colours (-1 if they have none). The variable
            ' is reassigned to a historical index in the text stage.
            If game.Data.UnitObj(nr).IsHQ = True Then
                hisunit = nr
            Else
                hisunit = game.Data.UnitObj(nr).HQ
            End If


            ' cansupply is really a "may still act" flag: for the viewer's own on-map units in a
            ' running game it comes from CanUnitMove2. Off-map own units get False, and all other
            ' units get True. A False value dims the symbol and text to half opacity.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    cansupply = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else : cansupply = False
                End If

            Else : cansupply = True
            End If

            'highlighted when tempunitlist
            isattacker = False
            ' iscommand selects the brighter counter background. The second flag (isattacker)
            ' marks units in the pending order's unit list so a black-and-white frame can be drawn
            ' around them.
            iscommand = False
            ' TempUnitList is created on demand so the CheckIfPresent calls below never run on
            ' Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then game.EditObj.TempUnitList = New UnitList
            ' For each of these attack-style order types, membership in TempUnitList marks the
            ' unit as part of the strike. Such a unit is framed rather than brightened, so
            ' iscommand is kept False.
            If game.EditObj.OrderType = Orders.Attack And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True
            If game.EditObj.OrderType = Orders.RailAttack And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True
            If game.EditObj.OrderType = Orders.ASBM And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True
            If game.EditObj.OrderType = Orders.AntiSatShot And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True
            If game.EditObj.OrderType = Orders.LaserMissileAttack And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True
            If game.EditObj.OrderType = Orders.ParaAttack And game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then iscommand = False : isattacker = True

            'do highlight for airbornes
            If game.EditObj.OrderType = Orders.AirSupplyAction Then
                ' For air supply and disband orders, both the ordering unit and the target unit
                ' are brightened. For activation and incorporation, only the ordering unit is
                ' brightened.
                If (game.EditObj.OrderUnit = nr) Then iscommand = True
                If (game.EditObj.OrderTarget = nr) Then iscommand = True
            End If

            If game.EditObj.OrderType = Orders.Activate Then
                If (game.EditObj.OrderUnit = nr) Then iscommand = True
            End If

            If game.EditObj.OrderType = Orders.Disband Then
                If (game.EditObj.OrderUnit = nr) Then iscommand = True
                If (game.EditObj.OrderTarget = nr) Then iscommand = True
            End If

            If game.EditObj.OrderType = Orders.IncorporationAction And game.EditObj.OrderUnit = nr Then
                iscommand = True
            End If

            ' The remaining sources of highlighting only ever turn it on: the caller's
            ' forcehighlight flag, the supply-layer view of this unit's HQ, and the unit's own
            ' TempUnitSelectable flag.
            If forcehighlight Then iscommand = True

            'support the halo option
            If game.EditObj.LayerSupplyOn AndAlso game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then iscommand = True

            If game.Data.UnitObj(nr).TempUnitSelectable Then iscommand = True

            ' Regime -1 is mapped to 0 so the later RegimeObj lookups stay in range. The -1 case
            ' is still recognised through UnitObj(nr).Regime when the default counter is chosen.
            regime = game.Data.UnitObj(nr).Regime
            If regime = -1 Then regime = 0
            unitPeople = game.HandyFunctionsObj.GetUnitPeople(nr)

            ' p is the regime whose colours and sprites are used. It is normally the owner, but a
            ' people group with RegCol above -1 borrows that regime's colours instead.
            p = regime
            If game.Data.PeopleObj(unitPeople).RegCol > -1 Then p = game.Data.PeopleObj(unitPeople).RegCol


            ' TempCounter (and TempCounterHigh) are built lazily by DoTempCounter on first use.
            ' Later calls reuse the cached bitmaps.
            If IsNothing(game.Data.RegimeObj(p).TempCounter) Then game.Data.RegimeObj(p).DoTempCounter()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If

            ' A unit with no regime gets the plain default counter without tinting or
            ' highlighting.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' Under rule 344, a linked historical unit contributes signed per-channel offsets
                ' (dx, pcn and a temporarily hold red, green and blue) that shift the counter
                ' colour. Otherwise all three offsets are zero.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    dx = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    pcn = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    a = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                Else
                    dx = 0
                    pcn = 0
                    a = 0
                End If
                ' A people group with its own colour overrides the regime colour. Each channel is
                ' (base + offset) / 256, clamped to 0..1, and Draw receives channel − 1, so full
                ' intensity passes 0.
                If game.Data.PeopleObj(unitPeople).Red > -1 Then
                    If Not iscommand Then
                        ' Worked example: people red 128 with offset +32 gives 160/256 = 0.625,
                        ' and Draw receives −0.375. A base of 250 with offset +20 gives 270/256 =
                        ' 1.05, which is clamped to 1.
                        r = (game.Data.PeopleObj(unitPeople).Red + dx) / 256
                        gg = (game.Data.PeopleObj(unitPeople).Green + pcn) / 256
                        b = (game.Data.PeopleObj(unitPeople).Blue + a) / 256
                        If r > 1 Then r = 1
                        If gg > 1 Then gg = 1
                        If b > 1 Then b = 1
                        If 0 > r Then r = 0
                        If 0 > gg Then gg = 0
                        If 0 > b Then b = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + r, -1 + gg, -1 + b, 1)
                        ' When the caller asks for frames and the unit is in the strike list, a
                        ' white 37-pixel square is drawn with a black 35-pixel square one pixel
                        ' inside it, giving a two-tone border.
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    Else
                        ' Highlighted counters add 0.4 to every channel before clamping. Example:
                        ' red 128 gives 0.4 + 0.5 = 0.9, so Draw receives −0.1 and the counter is
                        ' noticeably brighter.
                        r = 0.4 + (game.Data.PeopleObj(unitPeople).Red + dx) / 256
                        gg = 0.4 + (game.Data.PeopleObj(unitPeople).Green + pcn) / 256
                        b = 0.4 + (game.Data.PeopleObj(unitPeople).Blue + a) / 256
                        If r > 1 Then r = 1
                        If gg > 1 Then gg = 1
                        If b > 1 Then b = 1
                        If 0 > r Then r = 0
                        If 0 > gg Then gg = 0
                        If 0 > b Then b = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + r, -1 + gg, -1 + b, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)

                    End If
                ElseIf dx <> 0 Or pcn <> 0 Or a <> 0 Then
                    If Not iscommand Then

                        ' Without a people colour but with non-zero historical offsets, the
                        ' regime's base colour is shifted instead. The clamping and highlight
                        ' rules are the same as in the people branch.
                        r = (game.Data.RegimeObj(regime).Red + dx) / 256
                        gg = (game.Data.RegimeObj(regime).Green + pcn) / 256
                        b = (game.Data.RegimeObj(regime).Blue + a) / 256
                        If r > 1 Then r = 1
                        If gg > 1 Then gg = 1
                        If b > 1 Then b = 1
                        If 0 > r Then r = 0
                        If 0 > gg Then gg = 0
                        If 0 > b Then b = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + r, -1 + gg, -1 + b, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    Else
                        r = 0.4 + (game.Data.RegimeObj(regime).Red + dx) / 256
                        gg = 0.4 + (game.Data.RegimeObj(regime).Green + pcn) / 256
                        b = 0.4 + (game.Data.RegimeObj(regime).Blue + a) / 256
                        If r > 1 Then r = 1
                        If gg > 1 Then gg = 1
                        If b > 1 Then b = 1
                        If 0 > r Then r = 0
                        If 0 > gg Then gg = 0
                        If 0 > b Then b = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + r, -1 + gg, -1 + b, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)

                    End If
                ElseIf Not iscommand Then
                    ' With no people colour and no offsets, the regime's pre-rendered counter is
                    ' used as-is, either the normal one or the highlighted one.
                    DrawSimple(g2, game.Data.RegimeObj(p).TempCounter, tx, ty)
                    If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                    If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                Else
                    DrawSimple(g2, game.Data.RegimeObj(p).TempCounterHigh, tx, ty)
                    If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                    If isattacker = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                End If

                ' Units flagged tempCanAttack that are not already in the strike list get a yellow
                ' outer frame, but only when the caller asked for frames.
                If game.Data.UnitObj(nr).tempCanAttack And isattacker = False And ShowAttacker = True Then
                    DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 0, 255, 1)
                    DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                End If
            End If
            '-----HISTORICAL----
        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            ' Template-counter path: rule 455 lets a historical unit's TempRegime replace the
            ' caller's regime, so the background follows the regime it is currently assigned to.
            If OverruleHis > -1 Then
                If game.Data.RuleVar(455) > 0 Then
                    If game.Data.HistoricalUnitObj(OverruleHis).TempRegime > -1 Then OverruleRegime = game.Data.HistoricalUnitObj(OverruleHis).TempRegime
                End If
            End If


            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If
            DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
        End If

        If OverruleHis = -1 Then
            uy = 0
            ux = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then ux = 0
            ' The HQ colour stripe needs full visibility and a known HQ. A unit whose HQ is -1 and
            ' which is not itself an HQ skips it.
            If maxref.x > 1 AndAlso hisunit > -1 Then
                'unitcolours
                Dim rr, gr, br, rr2, gr2, br2 As Single
                rr = game.Data.UnitObj(hisunit).Red
                gr = game.Data.UnitObj(hisunit).Green
                br = game.Data.UnitObj(hisunit).Blue
                ' The stripe fades from the HQ's colour to a shade 66 lower per channel, floored
                ' at 0. Example: (100, 40, 200) fades to (34, 0, 134).
                rr2 = rr - 66
                gr2 = gr - 66
                br2 = br - 66
                If 0 > rr2 Then rr2 = 0
                If 0 > gr2 Then gr2 = 0
                If 0 > br2 Then br2 = 0
                ' In minimalist mode, the whole counter face is washed with the HQ colour. The
                ' wash has alpha 100 for the viewer's own units (or before round 1) and alpha 20
                ' for others.
                If game.EditObj.PrefMinimalistCounter = True Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hisunit).Regime Then
                        DrawBlock(g2, tx + 1, ty + 1, 35, 35, rr, gr, br, 100)
                    Else
                        DrawBlock(g2, tx + 1, ty + 1, 35, 35, rr, gr, br, 20)
                    End If
                Else
                    ' In the normal style, a vertical gradient stripe runs down the left edge.
                    ' Under rule 847 it is 8×35 at alpha 170 for everyone. Otherwise it is 7×33,
                    ' opaque for own units and at alpha 128 for others.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hisunit).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, rr, gr, br), Color.FromArgb(170, rr2, gr2, br2))
                        Else
                            DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(255, rr, gr, br), Color.FromArgb(255, rr2, gr2, br2))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, rr, gr, br), Color.FromArgb(170, rr2, gr2, br2))
                        Else
                            DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(128, rr, gr, br), Color.FromArgb(128, rr2, gr2, br2))
                        End If
                    End If
                End If
            End If

            ' smallpic first caps how many hand-card icons are stacked: 5 normally, or 1 when rule
            ' 909 is active. Later it becomes the sprite of the designation overlay.
            If game.EditObj.PrefMinimalistCounter = False Then
                smallpic = 5
                If game.Data.RuleVar(909) > 0 Then smallpic = 1
                ' Only HQs linked to a historical unit and allied with (or belonging to) the
                ' viewer show cards. HandCardCounter is a last index, so one is added. Example: a
                ' value of 2 means 3 cards, drawn at ty+15, ty+17 and ty+19.
                If game.Data.UnitObj(nr).IsHQ = True AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                    handCards = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1

                    If handCards > 0 Then
                        For i = 1 To Min(handCards, smallpic)
                            DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARD, 0), tx, ty + 13 + 2 * i)
                        Next
                    End If
                End If
                ' Under rule 909, each historical variable of the type named by that rule has its
                ' value written vertically at the left edge, centred on ty+32 by half its measured
                ' width.
                If game.Data.UnitObj(nr).IsHQ = True And game.Data.RuleVar(909) > 0 AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then

                    mysum = game.Data.UnitObj(nr).Historical
                    For i = 0 To game.Data.HistoricalUnitObj(mysum).HisVarCount
                        If game.Data.HistoricalUnitObj(mysum).HisVarType(i) = game.Data.RuleVar(909) Then
                            ftst = Trim(Str(game.Data.HistoricalUnitObj(mysum).HisVarValue(i)))
                            tf = g2.MeasureString(ftst, stdFont2)
                            DrawTextVertEasier(g2, ftst, stdFont2, tx - 3, ty + 32 - tf.Width / 2)
                        End If
                    Next

                End If


                ' A national icon exactly 8 pixels wide is nudged one pixel right and down under
                ' rule 847, so it sits inside the gradient stripe's border.
                If BitmapStore.GetWidth(game.Data.RegimeObj(p).NationalIconSprite, 0) = 8 And game.Data.RuleVar(847) = 1 Then
                    DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(p).NationalIconSprite, 0), tx + 1, ty + 1)
                Else
                    DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(p).NationalIconSprite, 0), tx, ty)
                End If


            End If


            ' phasinglvl is reused here as the running maximum weight for symbol selection. Its -1
            ' start lets the first positive sum win.
            phasinglvl = -1


            If maxref.x > 1 Then
                ' Non-HQ symbol selection is a two-pass vote. The first pass picks the symbol
                ' group with the largest total weight × quantity. The second pass picks, within
                ' that group only, the SF type with the largest total. That type's sprite is
                ' drawn.
                If game.Data.UnitObj(nr).IsHQ = False Then
                    'SF
                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        sf = game.Data.UnitObj(nr).SFList(i)
                        sft = game.Data.SFObj(sf).Type
                        sfqty = game.Data.SFObj(sf).Qty
                        ' On a sea hex, any subformation whose type's Theater is not 1 is ignored,
                        ' so land equipment does not decide the symbol of a unit at sea.
                        If game.Data.UnitObj(nr).X > -1 AndAlso sft > -1 AndAlso (game.Data.SFTypeObj(sft).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True) Then
                            sft = -1
                        End If

                        If sft > -1 Then
                            a = game.Data.SFTypeObj(sft).SymbolGroup
                            s = game.Data.SFTypeObj(sft).SymbolWeight
                            ' Example: 10 subformations of weight 1 in group 0 and 3 of weight 5
                            ' in group 1 give totals 10 and 15, so group 1 wins. Only strictly
                            ' larger totals replace the leader, so ties go to the group reached
                            ' first.
                            If a > -1 Then
                                unitssft(a) = unitssft(a) + s * sfqty
                                If unitssft(a) > phasinglvl Then
                                    phasinglvl = unitssft(a)
                                    counter = a
                                End If
                            End If
                        End If
                    Next
                    Dim winningGroup As Integer
                    ' counter starts at 0 and is only raised by the vote, so group 0 is taken as
                    ' the winner whenever no group scored.
                    If counter > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                        winningGroup = counter
                        counter = -1
                        phasinglvl = 0
                        ' The weights array is cleared and then reused with SF type indexes for
                        ' the second pass. Unlike the first pass, this pass does not apply the sea
                        ' filter.
                        For i = 0 To game.Data.SFTypeCounter
                            unitssft(i) = 0
                        Next
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            sf = game.Data.UnitObj(nr).SFList(i)
                            sft = game.Data.SFObj(sf).Type
                            sfqty = game.Data.SFObj(sf).Qty
                            a = game.Data.SFTypeObj(sft).SymbolGroup
                            s = game.Data.SFTypeObj(sft).SymbolWeight
                            If a = winningGroup Then
                                unitssft(sft) = unitssft(sft) + s * sfqty
                                If unitssft(sft) > phasinglvl Then
                                    phasinglvl = unitssft(sft)
                                    counter = sft
                                End If
                            End If
                        Next
                        ' counter now holds the chosen SF type, or -1. The symbol is still drawn
                        ' with no chosen type when historical mode shows the unit's own graphic,
                        ' or when rule 344 is off.
                        If counter > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                            'draw the unit
                            sfqty = -1
                            ' sfqty is reused as the sprite ID to draw. The type's default symbol
                            ' is replaced by an extra symbol whose ExtraCode matches the regime's
                            ' ExtraGraphicUse, or else the people's. When several match, the last
                            ' one wins.
                            If counter > -1 Then sfqty = game.Data.SFTypeObj(counter).SymbolSpriteID
                            smallpic = -1
                            If regime > -1 And counter > -1 Then
                                If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                                    For peop = 0 To game.Data.SFTypeObj(counter).ExtraCounter
                                        If game.Data.SFTypeObj(counter).ExtraCode(peop) = game.Data.RegimeObj(regime).ExtraGraphicUse Then
                                            sfqty = game.Data.SFTypeObj(counter).ExtraSymbolSpriteID(peop)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(unitPeople).ExtraGraphicUse > -1 Then
                                    For peop = 0 To game.Data.SFTypeObj(counter).ExtraCounter
                                        If game.Data.SFTypeObj(counter).ExtraCode(peop) = game.Data.PeopleObj(unitPeople).ExtraGraphicUse Then
                                            sfqty = game.Data.SFTypeObj(counter).ExtraSymbolSpriteID(peop)
                                        End If
                                    Next
                                End If
                            End If
                            ' In historical display mode, the historical unit's small graphic
                            ' takes priority. Failing that, its Counter indexes the NATO sprite
                            ' table, but only when it lies between 1 and the table's upper bound.
                            If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    sfqty = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else : sfqty = -1
                                End If
                                If sfqty = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then sfqty = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)

                                ' A historical sprite sits 8 pixels lower. peop doubles as a flag:
                                ' assigning True stores −1, and the later peop = True test matches
                                ' only that value, which forces an untinted white draw.
                                If sfqty > -1 Then
                                    uy = 8
                                    peop = True
                                    ' A sub-part of a split historical unit can carry its own
                                    ' designation overlay. A small-picture designation is
                                    ' preferred over a NATO one.
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            smallpic = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            smallpic = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If
                            End If
                            regime = game.Data.UnitObj(nr).Regime
                            ' Minimalist counters in earlier products shift the symbol 3 pixels
                            ' left.
                            If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then
                                ux = ux - 3
                            End If
                            If regime > -1 And counter > -1 Then
                                'unitcolours
                                If game.Data.SFTypeObj(counter).SymbolOverrule = True Then
                                    ' SymbolOverrule types are drawn in their own colours (all
                                    ' channels 1). Other types are tinted with the regime's
                                    ' secondary colour scaled to 0..1 by 255.
                                    r = 1
                                    gg = 1
                                    b = 1
                                Else
                                    r = game.Data.RegimeObj(p).Red2 / 255
                                    gg = game.Data.RegimeObj(p).Green2 / 255
                                    b = game.Data.RegimeObj(p).Blue2 / 255
                                End If
                                If peop = True Then
                                    r = 1
                                    gg = 1
                                    b = 1
                                End If
                                ' Mirrored regimes flip the unit symbol horizontally, except for
                                ' historical graphics. Because Translate is prepended, a point x
                                ' maps to 45 − x on the private bitmap, or to 2·tx + 45 − x on the
                                ' caller's surface, which reflects the counter about tx + 22.5.
                                If game.Data.RegimeObj(regime).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    Dim mTransMatrix As Drawing2D.Matrix
                                    mTransMatrix = New System.Drawing.Drawing2D.Matrix()
                                    mTransMatrix.Scale(-1, 1)
                                    If IsNothing(toG) Then
                                        mTransMatrix.Translate(-45, 0)
                                    Else
                                        mTransMatrix.Translate(-(2 * tx + 45), 0)
                                    End If
                                    g2.Transform = mTransMatrix
                                    If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then
                                        ux = 3
                                    End If
                                    ' Product 7 shifts mirrored symbols a further 6 pixels, so
                                    ' they land correctly after the flip.
                                    If game.Data.Product = 7 Then
                                        ux = ux + 6
                                    End If
                                End If

                                ' Under rule 847, the 8-pixel drop given to historical sprites is
                                ' cancelled.
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then uy = uy - 8
                                ' Units that can still act, and every unit in minimalist mode,
                                ' draw at full opacity. Own units that already moved or attacked
                                ' are darkened by dividing each channel by 1.2. Example: white 1
                                ' becomes 0.833, so Draw receives −0.167.
                                If cansupply = True Or game.EditObj.PrefMinimalistCounter = True Then

                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        If sfqty > 0 Then Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r / 1.2, -1 + gg / 1.2, -1 + b / 1.2, 1)
                                        ' The transform is reset right after the symbol, so the
                                        ' mirror applies only to it. The designation overlay and
                                        ' all later layers are drawn unflipped.
                                        g2.ResetTransform()
                                        If smallpic > 0 Then Draw(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy, -1 + r / 1.2, -1 + gg / 1.2, -1 + b / 1.2, 1)
                                    ElseIf r = 1 And gg = 1 And b = 1 Then
                                        If sfqty > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy)
                                        g2.ResetTransform()
                                        If smallpic > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy)
                                    Else
                                        If sfqty > 0 Then Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 1)
                                        g2.ResetTransform()
                                        If smallpic > 0 Then Draw(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 1)
                                    End If


                                Else
                                    ' Units that can no longer act get both tint halved and half
                                    ' opacity. Example: red 0.8 becomes 0.4, so Draw receives −0.6
                                    ' at alpha 0.5.
                                    If sfqty > 0 Then Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r / 2, -1 + gg / 2, -1 + b / 2, 0.5)
                                    g2.ResetTransform()
                                    If smallpic > 0 Then Draw(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy, -1 + r / 2, -1 + gg / 2, -1 + b / 2, 0.5)
                                End If

                            Else
                                ' This path has no tint (no regime or no chosen type), so the
                                ' sprite and overlay are drawn as stored.
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then uy = uy - 8
                                If sfqty > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy)
                                g2.ResetTransform()
                                If smallpic > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy)
                            End If
                        End If
                    End If
                Else 'hq unit
                    ' HQ branch: the HQ sprite is always drawn at the top (uy ends as 0). The
                    ' regime's HQ sprite is replaced by the historical small graphic or the NATO
                    ' counter symbol when the HQ is linked to a historical unit.
                    If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then uy = 8
                    If game.Data.UnitObj(nr).IsHQ = True Then uy = 0

                    counter = -1
                    regime = game.Data.UnitObj(nr).Regime
                    If regime > -1 Then
                        sfqty = game.Data.RegimeObj(p).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                sfqty = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                sfqty = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If
                        ' HQSpriteOverrule keeps the sprite's own colours. Otherwise the regime's
                        ' secondary colour is scaled by 256 rather than the 255 used for unit
                        ' symbols.
                        If game.Data.RegimeObj(p).HQSpriteOverrule = False Then
                            r = game.Data.RegimeObj(p).Red2 / 256
                            gg = game.Data.RegimeObj(p).Green2 / 256
                            b = game.Data.RegimeObj(p).Blue2 / 256
                        Else
                            r = 1
                            gg = 1
                            b = 1
                        End If
                        If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then
                            ux = ux - 3
                        End If
                        ' The same dimming rules as for unit symbols apply: /1.2 after own
                        ' movement or attack, and half opacity when the HQ cannot act and
                        ' minimalist mode is off.
                        If cansupply = True Or game.EditObj.PrefMinimalistCounter = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) AndAlso game.EditObj.PrefMinimalistCounter = False Then
                                Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r / 1.2, -1 + gg / 1.2, -1 + b / 1.2, 1)
                            Else
                                Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 1)
                            End If
                        Else
                            Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 0.5)
                        End If
                    End If
                End If
            End If
        ElseIf OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 And OverruleHis <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
            ' Template-counter symbol. Historical Type below 5 is treated as a combat unit and
            ' anything else as an HQ, matching the split used for the text below.
            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                    sfqty = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                ElseIf game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                    sfqty = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                End If
                If game.Data.SFTypeObj(counter).SymbolOverrule = True Then
                    r = 1
                    gg = 1
                    b = 1
                Else
                    r = game.Data.RegimeObj(OverruleRegime).Red2 / 255
                    gg = game.Data.RegimeObj(OverruleRegime).Green2 / 255
                    b = game.Data.RegimeObj(OverruleRegime).Blue2 / 255
                End If
            Else
                If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                    sfqty = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                Else
                    ' Template HQs without a small graphic fall back to the regime's HQ sprite,
                    ' tinted unless HQSpriteOverrule is set.
                    sfqty = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                End If
                If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                    r = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                    gg = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                    b = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
                Else
                    r = 1
                    gg = 1
                    b = 1
                End If

            End If
            smallpic = -1
            ' Templates use the 8-pixel drop, which rule 847 cancels. No designation overlay is
            ' shown, since smallpic is fixed at -1.
            uy = 8
            If game.Data.RuleVar(847) = 1 And OverruleHis > -1 Then uy = uy - 8
            If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then
                ux = ux - 3
            End If

            ' When all three channels are exactly 1, no tint is needed and DrawSimple is used.
            ' Otherwise Draw applies the tint.
            If r = 1 And gg = 1 And b = 1 Then
                DrawSimple(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy)
                g2.ResetTransform()
                If smallpic > -1 Then
                    DrawSimple(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy)
                End If
            Else
                Draw(g2, BitmapStore.GetBitmap(sfqty, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 1)
                g2.ResetTransform()

                If smallpic > -1 Then
                    Draw(g2, BitmapStore.GetBitmap(smallpic, 0), ux + tx, ty + uy, -1 + r, -1 + gg, -1 + b, 1)
                End If


            End If
        Else
            ' Remaining case: no live unit and no drawable template. It only resolves
            ' OverruleRegime from the unit when it is unset and resets any transform, so the later
            ' text colour lookup has a regime.
            uy = 0
            If OverruleRegime = -1 Then OverruleRegime = game.Data.UnitObj(nr).Regime
            sfqty = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
            If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                r = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                gg = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                b = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
            Else
                r = 1
                gg = 1
                b = 1
            End If
            g2.ResetTransform()
        End If
        '--SPRITE
        If OverruleHis = -1 Then
            ' From here on, r, gg and b hold the text colour on the 0..255 scale rather than the
            ' 0..1 tint scale used for sprites.
            regime = game.Data.UnitObj(nr).Regime
            r = game.Data.RegimeObj(p).Red2
            gg = game.Data.RegimeObj(p).Green2
            b = game.Data.RegimeObj(p).Blue2
            ' Partial recon (level 2) passes the recon reduction maxref.y to GetPower. Otherwise
            ' -1 and FullRecon are passed. The last argument follows rule 847.
            If maxref.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    pcn = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, maxref.y, False, True)
                Else
                    pcn = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, maxref.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    pcn = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    pcn = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        End If 'overrule power
        ' Strength text is capped at three digits. An explicit OverrulePower wins over both the
        ' cap and the computed value, and -9999 is kept as the sentinel that suppresses strength
        ' text.
        If pcn > 999 Then pcn = 999
        If OverrulePower > -1 Then
            pcn = OverrulePower
        ElseIf OverrulePower = -9999 Then
            pcn = -9999
        End If
        ' mp keeps the final strength for the bars at the end, because pcn is reused for
        ' percentages in the status stage.
        mp = pcn
        ' Template counters take their text colour from the overriding regime's secondary colour.
        If OverruleHis > -1 Then
            r = game.Data.RegimeObj(OverruleRegime).Red2
            gg = game.Data.RegimeObj(OverruleRegime).Green2
            b = game.Data.RegimeObj(OverruleRegime).Blue2
        End If
        textx = 8
        ' Text needs full or partial visibility, or a template. Units seen at level 1 or below
        ' drop to the "?" branch further down.
        If maxref.x > 1 Or OverruleHis > -1 Then
            'unit !!!!
            If OverruleHis = -1 Then
                hisunit = game.Data.UnitObj(nr).Historical
            Else : hisunit = OverruleHis
            End If
            ' Historical text is shown in historical display mode or for templates, unless the
            ' strength sentinel is set or the index exceeds the historical table.
            If game.EditObj.HideUnit = 2 And hisunit > -1 Or OverruleHis > -1 Then
                If hisunit > -1 And mp <> -9999 AndAlso hisunit <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                    ftst = game.Data.HistoricalUnitObj(hisunit).CounterString
                    ' The counter string gets an upper-case first letter. Mid from position 2
                    ' keeps the rest unchanged.
                    ftst = UCase(Left(ftst, 1)) & Mid(ftst, 2)
                    ' The designation counts as numeric only when Str(Val(...)) reproduces it
                    ' exactly after trimming. Example: "21" qualifies, while "21 Pz" and "021" do
                    ' not, because the rebuilt text would be "21".
                    ftstd = Str(Val(ftst))
                    If Trim(ftst) = Trim(ftstd) Then
                        ftst = Trim(ftst)
                        counter = Val(ftst)
                        c = 0
                        ftstd = ""
                        ' English ordinal suffix for non-negative numbers: 1, 2 and 3 take st, nd
                        ' and rd unless the last two digits are 11, 12 or 13. Examples: 21 → 21st,
                        ' 112 → 112th, 13 → 13th, 102 → 102nd.
                        If (counter + 10) Mod 10 = 1 And (counter + 100) Mod 100 <> 11 Then
                            ftstd = ftstd & "st"
                        ElseIf (counter + 10) Mod 10 = 2 And (counter + 100) Mod 100 <> 12 Then
                            ftstd = ftstd & "nd"
                        ElseIf (counter + 10) Mod 10 = 3 And (counter + 100) Mod 100 <> 13 Then
                            ftstd = ftstd & "rd"
                        Else
                            ftstd = ftstd & "th"
                        End If
                        ' Total width is the suffix in the small font plus the number in the large
                        ' font. c keeps the suffix width so the number's width alone can be
                        ' recovered later. On systems other than Windows 10, one pixel per
                        ' character is subtracted.
                        tf = g2.MeasureString(ftstd, stdFont2)
                        counter = tf.Width
                        c = counter
                        tf = g2.MeasureString(ftst, stdFont1)
                        counter = counter + tf.Width
                        If Not DrawMod.TGame.IsWin10 Then counter = counter - ftst.Length
                        ' The pair is centred in a 33-pixel span starting 7 pixels in. Example:
                        ' width 24 gives 7 + CInt(4.5) = 11, since CInt rounds halves to even.
                        textx = 7 + CInt((33 - counter) / 2)
                        If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then
                            textx = textx - 4
                        End If
                        ' phasinglvl is reused as an "is a combat unit" flag. Those units carry
                        ' the designation at the top, while HQs carry it at the bottom (ty + 22).
                        phasinglvl = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then phasinglvl = 1
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then phasinglvl = 1
                        End If
                        If phasinglvl = 1 Then
                            ' Opacity follows the symbol rules: full for units that can act, for
                            ' templates and in minimalist mode, with /1.2 darkening after own
                            ' movement or attack, and alpha 128 otherwise.
                            If cansupply = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty, Color.FromArgb(255, r, gg, b), False)
                                    End If
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty, Color.FromArgb(255, r, gg, b), False)
                                End If
                            Else : DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty, Color.FromArgb(128, r, gg, b), False)
                            End If
                            ' The suffix starts where the number ends: counter − c is the number's
                            ' width, and 2 pixels are taken back so the suffix hugs the digits.
                            textx = textx + counter - c - 2

                            If game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty, Color.FromArgb(255, r, gg, b), False)
                                    End If
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty, Color.FromArgb(255, r, gg, b), False)
                                End If
                            Else : DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty, Color.FromArgb(128, r, gg, b), False)
                            End If

                        Else
                            ' Same text and suffix at the bottom of an HQ counter. The nr > -1
                            ' test is part of the opacity condition here, so without a live unit
                            ' the text falls to alpha 128.
                            If (game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1) And nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 22, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 22, Color.FromArgb(255, r, gg, b), False)
                                End If
                            Else : DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 22, Color.FromArgb(128, r, gg, b), False)
                            End If
                            textx = textx + counter - c - 2
                            If (game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1) And nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty + 22, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty + 22, Color.FromArgb(255, r, gg, b), False)
                                End If
                            Else : DrawTextColouredBradatroCounter(g2, Trim(ftstd), stdFont2, tx + textx, ty + 22, Color.FromArgb(128, r, gg, b), False)
                            End If

                        End If
                    Else
                        phasinglvl = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then phasinglvl = 1
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then phasinglvl = 1
                        End If
                        If phasinglvl = 1 Then 'HISCOUNTER
                            ' Non-numeric combat-unit designations are centred using the small
                            ' font's width. The first centring step is overwritten by the second,
                            ' which uses a 32-pixel span starting at 6.
                            tf = g2.MeasureString(ftst, stdFont1)
                            counter = tf.Width
                            textx = textx + CInt((30 - counter) / 2)
                            ' ty itself is moved, so every later layer of this counter (halos,
                            ' bars, dots) shifts one pixel down in minimalist mode.
                            If game.EditObj.PrefMinimalistCounter Then ty = ty + 1
                            tf = g2.MeasureString(ftst, stdFont2)
                            counter = tf.Width
                            textx = 6 + CInt((32 - counter) / 2)
                            If game.EditObj.PrefMinimalistCounter = True Then
                                textx = textx - 3
                            End If
                            If game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 2, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 2, Color.FromArgb(255, r, gg, b), False)
                                    End If
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 2, Color.FromArgb(255, r, gg, b), False)
                                End If
                            Else : DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 2, Color.FromArgb(128, r, gg, b), False)
                            End If
                        Else
                            ' Non-numeric HQ names must fit in 30 pixels. The first measure uses
                            ' the large font. Each trimmed character is re-measured in the small
                            ' font and moves the start one pixel left.
                            ftst = Left(ftst, Len(ftst))
                            tf = g2.MeasureString(ftst, stdFont1)
                            counter = tf.Width
                            shortened = False
                            ' Example: a name 38 pixels wide loses characters until its small-font
                            ' width is 30 or less. It is then drawn in the small font, because
                            ' shortened is True.
                            Do Until counter <= 30
                                ftst = Left(ftst, Len(ftst) - 1)
                                tf = g2.MeasureString(ftst, stdFont2)
                                counter = tf.Width
                                shortened = True
                                textx -= 1
                            Loop
                            textx = textx + CInt((32 - counter) / 2)
                            ' Minimalist mode moves ty one pixel up here, which also shifts all
                            ' later layers of this counter.
                            If game.EditObj.PrefMinimalistCounter Then ty = ty - 1
                            If game.EditObj.PrefMinimalistCounter = True Then
                                textx = textx - 3
                            End If
                            If shortened = False Then
                                If game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                        Else
                                            DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), False)
                                        End If
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), False)
                                    End If
                                Else : DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(128, r, gg, b), False)
                                End If
                            Else
                                If game.EditObj.PrefMinimalistCounter = True Or cansupply = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 16 + 6, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), False)
                                        Else
                                            DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), False)
                                        End If
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), False)
                                    End If
                                Else : DrawTextColouredBradatroCounter(g2, Trim(ftst), stdFont2, tx + textx, ty + 16 + 6, Color.FromArgb(128, r, gg, b), False)
                                End If
                            End If


                        End If
                    End If
                End If


                ' For live units in this mode, strength text is only positioned, not written, so
                ' the designation alone occupies the counter face.
                If OverruleHis = -1 Then
                    If game.EditObj.PrefMinimalistCounter = False Then
                        If game.Data.UnitObj(nr).IsHQ = False AndAlso maxref.x >= 3 Then
                            tf = g2.MeasureString(Trim(Str(pcn)), stdFont2)
                            textx = 6 + (15 - tf.Width / 2)
                        End If
                    End If
                Else
                    ' Templates write strength vertically on the left edge for combat types,
                    ' centred on ty+26. This uses the g3 surface, not g2.
                    If hisunit <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                        If (game.Data.HistoricalUnitObj(hisunit).Type < 5 Or pcn = -9999) AndAlso pcn <> -9999 Then
                            ftst = Trim(Str(pcn))
                            tf = g2.MeasureString(ftst, stdFont2)
                            DrawTextVert(g3, Trim(Str(pcn)), stdFont2, tx + 1, ty + 26 - tf.Width / 2)
                        End If
                    End If
                End If
            Else

                ' Default strength display. phasinglvl is reused as a show flag: rule 331 hides
                ' the number for units without subformations or whose first subformation's type is
                ' Unique.
                phasinglvl = 1

                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            phasinglvl = 0
                        End If
                    Else
                        phasinglvl = 0
                    End If
                End If
                If phasinglvl = 1 Then

                    ' The viewer's own units being transported show 1 + TransportCounter on a
                    ' translucent white patch instead of strength. Example: TransportCounter 0
                    ' shows "1".
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn AndAlso game.Data.UnitObj(nr).TransportCounter > -1 Then
                        DrawBlock(g2, tx + 13, ty + 23, 20, 10, 255, 255, 255, 100)
                        ftst = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        tf = g2.MeasureString(ftst, game.BradatroFont5)
                        textx = 8 + (15 - tf.Width / 2)
                        DrawTextColouredBradatro(g2, ftst, game.BradatroFont5, tx + textx, ty + 22, Color.White, False)
                    Else
                        ' Strength is centred about x = tx + 21 and drawn with a translucent black
                        ' shadow colour. Dimming and opacity follow the same rules as the symbol.
                        tf = g2.MeasureString(Trim(Str(pcn)), stdFont1)
                        textx = 8 + (13 - tf.Width / 2)
                        If game.EditObj.PrefMinimalistCounter = True Or cansupply = True Then
                            If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                DrawTextVic3(g2, Trim(Str(pcn)), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r / 1.2, gg / 1.2, b / 1.2), Color.FromArgb(196, 0, 0, 0))
                            Else
                                DrawTextVic3(g2, Trim(Str(pcn)), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), Color.FromArgb(196, 0, 0, 0))
                            End If
                        Else
                            DrawTextVic3(g2, Trim(Str(pcn)), stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(128, r, gg, b), Color.FromArgb(196, 0, 0, 0))
                        End If
                    End If
                End If
            End If
        Else
            'HISCOUNT
            phasinglvl = 1
            ' Units seen at too low a level show "?" instead of strength, under the same rule-331
            ' exception, always at full opacity.
            If game.Data.RuleVar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        phasinglvl = 0
                    End If
                Else
                    phasinglvl = 0
                End If
            End If
            If phasinglvl = 1 Then
                tf = g2.MeasureString("?", stdFont1)
                textx = 7 + (13 - tf.Width / 2)
                DrawTextVic3(g2, "?", stdFont1, tx + textx, ty + 16 + 6, Color.FromArgb(255, r, gg, b), Color.FromArgb(196, 0, 0, 0))
            End If
            '-HISCOUNT
        End If
        '--BULLET
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            ' Ammunition bar for the viewer's own artillery-like units: it appears only when the
            ' unit uses stockpile each round and its artillery share reaches rule 899's threshold.
            ' Minimalist mode skips it.
            If game.EditObj.PrefMinimalistCounter = False AndAlso game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 AndAlso game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
                '--arty
                mysum = game.Data.UnitObj(nr).StockpileCurrent
                dx = game.HandyFunctionsObj.GetMaxStockpile(nr)

                ' The fill is current over maximum stockpile as a whole percent, banded as ≥75
                ' green, ≥50 yellow, ≥25 light blue, and red below that. Example: 30 of 40 gives
                ' 75, a green fill 13.5 pixels long.
                pcn = Int((mysum * 100) / dx)
                If pcn >= 75 Then
                    r = 0
                    gg = 255
                    b = 0
                ElseIf pcn >= 50 Then
                    r = 255
                    gg = 255
                    b = 0
                ElseIf pcn >= 25 Then
                    r = 0
                    gg = 170
                    b = 255
                Else
                    r = 255
                    gg = 0
                    b = 0
                End If
                DrawBlock(g2, tx + 14, ty + 33, 18, 2, 0, 0, 0, 208)

                ' The black 18-pixel track is drawn first and the coloured fill over it, scaled by
                ' the percentage.
                DrawBlock(g2, tx + 14, ty + 33, 18 * (pcn / 100), 2, r, gg, b, 208)
                '--artstop
            End If
            ' Supply dot for units that consume supply. The percentage is supply plus fuel
            ' received over supply plus fuel requested, using the same colour bands. Example: 30
            ' received of 60 requested gives 50, so the dot is yellow.
            If game.EditObj.PrefMinimalistCounter = False AndAlso game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                    pcn = Int(((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100) / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))

                    If pcn >= 75 Then
                        r = 0
                        gg = 255
                        b = 0
                    ElseIf pcn >= 50 Then
                        r = 255
                        gg = 255
                        b = 0
                    ElseIf pcn >= 25 Then
                        r = 0
                        gg = 170
                        b = 255
                    Else
                        r = 255
                        gg = 0
                        b = 0
                    End If

                Else 'if fuel
                    ' With nothing requested, the dot is green when the unit has no HQ or both
                    ' requests are zero, and black otherwise.
                    If game.Data.UnitObj(nr).HQ = -1 Or (game.Data.UnitObj(nr).SupplyInReq = 0 And game.Data.UnitObj(nr).FuelRequested = 0) Then
                        r = 0
                        gg = 255
                        b = 0
                    Else
                        r = 0
                        gg = 0
                        b = 0
                    End If
                End If

                ' Rule 847 puts a 3-pixel dot near the top left. Otherwise a 4-pixel dot sits
                ' lower on the left edge.
                If game.Data.RuleVar(847) = 1 Then
                    DrawBlock(g2, tx + 3, ty + 10, 3, 3, r, gg, b, 255)
                    DrawRectangle(g2, tx + 3, ty + 10, 3, 3, 0, 0, 0, 255, 1)
                Else
                    DrawBlock(g2, tx + 2, ty + 26, 4, 4, r, gg, b, 255)
                    DrawRectangle(g2, tx + 2, ty + 26, 4, 4, 0, 0, 0, 255, 1)
                End If
            End If
            '--colouredhalo
            phasinglvl = 172
            ' phasinglvl is reused as the alpha (172) for 4-pixel white halos. Related-unit halos
            ' apply only when the option is on and the unit is not already marked selectable.
            If game.EditObj.ShowSameHistorical And game.Data.UnitObj(nr).TempUnitSelectable = False Then
                ' Under rule 976, the selected non-HQ unit's comrades are haloed: units sharing
                ' its HQ, and its own HQ.
                If game.Data.RuleVar(976) = 1 And game.EditObj.UnitSelected > -1 Then
                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False AndAlso (game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr) Then
                        DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                    ElseIf game.Data.UnitObj(nr).TempUnitSelectable = True Then
                        DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                    End If
                ElseIf game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
                    ' Otherwise units sharing the selected unit's historical unit are haloed, but
                    ' only when that historical unit is split into more than one sub-unit.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                        If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                            ElseIf game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                            End If
                        Else
                            If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                            DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                        End If
                    End If
                Else
                    If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                        DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                    End If
                End If
            Else
                If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                    DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, phasinglvl, 4)
                End If
            End If


            ' Independently, when the selected unit is an HQ, every unit directly under it gets
            ' the same white halo.
            If game.EditObj.ShowUnderHQ AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                r = 255
                gg = 255
                b = 255
                DrawRectangle(g2, tx + 2, ty + 2, 35, 35, r, gg, b, phasinglvl, 4)
            End If
        End If
        '---coloredhalostop


        If OverruleHis = -1 AndAlso game.Data.RuleVar(983) > 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            ' Under rule 983, the viewer's own units outside their correct front zone get a
            ' translucent red border, measured from the unit's real map position.
            If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then DrawRectangle(g2, tx, ty - 1, 38, 39, 255, 0, 0, 172, 2)
        End If


        ' Strength and morale bars apply only to live units under rule 847 with rule 334 off and
        ' minimalist mode off. The smoothing mode is saved and restored afterwards, because the
        ' bars are drawn with anti-aliasing off.
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.RuleVar(847) = 1 Then
            Dim grsave = g2.SmoothingMode

            ' This bar pair appears for later products when rule 434 is set and the unit is a
            ' fully visible non-HQ. It shows a strength bar coloured by average readiness, and
            ' beside it an offensive-modifier bar.
            If game.Data.RuleVar(434) And game.Data.Product >= 6 And game.Data.UnitObj(nr).IsHQ = False And maxref.x >= 3 Then

                Dim tpo As Integer
                tpo = mp
                Dim r1 As Integer
                Dim g1 As Integer
                Dim b1 As Integer
                Dim mRect As Rectangle

                ' The values in r1 and g1 are fetched here but do not feed into anything drawn
                ' below.
                r1 = game.HandyFunctionsObj.GetBreakPercent(nr)
                g1 = game.Data.RuleVar(307)
                dx = game.HandyFunctionsObj.GetStartPower(nr)
                ' The current-to-starting strength ratio drives the fill. A zero starting strength
                ' falls back to the current strength, and then to 1, so the division never uses
                ' zero.
                If dx = 0 Then dx = tpo
                If dx = 0 Then dx = 1
                c = Int((tpo / dx) * 100)

                b1 = game.HandyFunctionsObj.GetAverageRdn(nr)

                ' counter is the empty top part, on a 14-step scale. Example: strength 100 of 200
                ' gives 14 − 7 = 7, so the fill starts 7 pixels down and is 9 tall. Ratios above 1
                ' clamp to 0, giving a full bar.
                counter = 14 - Int((tpo / dx) * 14)

                If counter < 0 Then counter = 0

                If tpo > 0 Then
                    g2.SmoothingMode = SmoothingMode.None
                    mRect.X = tx + 1
                    mRect.Y = ty + 15
                    mRect.Width = 3
                    mRect.Height = 16
                    DrawBlock(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 128)
                    ' Readiness bands colour the fill: ≥90 green, ≥70 yellow-green, ≥50 yellow,
                    ' ≥30 light blue, and red below that.
                    If b1 >= 90 Then
                        DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 0, 255, 0, 205)
                    ElseIf b1 >= 70 Then
                        DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 200, 255, 0, 205)
                    ElseIf b1 >= 50 Then
                        DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 255, 255, 0, 205)
                    ElseIf b1 >= 30 Then
                        DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 0, 155, 255, 205)
                    Else
                        DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 235, 0, 0, 205)
                    End If
                    DrawRectangle(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 205, 1)

                Else
                    g2.SmoothingMode = SmoothingMode.None
                    mRect.X = tx + 1
                    mRect.Y = ty + 15
                    mRect.Width = 3
                    mRect.Height = 16
                    DrawBlock(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 128)
                    DrawRectangle(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 205, 1)
                End If

                ' The offensive modifier is clamped to −100..0 and shifted to 0..100, so no
                ' penalty gives a full bar. Example: −30 gives 70, so the empty top is 14 −
                ' Int(9.8) = 5.
                counter = game.HandyFunctionsObj.GetAverageOffensiveMod(nr, -1, False)
                If counter < -100 Then counter = -100
                If counter > 0 Then counter = 0
                counter += 100
                dx = 100

                c = Int((counter / dx) * 100)
                counter = 14 - Int((counter / dx) * 14)
                b1 = c

                mRect.X = tx + 5
                mRect.Y = ty + 15
                mRect.Width = 3
                mRect.Height = 16
                DrawBlock(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 158)
                ' The white fill's alpha grows with the value: 50 + c. Example: c = 70 gives alpha
                ' 120.
                DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 255, 255, 255, 100 * c / 100 + 50)
                DrawRectangle(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 205, 1)

            Else
                ' Otherwise a single 5-pixel strength bar is drawn for fully visible non-HQs. Here
                ' the colour comes from the strength percentage c itself rather than readiness.
                Dim tpo As Integer
                tpo = mp
                Dim r1 As Integer
                Dim g1 As Integer

                r1 = game.HandyFunctionsObj.GetBreakPercent(nr)
                g1 = game.Data.RuleVar(307)
                dx = game.HandyFunctionsObj.GetStartPower(nr)
                If dx = 0 Then dx = tpo
                If dx = 0 Then dx = 1
                c = Int((tpo / dx) * 100)

                ' Example: strength 150 of 200 gives c = 75 and an empty top of 14 − Int(10.5) =
                ' 4. The fill is yellow-green, because 75 meets the ≥75 band.
                counter = 14 - Int((tpo / dx) * 14)
                If counter < 0 Then counter = 0
                If Not game.Data.UnitObj(nr).IsHQ AndAlso maxref.x >= 3 Then
                    If tpo > 0 Then
                        g2.SmoothingMode = SmoothingMode.None
                        Dim mRect As Rectangle
                        mRect.X = tx + 2
                        mRect.Y = ty + 15
                        mRect.Width = 5
                        mRect.Height = 16
                        DrawBlock(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 128)
                        ' The coloured fill is inset one pixel inside the black track (4 wide, 15
                        ' tall), and the outline is redrawn on the outer 5×16 box afterwards.
                        mRect.X = tx + 3
                        mRect.Y = ty + 16
                        mRect.Width = 4
                        mRect.Height = 15
                        ' Strength bands are 100 and above green, then ≥75, ≥50 and ≥25, with
                        ' anything lower red. A unit with no strength gets only the empty track.
                        If c >= 100 Then
                            DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 0, 255, 0, 205)
                        ElseIf c >= 75 Then
                            DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 200, 255, 0, 205)
                        ElseIf c >= 50 Then
                            DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 255, 255, 0, 205)
                        ElseIf c >= 25 Then
                            DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 0, 155, 255, 205)
                        Else
                            DrawBlock(g2, mRect.X, mRect.Y + counter, mRect.Width, mRect.Height - counter, 235, 0, 0, 205)
                        End If
                        mRect.X = tx + 2
                        mRect.Y = ty + 15
                        mRect.Width = 5
                        mRect.Height = 16
                        DrawRectangle(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 205, 1)

                    Else
                        g2.SmoothingMode = SmoothingMode.None
                        Dim mRect As Rectangle
                        mRect.X = tx + 2
                        mRect.Y = ty + 15
                        mRect.Width = 5
                        mRect.Height = 16
                        DrawBlock(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 128)
                        mRect.X = tx + 2
                        mRect.Y = ty + 15
                        mRect.Width = 5
                        mRect.Height = 16
                        DrawRectangle(g2, mRect.X, mRect.Y, mRect.Width, mRect.Height, 0, 0, 0, 205, 1)

                    End If
                End If

            End If

            ' The caller's smoothing mode is restored before any further drawing, so the rest of
            ' its rendering is unaffected.
            g2.SmoothingMode = grsave


            ' Earlier products add a readiness gauge for the viewer's own non-HQ units, using the
            ' 75/50/25 colour bands.
            If game.Data.Product < 4 And game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso game.Data.UnitObj(nr).IsHQ = False Then
                pcn = game.HandyFunctionsObj.GetAverageRdn(nr)
                If pcn >= 75 Then
                    r = 0
                    gg = 255
                    b = 0
                ElseIf pcn >= 50 Then
                    r = 255
                    gg = 255
                    b = 0
                ElseIf pcn >= 25 Then
                    r = 0
                    gg = 170
                    b = 255
                Else
                    r = 255
                    gg = 0
                    b = 0
                End If

                If game.Data.RuleVar(847) = 1 Then
                    If game.EditObj.HideUnit <> 2 Then
                        DrawBlock(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150)
                        ' A vertical 17-pixel gauge on the right edge fills from the bottom.
                        ' Example: readiness 60 gives Int(10.2) = 10 filled pixels below 7 empty
                        ' ones. Historical display mode shrinks it to a small solid marker.
                        DrawBlock(g2, 32 + tx, ty + 10 + (17 - Int(17 * (pcn / 100))), 4, Int(17 * (pcn / 100)), r, gg, b, 190)
                        DrawRectangle(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150, 1)
                    Else
                        DrawBlock(g2, 32 + tx, ty + 10, 3, 7, r, gg, b, 255)
                        DrawRectangle(g2, 32 + tx, ty + 10, 3, 7, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' The horizontal variant runs 33 pixels along the bottom edge, scaled by the
                    ' readiness percentage.
                    DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
                    DrawBlock(g2, 2 + tx, ty + 28 + 6, Int(33 * (pcn / 100)), 2, r, gg, b, 255)
                End If
            End If
        End If
        ' The HideUnit mode changed by ForceHideUnitMode or rule 344 is put back, so other drawing
        ' code sees the caller's setting.
        game.EditObj.HideUnit = unithide
        ' Only the private bitmap is returned. When drawing to the caller's Graphics, the function
        ' ends without a Return and so yields Nothing.
        If IsNothing(toG) Then Return tmpbmp2
    End Function

End Class
