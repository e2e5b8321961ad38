' Draws one unit counter at one of three sizes chosen by useZoom (1 big, 0 normal, -1 small): a
' tinted base tile, the dominant troop symbol or historical badge, the national icon, the
' designation, the power figure, meters and outlines. DrawUnit_DC4 paints either onto a caller's
' Graphics at (tx, ty) or into the class bitmaps tmpbmp2b or tmpbmp2, which it returns. Layers are
' drawn in a fixed order, each over the last. Locals like r3, g4, b4, rc, textNear and
' symbolSprite are reused between layers, so each layer sets them before reading. Override
' parameters draw a preview counter without a unit.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Math

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' With toG set, no Return is ever reached, so the result is Nothing and the caller keeps
    ''' drawing on its own surface. Without toG the returned object is the class field tmpbmp2b
    ''' (zoom 1) or tmpbmp2 (zoom 0 and -1) itself, not a copy. Offsets inside the counter assume a
    ''' 76-pixel square at zoom 1 and a 38-pixel square at zoom 0. The small size uses a band about
    ''' 18 pixels wide.
    ''' </summary>
    Function DrawUnit_DC4(ByVal nr As Integer, ByVal useZoom As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal FullRecon As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal overruleSfType As Integer = -1, Optional ByVal hideRectangles As Boolean = False) As Bitmap
        Dim nn As Integer, k As Integer, sc As Integer
        Dim rc As Integer, p As Integer
        Dim regimeNr As Integer
        Dim peopleNr As Integer
        Dim previewPeople As Integer
        Dim highlightArea As Boolean
        Dim highlight As Boolean
        Dim highlightSpecial As Boolean
        Dim isPossible As Boolean
        Dim sandMode As Boolean
        Dim validArea As Boolean
        Dim textwidth As Integer
        Dim textNear As Integer
        Dim txtSize As SizeF
        Dim txt As String
        Dim txt2 As String
        Dim ma As Integer
        Dim r2 As Integer, g3 As Integer, b3 As Integer
        Dim r3 As Single, g4 As Single, b4 As Single
        Dim rrt1 As Single, rdt1 As Single, brt1 As Single
        Dim sfType As Integer
        Dim sfNr As Integer
        Dim symbolGroup As Integer
        Dim symbolWeight As Integer
        Dim symbolSprite As Integer
        Dim unitCenter As Integer
        Dim highlightSF As Integer
        Dim highestWeight As Integer
        Dim highlightSFtype As Integer
        Dim highlightSFpeople As Integer
        Dim designationSprite As Integer
        Dim previewSfType As Integer
        Dim hisID As Integer
        Dim subPartNr As Integer
        Dim SupplySpriteNr As Integer
        Dim ys As Integer
        Dim apMode As Integer
        Dim ts As Integer
        Dim mp As Integer
        Dim startPower As Integer
        Dim barHeight As Integer
        Dim barX As Integer
        Dim hqNr As Integer
        Dim maxColor As Integer
        ' resMinusHide.x carries the recon level that gates most later layers, and resMinusHide.y
        ' is only read when that level is exactly 2.
        Dim resMinusHide As Coordinate
        Dim moveTypeLogo As Coordinate
        ' A fresh Matrix is built for each mirrored draw and set on g2, and it is cleared again
        ' with ResetTransform.
        Dim matrix As System.Drawing.Drawing2D.Matrix
        Dim sandArea As SandAreaClass
        Dim sandSubFront As SandAreaClass

        ' sfCounter is a per-call tally, indexed first by symbol group and later by SF type. It
        ' always has at least 101 slots (0 to 100) and grows to SFTypeCounter when there are more
        ' types, so the clearing loop below, which runs to SFTypeCounter, stays inside the array.
        Dim sfCounter(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim sfCounter(100)
        Else
            ReDim sfCounter(game.Data.SFTypeCounter)
        End If

        ' With rule variable 344 at 0, the badge mode HideUnit = 2 is turned back into 1. The
        ' change is made on the shared EditObj, so it also holds for every later call and for
        ' other code that reads HideUnit.
        If game.Data.RuleVar(344) = 0 AndAlso game.EditObj.HideUnit = 2 Then
            game.EditObj.HideUnit = 1
        End If

        sandMode = False

        ' Sand mode needs rule variable 709 above 0 and a sand state with at least one area on the
        ' regime whose turn it is. The nested IsNothing checks guard each link of that chain.
        ' Entering sand mode forces hideRectangles, so the same-historical and under-HQ outlines
        ' near the end are suppressed whatever the caller passed.
        If game.Data.RuleVar(709) > 0 Then
            If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI.sandState) Then
                    If game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.sandAreaCounter > -1 Then
                        hideRectangles = True
                        sandMode = True
                    End If
                End If
            End If
        End If

        ' g2 is the Graphics every layer below draws through. With toG it paints straight onto the
        ' caller's surface at (tx, ty) without clearing, so the caller's background stays.
        ' Otherwise a Graphics is made on the class bitmap for the size and cleared to fully
        ' transparent, so no earlier counter shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            If useZoom = 1 Then
                g2 = Graphics.FromImage(tmpbmp2b)
            Else
                g2 = Graphics.FromImage(tmpbmp2)
            End If
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        'If the unit hisId or spriteId that we want to force is not -1, we don't take the recon
        If OverruleHis > -1 Or overruleSfType > -1 Or nr = -1 Then
            ' Previews and calls without a unit get level 0, so none of the recon-gated layers for
            ' a real unit run for them.
            resMinusHide.x = 0
        Else
            ' Own units, the setup round (Round below 1), games with fog of war off and FullRecon
            ' calls get full level 3 without a lookup. Only units of other regimes under fog go
            ' through GetReconMinusHide, which can return a lower level.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Not game.Data.FOWOn Or FullRecon = True Then
                resMinusHide.x = 3
            Else
                resMinusHide = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If
        End If

        ' Highlight state is worked out only for a real unit. highlight picks the lighter base
        ' tile. highlightArea, isPossible and highlightSpecial pick the outline drawn at the very
        ' end.
        If OverruleHis = -1 And overruleSfType = -1 And nr > -1 Then

            ' p is the unit whose colours frame the counter: an HQ uses itself and any other unit
            ' uses its HQ. A unit with HQ -1 gets no frame, because the frame layer checks p > -1.
            If game.Data.UnitObj(nr).IsHQ = True Then
                p = nr
            Else
                p = game.Data.UnitObj(nr).HQ
            End If

            highlight = False
            highlightSpecial = False

            ' TempUnitList is created empty on demand, so the CheckIfPresent calls below need no
            ' null check. TempPossibleUnitList gets no such default and is tested for Nothing each
            ' time it is used.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If

            ' During an attack order with a stored screenshot, every counter becomes special. A
            ' unit already in TempUnitList gets highlightArea, and only a unit not yet in it can
            ' become isPossible, so the two outlines never both apply.
            If game.EditObj.OrderType = Orders.Attack And IsNothing(game.FormRef.StoredScreeny) = False Then
                highlightSpecial = True

                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If

                If IsNothing(game.EditObj.TempPossibleUnitList) = False And highlightArea = False Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) = True Then
                        isPossible = True
                    End If
                End If

            End If

            ' Order types 12, 13, 14 and 15 mark counters special and flag units in TempUnitList,
            ' without any possible list. Order type 11 also consults the possible list, like the
            ' attack case.
            If game.EditObj.OrderType = 12 Then
                highlightSpecial = True

                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If
            End If

            ' Same rule as the attack case, but without the stored screenshot requirement.
            If game.EditObj.OrderType = 11 Then
                highlightSpecial = True

                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If

                If IsNothing(game.EditObj.TempPossibleUnitList) = False And highlightArea = False Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) = True Then
                        isPossible = True
                    End If
                End If

            End If

            If game.EditObj.OrderType = 13 Then
                highlightSpecial = True

                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If
            End If

            If game.EditObj.OrderType = 14 Then
                highlightSpecial = True

                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If
            End If

            If game.EditObj.OrderType = 15 Then
                highlightSpecial = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    highlight = False
                    highlightArea = True
                End If

            End If

            ' For order types 9 and 19, both the ordering unit and its target get the lighter
            ' tile. For types 3 and 33 only the ordering unit does. These checks only ever set
            ' highlight to True.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
                If game.EditObj.OrderTarget = nr Then highlight = True

            End If

            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
            End If

            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
                If game.EditObj.OrderTarget = nr Then highlight = True
            End If

            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
            End If

            ' forcehighlight lightens only the currently selected unit, so a caller can pass it
            ' for every counter and only that one changes.
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then highlight = True
            End If

            ' With the supply layer on, every unit whose HQ equals LayerSupplyHQ is lightened. An
            ' HQ is lightened only if its own HQ field matches that value.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then highlight = True
            End If

            ' k is the regime whose colours and pre-rendered counters are used. It is the unit's
            ' regime unless the unit's people, from GetUnitPeople, names another regime through
            ' RegCol. k is read again later for the HQ sprite, the national icon, the warning
            ' triangle and the power colours.
            regimeNr = game.Data.UnitObj(nr).Regime
            peopleNr = game.HandyFunctionsObj.GetUnitPeople(nr)

            k = regimeNr
            If game.Data.PeopleObj(peopleNr).RegCol > -1 Then k = game.Data.PeopleObj(peopleNr).RegCol

            ' The regime's pre-rendered counter bitmaps are built on first use, so the first unit
            ' drawn in a colour pays for building them.
            If IsNothing(game.Data.RegimeObj(k).TempCounterBig) Then game.Data.RegimeObj(k).DoTempCounterBig()
            If IsNothing(game.Data.RegimeObj(k).TempCounter) Then game.Data.RegimeObj(k).DoTempCounter()
            If IsNothing(game.Data.RegimeObj(k).TempCountersmall) Then game.Data.RegimeObj(k).DoTempCounterSmall()

            validArea = False
            ' validArea is True only when four things hold: sand mode is on, the unit has an
            ' AIGroup, the right side bar is in mode 4, and FindArea finds that group. sandState
            ' needs no check here because sandMode was only set after it was found.
            If sandMode And game.Data.UnitObj(nr).AIGroup > -1 Then
                If game.EditObj.rightSideBarMode = 4 Then
                    If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                        validArea = Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.FindArea(game.Data.UnitObj(nr).AIGroup))
                    End If
                End If
            End If

            ' A unit with Regime -1 gets the untinted default counter at the chosen size, with no
            ' colour work.
            If game.Data.UnitObj(nr).Regime = -1 Then
                If useZoom = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
                ElseIf useZoom = -1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty)
                End If
            ElseIf validArea Then

                sandArea = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.FindArea(game.Data.UnitObj(nr).AIGroup)

                ' The area colour (0-255 per channel) is turned into a 0-1 factor and passed as -1
                ' + factor, so DrawMod.Draw receives an offset between -1 and 0. Example: red 200
                ' gives 0.78125. Selected, it gives 0.98125, which is passed as about -0.019.
                r3 = sandArea.red / 256
                g4 = sandArea.green / 256
                b4 = sandArea.blue / 256

                'the selected sand area is drawn lighter
                If game.delegateAreaSelected = sandArea.id Then
                    r3 = r3 + 0.2
                    g4 = g4 + 0.2
                    b4 = b4 + 0.2
                End If

                ' Clamping keeps every offset passed below within -1 to 0, even when the selection
                ' boost pushes a channel past 1.
                If r3 > 1 Then r3 = 1
                If g4 > 1 Then g4 = 1
                If b4 > 1 Then b4 = 1
                If 0 > r3 Then r3 = 0
                If 0 > g4 Then g4 = 0
                If 0 > b4 Then b4 = 0

                If useZoom = 1 Then
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + r3, -1 + g4, -1 + b4, 1)
                ElseIf useZoom = 0 Then
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + r3, -1 + g4, -1 + b4, 1)
                ElseIf useZoom = -1 Then
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + r3, -1 + g4, -1 + b4, 1)
                End If
            Else

                ' r2, g3 and b3 add the historical unit's colour to the base colour, but only with
                ' rule 344 at 1. Otherwise they keep their default 0 and the base colour is used
                ' as it is.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    r2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    g3 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    b3 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' A people with its own colour (Red above -1) takes priority over the regime
                ' colour.
                If game.Data.PeopleObj(peopleNr).Red > -1 Then

                    If highlight = False Then
                        ' Example: people red 128 with historical red 0 gives 128 / 256 = 0.5,
                        ' which is drawn with offset -0.5.
                        r3 = ((game.Data.PeopleObj(peopleNr).Red + r2) / 256)
                        g4 = ((game.Data.PeopleObj(peopleNr).Green + g3) / 256)
                        b4 = ((game.Data.PeopleObj(peopleNr).Blue + b3) / 256)

                        If r3 > 1 Then r3 = 1
                        If g4 > 1 Then g4 = 1
                        If b4 > 1 Then b4 = 1
                        If 0 > r3 Then r3 = 0
                        If 0 > g4 Then g4 = 0
                        If 0 > b4 Then b4 = 0

                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        End If
                    Else
                        ' The highlighted tile adds 0.4 before clamping, so red 128 becomes 0.9
                        ' and is drawn with offset -0.1. Any channel of 154 or more reaches the
                        ' clamp at 1.
                        r3 = (0.4 + (game.Data.PeopleObj(peopleNr).Red + r2) / 256)
                        g4 = (0.4 + (game.Data.PeopleObj(peopleNr).Green + g3) / 256)
                        b4 = (0.4 + (game.Data.PeopleObj(peopleNr).Blue + b3) / 256)

                        If r3 > 1 Then r3 = 1
                        If g4 > 1 Then g4 = 1
                        If b4 > 1 Then b4 = 1
                        If 0 > r3 Then r3 = 0
                        If 0 > g4 Then g4 = 0
                        If 0 > b4 Then b4 = 0

                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        End If
                    End If
                ElseIf r2 <> 0 Or g3 <> 0 Or b3 <> 0 Then

                    If highlight = False Then
                        r3 = ((game.Data.RegimeObj(regimeNr).Red + r2) / 256)
                        g4 = ((game.Data.RegimeObj(regimeNr).Green + g3) / 256)
                        b4 = ((game.Data.RegimeObj(regimeNr).Blue + b3) / 256)

                        If r3 > 1 Then r3 = 1
                        If g4 > 1 Then g4 = 1
                        If b4 > 1 Then b4 = 1
                        If 0 > r3 Then r3 = 0
                        If 0 > g4 Then g4 = 0
                        If 0 > b4 Then b4 = 0

                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        End If
                    Else
                        ' Same 0.4 lift as the people case. Regime red 100 plus offset 20 gives
                        ' 120 / 256 + 0.4, about 0.87.
                        r3 = (0.4 + (game.Data.RegimeObj(regimeNr).Red + r2) / 256)
                        g4 = (0.4 + (game.Data.RegimeObj(regimeNr).Green + g3) / 256)
                        b4 = (0.4 + (game.Data.RegimeObj(regimeNr).Blue + b3) / 256)

                        If r3 > 1 Then r3 = 1
                        If g4 > 1 Then g4 = 1
                        If b4 > 1 Then b4 = 1
                        If 0 > r3 Then r3 = 0
                        If 0 > g4 Then g4 = 0
                        If 0 > b4 Then b4 = 0

                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, (-1 + r3), (-1 + g4), (-1 + b4), 1)
                        End If
                    End If
                Else
                    If highlight = False Then
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCounterBig, tx, ty)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCounter, tx, ty)
                        ElseIf useZoom = -1 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCountersmall, tx, ty)
                        End If
                    Else
                        ' The small size has no separate highlighted bitmap here, so a highlighted
                        ' small counter looks the same as a plain one.
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCounterBigHigh, tx, ty)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCounterHigh, tx, ty)
                        ElseIf useZoom = -1 Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(k).TempCountersmall, tx, ty)
                        End If
                    End If
                End If
            End If
        ElseIf OverruleRegime > -1 Then
            'replace the regime´s counter

            If useZoom = 1 Then
                ' Preview counters have no unit, so only OverruleRegime's counter is drawn, built
                ' on first use like the unit path. With OverruleRegime at -1 no base tile is drawn
                ' at all.
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
            End If

            If useZoom = 0 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If

            If useZoom = -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCountersmall, tx, ty)
            End If

        End If

        'the counter frame in the colours of the HQ
        If (OverruleHis = -1 And overruleSfType = -1) AndAlso useZoom > -1 Then
            ' The frame needs recon above 1 and a known regime. It is drawn only at zoom 1 and 0,
            ' so the small counter has none.
            If resMinusHide.x > 1 And regimeNr > -1 Then
                If p > -1 Then

                    ' The HQ's Red, Green and Blue are kept as 0-255 values here and divided by
                    ' 255 when passed, giving 0-1 factors.
                    r3 = game.Data.UnitObj(p).Red
                    g4 = game.Data.UnitObj(p).Green
                    b4 = game.Data.UnitObj(p).Blue

                    ' fact is the last argument of DrawSimplePart2ColouredNew. It is 0.8 for units
                    ' of the regime in turn, and frames of other regimes' units are drawn with 0.2
                    ' instead.
                    Dim fact As Single = 0.8
                    If game.Data.UnitObj(nr).Regime <> game.Data.Turn Then fact = 0.2

                    ' The DC4COUNTER sheet holds two frames side by side. At zoom 1 the HQ frame
                    ' is at x 76 and the ordinary frame at x 0; at zoom 0 they are at x 38 and 0.
                    ' Each is copied onto the counter square.
                    If useZoom = 1 Then
                        If game.Data.UnitObj(nr).IsHQ = True Then
                            DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(76, 0, 76, 76), New Rectangle(tx, ty, 76, 76), r3 / 255, g4 / 255, b4 / 255, fact)
                        Else
                            DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(0, 0, 76, 76), New Rectangle(tx, ty, 76, 76), r3 / 255, g4 / 255, b4 / 255, fact)
                        End If
                    ElseIf useZoom = 0 Then
                        If game.Data.UnitObj(nr).IsHQ = True Then
                            DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(38, 0, 38, 38), New Rectangle(tx, ty, 38, 38), r3 / 255, g4 / 255, b4 / 255, fact)
                        Else
                            DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(0, 0, 38, 38), New Rectangle(tx, ty, 38, 38), r3 / 255, g4 / 255, b4 / 255, fact)
                        End If
                    End If
                End If
            End If
        End If

        'draw big symbols

        If OverruleHis = -1 And overruleSfType = -1 Then

            ' highestWeight starts at -1 so that the first group seen wins even with weight 0. r3,
            ' g4 and b4 are reset to white and later serve as the colour of the dlm and FBM
            ' labels.
            highestWeight = -1
            r3 = 255
            g4 = 255
            b4 = 255

            If resMinusHide.x > 1 Then

                If game.Data.UnitObj(nr).IsHQ = False Then

                    ' First pass: adds symbolWeight times Qty per symbol group and keeps the group
                    ' with the largest running total. Example: 10 of a weight-1 group and 3 of a
                    ' weight-4 group give totals 10 and 12, so the second group wins. The test is
                    ' strictly greater, so on a tie the group that reached the total first stays.
                    For rc = 0 To game.Data.UnitObj(nr).SFCount
                        sfNr = game.Data.UnitObj(nr).SFList(rc)
                        sfType = game.Data.SFObj(sfNr).Type
                        sc = game.Data.SFObj(sfNr).Qty

                        'troops that are not of theater 1 are not counted at sea
                        If game.Data.UnitObj(nr).X > -1 Then
                            If sfType > -1 Then
                                ' On a hex whose landscape IsSea, an SF whose type's Theater is
                                ' not 1 is set to -1 and skipped for this pass. The hex lookup is
                                ' only made while the unit is on the map (X above -1).
                                If game.Data.SFTypeObj(sfType).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    sfType = -1
                                End If
                            End If
                        End If

                        If sfType > -1 Then
                            symbolGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            symbolWeight = game.Data.SFTypeObj(sfType).SymbolWeight

                            If symbolGroup > -1 Then
                                sfCounter(symbolGroup) = sfCounter(symbolGroup) + (symbolWeight * sc)

                                If sfCounter(symbolGroup) > highestWeight Then
                                    highestWeight = sfCounter(symbolGroup)
                                    highlightSF = symbolGroup
                                End If

                            End If
                        End If
                    Next

                    ' The second pass runs when a group was found, when the unit has a historical
                    ' while HideUnit is 2, or when rule 344 is 0. unitCenter keeps the winning
                    ' group, and highlightSF is reset so that it can now hold an SF type instead
                    ' of a group.
                    If highlightSF > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Or game.Data.RuleVar(344) = 0 Then
                        unitCenter = highlightSF
                        highlightSF = -1
                        highestWeight = 0
                        highlightSFtype = -1
                        highlightSFpeople = -1

                        'here we empty the array before continuing
                        For nn = 0 To game.Data.SFTypeCounter
                            sfCounter(nn) = 0
                        Next

                        ' Second pass: only SFs of the winning group count. Their weights are
                        ' summed per SF type, and the type with the largest total is kept, with
                        ' the people of the SF that last raised the maximum. That type and people
                        ' decide the symbol art.
                        For nn = 0 To game.Data.UnitObj(nr).SFCount

                            sfNr = game.Data.UnitObj(nr).SFList(nn)
                            sfType = game.Data.SFObj(sfNr).Type
                            peopleNr = game.Data.SFObj(sfNr).People
                            sc = game.Data.SFObj(sfNr).Qty

                            symbolGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            symbolWeight = game.Data.SFTypeObj(sfType).SymbolWeight

                            'takes all the units that have the same symbolGroup
                            If symbolGroup = unitCenter Then
                                ' sfCounter is reused here with SF types as indexes, which is why
                                ' it was zeroed up to SFTypeCounter first.
                                sfCounter(sfType) = sfCounter(sfType) + (symbolWeight * sc)

                                If sfCounter(sfType) > highestWeight Then
                                    highestWeight = sfCounter(sfType)
                                    highlightSF = sfType
                                    highlightSFtype = sfType
                                    highlightSFpeople = peopleNr
                                End If
                            End If
                        Next

                        ' symbolSprite and designationSprite start at -1, meaning nothing to draw.
                        If highlightSF > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then

                            symbolSprite = -1
                            designationSprite = -1

                            If highlightSF > -1 Then
                                ' The troop symbol comes from the winning type's SymbolSpriteID.
                                symbolSprite = game.Data.SFTypeObj(highlightSF).SymbolSpriteID
                            End If

                            ' In badge mode with rule 344 at 1, the historical art replaces the
                            ' troop symbol. SmallGfx, through SmallPicNr, is tried first.
                            ' Otherwise the NATO entry at Counter is used, but only if Counter is
                            ' between 1 and the upper bound of game.NATO.
                            If game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then

                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    symbolSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    symbolSprite = -1
                                End If

                                If symbolSprite = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                    symbolSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If

                                ' A designation is looked up only for a unit with a
                                ' HistoricalSubPart. DesignationSmall through SmallPicNr is
                                ' preferred over Designation through NATO, and each is used only
                                ' when it is above 0.
                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        designationSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                    ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        designationSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                    End If
                                End If

                            End If

                            regimeNr = game.Data.UnitObj(nr).Regime

                            ' Nothing in this block is drawn unless the unit has a regime, a
                            ' winning SF type and a symbolSprite above 0.
                            If regimeNr > -1 And highlightSF > -1 And symbolSprite > 0 Then

                                ' Mirrored regimes flip the symbol, except historical badges in
                                ' badge mode, which flip only the designation below.
                                ' Matrix.Translate prepends, so a point is shifted first and then
                                ' negated, giving x' = 2*tx + 76 - x, which maps tx + a to tx + 76
                                ' - a. Example: tx 100 and a 10 give 166. Without toG the shift is
                                ' -76, which reflects a counter whose left edge is at x 0.
                                If game.Data.RegimeObj(regimeNr).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then

                                    matrix = New System.Drawing.Drawing2D.Matrix

                                    matrix.Scale(-1, 1)
                                    If useZoom = 1 Then
                                        If IsNothing(toG) Then
                                            matrix.Translate(-76, 0)
                                        Else
                                            matrix.Translate(-(2 * tx + 76), 0)
                                        End If
                                    ElseIf useZoom = 0 Then
                                        If IsNothing(toG) Then
                                            matrix.Translate(-34, 0)
                                        Else
                                            matrix.Translate(-(2 * tx + 34), 0)
                                        End If
                                    ElseIf useZoom = -1 Then
                                        If IsNothing(toG) Then
                                            matrix.Translate(-18, 0)
                                        Else
                                            matrix.Translate(-(2 * tx + 18), 0)
                                        End If
                                    End If

                                    ' Setting g2.Transform flips everything drawn until the next
                                    ' ResetTransform, so the reset after the symbol is required.
                                    g2.Transform = matrix
                                End If

                                ' In symbol mode (HideUnit 1) the chosen type is drawn through
                                ' DrawWithArtCode, together with its type, people and nr. The
                                ' symbol band is 76 by 38 at zoom 1, 34 by 17 at zoom 0 and 18 by
                                ' 9 at zoom -1, placed 19, 11 or 2 pixels below the top.
                                If game.EditObj.HideUnit = 1 Then

                                    If useZoom = 1 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, 1), 76, 38, highlightSFtype, highlightSFpeople, 0 + tx, 19 + ty, -1, -1, nr)
                                    ElseIf useZoom = 0 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, 0), 34, 17, highlightSFtype, highlightSFpeople, 0 + tx, 11 + ty, -1, -1, nr)
                                    ElseIf useZoom = -1 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, -1), 18, 9, highlightSFtype, highlightSFpeople, 0 + tx, 2 + ty, -1, -1, nr)
                                    End If

                                    ' The empty branch means that with rule 711 at 1 and
                                    ' defLineModeHisID not -1 no move type logo is drawn. The dlm
                                    ' label below is drawn at the same height, ty + 40.
                                    If game.Data.RuleVar(711) = 1 And game.Data.UnitObj(nr).defLineModeHisID <> -1 Then

                                    ElseIf useZoom = 1 Then
                                        'draw the move type logo, but not when it duplicates the symbol in the middle
                                        moveTypeLogo = game.HandyFunctionsObj.GetMoveTypeLogo(nr, resMinusHide, True)

                                        ' moveTypeLogo.y is used as an SF index, with -1 meaning
                                        ' none. The extra logo needs that SF's own MoveType to be
                                        ' -1 and its type's MoveType to differ from the centre
                                        ' type's, so the same symbol is not shown twice.
                                        If moveTypeLogo.y > -1 Then
                                            If game.Data.SFObj(moveTypeLogo.y).MoveType = -1 Then
                                                If game.Data.SFTypeObj(highlightSF).MoveType <> game.Data.SFTypeObj(game.Data.SFObj(moveTypeLogo.y).Type).MoveType Then
                                                    ' symbolSprite is overwritten here. The later blocks that
                                                    ' read symbolSprite run only when HideUnit is 2, so they
                                                    ' never see this value.
                                                    symbolSprite = game.Data.SFTypeObj(game.Data.SFObj(moveTypeLogo.y).Type).SymbolSpriteID
                                                    ' The logo is drawn from the zoom 0 art at 34 by 17,
                                                    ' in the lower left of the big counter, still inside
                                                    ' any mirror transform.
                                                    DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, 0), 34, 17, game.Data.SFObj(moveTypeLogo.y).Type, game.Data.SFObj(moveTypeLogo.y).People, 2 + tx, 40 + ty, -1, -1, nr)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The reset leaves g2 unflipped for the labels and meters that
                                    ' follow.
                                    g2.ResetTransform()

                                End If

                                'ADD THE DLM & FBM DRAWING IF NECESSARY
                                If game.EditObj.HideUnit <> 2 Then

                                    ' Outside badge mode the label starts empty. dlm appears with
                                    ' rule 711 at 1 and defLineModeHisID not -1, and is written in
                                    ' capitals when that value is -2. FBM, for own units with
                                    ' FireBrigadeMode above 0 under rule 714, replaces dlm because
                                    ' it is assigned later.
                                    txt = ""
                                    textNear = 0

                                    If game.Data.RuleVar(711) = 1 AndAlso game.Data.UnitObj(nr).defLineModeHisID <> -1 Then
                                        If useZoom = 1 Then
                                            txt = "dlm"
                                            If game.Data.UnitObj(nr).defLineModeHisID = -2 Then
                                                txt = "DLM"
                                                textNear = 1 * 4
                                            End If
                                        Else
                                            txt = "dlm"
                                            If game.Data.UnitObj(nr).defLineModeHisID = -2 Then
                                                txt = "DLM"
                                                textNear = 1 * 2
                                            End If
                                        End If
                                    End If

                                    If game.Data.RuleVar(714) > 0 AndAlso game.Data.UnitObj(nr).FireBrigadeMode > 0 And game.Data.UnitObj(nr).Regime = game.Data.Turn Then
                                        If useZoom = 1 Then
                                            txt = "FBM"
                                            textNear = 1 * 4
                                        Else
                                            txt = "FBM"
                                            textNear = 1 * 2
                                        End If
                                    End If

                                    ' Mirrored counters place the label at the right (tx + 45 -
                                    ' textNear at zoom 1, tx + 10 at zoom 0) and others at the
                                    ' left. At zoom 0 the shift is scaled by 0.4, so textNear 2
                                    ' gives CInt(0.8) = 1. No label is drawn at zoom -1.
                                    If txt.Length > 0 Then

                                        If game.Data.RegimeObj(regimeNr).Mirror = True Then
                                            If useZoom = 1 Then
                                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont16, tx + 45 - textNear, ty + 40, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            ElseIf useZoom = 0 Then
                                                DrawMod.DrawTextColouredMarc(g2, txt, stdFont1, tx + 10 - CInt(textNear * 0.4), ty + 17, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            End If
                                        Else
                                            If useZoom = 1 Then
                                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont16, tx + 2, ty + 40, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            ElseIf useZoom = 0 Then
                                                DrawMod.DrawTextColouredMarc(g2, txt, stdFont1, tx, ty + 17, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            End If
                                        End If

                                    End If
                                End If

                                'shows just the historical badge if it exists
                                If game.EditObj.HideUnit = 2 Then
                                    ' Badge mode draws the historical art without flipping,
                                    ' slightly past the left edge: tx - 7 at zoom 1 and tx - 3 at
                                    ' zoom 0. A designation sprite follows at zoom 1 and 0 only.
                                    If useZoom = 1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 1), -(7) + tx, 0 * 19 + 13 + ty)

                                        If designationSprite > -1 Then

                                            ' Only the designation is mirrored, with the same
                                            ' reflection about the counter centre that the troop
                                            ' symbol uses.
                                            If game.Data.RegimeObj(regimeNr).Mirror = True Then
                                                matrix = New System.Drawing.Drawing2D.Matrix

                                                matrix.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    matrix.Translate(-76, 0)
                                                Else
                                                    matrix.Translate(-(2 * tx + 76), 0)
                                                End If

                                                g2.Transform = matrix
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designationSprite, 1), -7 + tx, 0 * 19 + 13 + ty)
                                                g2.ResetTransform()
                                            Else
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designationSprite, 1), -7 + tx, 0 * 19 + 13 + ty)
                                            End If

                                        End If

                                    ElseIf useZoom = 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 0), -(3) + tx, -(4) + 0 * 11 + ty)

                                        ' At zoom 0 the designation is left out while
                                        ' defLineModeHisID is above -1 or FireBrigadeMode is above
                                        ' 0.
                                        If designationSprite > -1 And (game.Data.UnitObj(nr).defLineModeHisID > -1 Or game.Data.UnitObj(nr).FireBrigadeMode > 0) = False Then

                                            If game.Data.RegimeObj(regimeNr).Mirror = True Then
                                                matrix = New System.Drawing.Drawing2D.Matrix

                                                matrix.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    matrix.Translate(-34, 0)
                                                Else
                                                    matrix.Translate(-(2 * tx + 34), 0)
                                                End If

                                                g2.Transform = matrix
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designationSprite, 0), -1 + tx, -(4) + 0 * 11 + ty)
                                                g2.ResetTransform()
                                            Else
                                                ' The unmirrored designation sits at tx + 3, while
                                                ' the mirrored one is drawn at tx - 1 before the
                                                ' flip.
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designationSprite, 0), 3 + tx, -4 + 0 * 11 + ty)
                                            End If

                                        End If

                                    ElseIf useZoom = -1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx - 2, ty - 6)
                                    End If

                                    ' This reset also covers paths where no mirrored designation
                                    ' was drawn, so g2 leaves badge drawing unflipped.
                                    g2.ResetTransform()

                                End If

                                'adds the mode of the historical units to the sides of the logo
                                If game.EditObj.HideUnit = 2 Then

                                    ' In badge mode the label also gets a dark block behind it
                                    ' (alpha 200) so it stays readable over the badge art.
                                    ' textNear differs from symbol mode: lowercase dlm at zoom 0
                                    ' uses -4, which moves a mirrored label 4 pixels right, to tx
                                    ' + 14.
                                    txt = ""
                                    textNear = 0

                                    If game.Data.RuleVar(711) = 1 AndAlso game.Data.UnitObj(nr).defLineModeHisID <> -1 Then
                                        If useZoom = 1 Then
                                            txt = "dlm"
                                            textNear = -1
                                            If game.Data.UnitObj(nr).defLineModeHisID = -2 Then
                                                txt = "DLM"
                                                textNear = 1 * 4
                                            End If
                                        Else
                                            txt = "dlm"
                                            textNear = -1 * 4
                                            If game.Data.UnitObj(nr).defLineModeHisID = -2 Then
                                                txt = "DLM"
                                                textNear = 1 * 0
                                            End If
                                        End If
                                    End If

                                    If game.Data.RuleVar(714) > 0 AndAlso game.Data.UnitObj(nr).FireBrigadeMode > 0 And game.Data.UnitObj(nr).Regime = game.Data.Turn Then
                                        If useZoom = 1 Then
                                            txt = "FBM"
                                            textNear = 1 * 4
                                        Else
                                            txt = "FBM"
                                            textNear = 1 * 0
                                        End If
                                    End If

                                    If txt.Length > 0 Then

                                        If game.Data.RegimeObj(regimeNr).Mirror = True Then
                                            If useZoom = 1 Then
                                                ' The block is 31 by 14 at zoom 1 and 20 by 12 at
                                                ' zoom 0, drawn just under the text origin. Its
                                                ' position follows the same left or right choice as
                                                ' the text.
                                                DrawMod.DrawBlock(g2, tx + 43, ty + 42, 31, 14, 0, 0, 0, 200)
                                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont16, tx + 45 - textNear, ty + 40, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            ElseIf useZoom = 0 Then
                                                DrawMod.DrawBlock(g2, tx + 15, ty + 17, 20, 12, 0, 0, 0, 200)
                                                DrawMod.DrawTextColouredMarc(g2, txt, stdFont1, tx + 10 - textNear, ty + 17, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            End If
                                        Else
                                            If useZoom = 1 Then
                                                DrawMod.DrawBlock(g2, tx + 3, ty + 42, 31, 14, 0, 0, 0, 200)
                                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont16, tx + 2, ty + 40, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            ElseIf useZoom = 0 Then
                                                DrawMod.DrawBlock(g2, tx + 2, ty + 17, 20, 12, 0, 0, 0, 200)
                                                DrawMod.DrawTextColouredMarc(g2, txt, stdFont1, tx, ty + 17, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                                            End If
                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If

                Else

                    'Show simple HQ without designation
                    highlightSF = -1
                    ' HQs skip both symbol passes. regimeNr is reread so an HQ without a regime
                    ' draws no art.
                    regimeNr = game.Data.UnitObj(nr).Regime
                    If regimeNr > -1 Then

                        ' The HQ sprite comes from colour regime k, not the unit's regime, and is
                        ' replaced by the historical's SmallGfx art or NATO counter art when
                        ' present. Counter is not checked against NATO's upper bound here.
                        symbolSprite = game.Data.RegimeObj(k).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then

                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                symbolSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                symbolSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If

                        End If

                        ' The HQ art is full size at zoom 1. At zoom 0 it is drawn from the small
                        ' (-1) set, offset 9 pixels right and down.
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 1), tx, ty)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), 1 * 9 + tx, ty + 9)
                        ElseIf useZoom = -1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx, ty)
                        End If
                    End If
                End If

            End If

        End If

        'this is an option were we want to show an overruled unit
        If OverruleHis > -1 And OverrulePower >= 0 Then

            ' An out-of-range OverruleHis ends the call at once. This returns Nothing even without
            ' toG, and the base tile may already have been drawn into g2.
            If OverruleHis > game.Data.HistoricalUnitCounter Then Exit Function

            ' Historical types below 5 are drawn as troop counters; types 5 and above go to the HQ
            ' branch.
            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then

                ' With an SF type given and HideUnit 1, the preview shows that type's symbol.
                If overruleSfType > -1 And game.EditObj.HideUnit = 1 Then

                    previewSfType = overruleSfType

                    symbolSprite = game.Data.SFTypeObj(previewSfType).SymbolSpriteID

                    ' The people is first taken from OverruleRegime and then replaced by the
                    ' historical's people, since OverruleHis is above -1 throughout this block.
                    previewPeople = game.Data.RegimeObj(OverruleRegime).People

                    If OverruleHis > -1 Then
                        previewPeople = game.Data.HistoricalUnitObj(OverruleHis).People
                    End If

                    regimeNr = OverruleRegime
                    ' Mirroring uses the same reflection formula and widths (76, 34, 18) as real
                    ' units.
                    If game.Data.RegimeObj(regimeNr).Mirror = True Then

                        matrix = New System.Drawing.Drawing2D.Matrix

                        matrix.Scale(-1, 1)
                        If useZoom = 1 Then
                            If IsNothing(toG) Then
                                matrix.Translate(-76, 0)
                            Else
                                matrix.Translate(-(2 * tx + 76), 0)
                            End If
                        End If

                        If useZoom = 0 Then
                            If IsNothing(toG) Then
                                matrix.Translate(-34, 0)
                            Else
                                matrix.Translate(-(2 * tx + 34), 0)
                            End If
                        End If

                        If useZoom = -1 Then
                            If IsNothing(toG) Then
                                matrix.Translate(-18, 0)
                            Else
                                matrix.Translate(-(2 * tx + 18), 0)
                            End If
                        End If

                        g2.Transform = matrix
                    End If

                    If useZoom = 1 Then
                        ' Sizes and offsets match the real-unit symbol draw, so a preview lines up
                        ' with the counter it stands for.
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, 1), 76, 38, previewSfType, previewPeople, 0 + tx, 19 + ty, -1, -1, nr)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, 0), 34, 17, previewSfType, previewPeople, 0 + tx, 11 + ty, -1, -1, nr)
                    ElseIf useZoom = -1 Then
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symbolSprite, -1), 18, 9, previewSfType, previewPeople, 0 + tx, 2 + ty, -1, -1, nr)
                    End If
                    g2.ResetTransform()
                Else

                    ' Otherwise the preview shows the historical badge, chosen as for real units:
                    ' SmallGfx first, then a NATO Counter within the array's bounds. Nothing is
                    ' drawn when neither exists.
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        symbolSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else
                        symbolSprite = -1
                    End If

                    If symbolSprite = -1 And game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 And game.Data.HistoricalUnitObj(OverruleHis).Counter <= game.NATO.GetUpperBound(0) Then
                        symbolSprite = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                    End If

                    If symbolSprite > -1 Then

                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 1), -(7) + tx, 0 * 19 + 13 + ty)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 0), -(3) + tx, -(4) + 0 * 11 + ty)
                        ElseIf useZoom = -1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx - 2, ty - 6)
                        End If
                    End If

                End If
            Else
                ' HQ-type previews show OverruleRegime's HQSpriteNr unless the historical has its
                ' own art. Nothing is drawn when there is no regime.
                highlightSF = -1
                regimeNr = OverruleRegime
                If regimeNr > -1 Then

                    symbolSprite = game.Data.RegimeObj(regimeNr).HQSpriteNr

                    If OverruleHis > -1 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                            symbolSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                        ElseIf game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 Then
                            symbolSprite = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                        End If
                    End If

                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, 1), tx, ty)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), 1 * 9 + tx, ty + 9)
                    ElseIf useZoom = -1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx, ty)
                    End If
                End If
            End If

        End If

        'Selects the nation symbol to paint it over the counter
        If useZoom >= 0 Then

            ' Previews draw OverruleRegime's icon only for historical types below 9; real units
            ' use colour regime k. Mirrored regimes put it on the right (tx + 56 at zoom 1, tx +
            ' 28 at zoom 0), otherwise it goes at the top left. Small counters get no icon.
            If OverruleHis > -1 Then
                If game.Data.HistoricalUnitObj(OverruleHis).Type < 9 Then
                    If game.Data.RegimeObj(OverruleRegime).Mirror = True Then
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), tx + 76 - 20, ty + 3)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), tx + 38 - 10, ty + 0)
                        End If
                    Else
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), tx + 2, ty + 3)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), tx + 0, ty + 0)
                        End If
                    End If
                End If
            Else
                If game.Data.RegimeObj(k).Mirror = True Then
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(k).NationalIconSprite, 1), tx + 76 - 20, ty + 3)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(k).NationalIconSprite, 0), tx + 38 - 10, ty + 0)
                    End If
                Else
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(k).NationalIconSprite, 1), tx + 2, ty + 3)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(k).NationalIconSprite, 0), tx + 0, ty + 0)
                    End If
                End If

            End If

        End If

        ' Only in Product 6, a unit whose txtLog has more than one character gets a warning
        ' triangle, 16 pixels below the national icon at zoom 1 and 8 pixels below at zoom 0. A
        ' null txtLog is first set to an empty string, so Length can be read.
        If game.Data.Product = 6 And nr > -1 And OverruleHis = -1 Then

            'MessageLog
            If IsNothing(game.Data.UnitObj(nr).txtLog) Then game.Data.UnitObj(nr).txtLog = ""
            If game.Data.UnitObj(nr).txtLog.Length > 1 Then

                If game.Data.RegimeObj(k).Mirror = True Then
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 0), tx + 76 - 20, ty + 3 + 16)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, -1), tx + 38 - 10, ty + 0 + 8)
                    End If
                Else
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 0), tx + 2, ty + 3 + 16)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, -1), tx + 0, ty + 0 + 8)
                    End If
                End If

            End If

        End If

        ' textNear is given a start value before the designation layer. For previews, regimeNr is
        ' switched to OverruleRegime so the text colours come from that regime.
        textNear = 16

        If OverruleRegime > -1 Then regimeNr = OverruleRegime

        'Draw the hist unit designation (brigade, division, etc) on the counter
        If ((resMinusHide.x > 1 Or (OverruleHis > -1 And OverrulePower >= 0)) = True) And regimeNr > -1 And useZoom >= 0 Then

            If OverruleHis > -1 Then
                hisID = OverruleHis
            Else
                hisID = game.Data.UnitObj(nr).Historical
            End If

            ' Red2, Green2 and Blue2 are the regime's text colour, used for the designation, the
            ' sub-part marks and the question mark.
            r3 = game.Data.RegimeObj(regimeNr).Red2
            g4 = game.Data.RegimeObj(regimeNr).Green2
            b4 = game.Data.RegimeObj(regimeNr).Blue2

            ' Only units or previews with a historical get a designation. CounterString is shown
            ' with its first letter upper-cased.
            If hisID > -1 And rc <> -9999 Then

                txt = game.Data.HistoricalUnitObj(hisID).CounterString
                txt = UCase(Left(txt, 1)) & Mid(txt, 2)

                ' A designation that is a plain number gets an ordinal suffix. Str puts a leading
                ' space before a positive number, so both sides are trimmed before comparing.
                ' Example: "5" becomes " 5" and matches, while "5A" also gives " 5" but does not
                ' match, so it is drawn as plain text.
                txt2 = Str(Val(txt))
                ma = 0
                If Trim(txt) = Trim(txt2) Then
                    txt = Trim(txt)
                    textwidth = CInt(Val(txt))

                    txt2 = ""
                    ' (n + 10) Mod 10 is the last digit and (n + 100) Mod 100 the last two, so 1,
                    ' 21 and 101 get st, while 11, 111 and 112 get th. Example: 112 has last digit
                    ' 2 but last two 12, so th.
                    If (textwidth + 10) Mod 10 = 1 And (textwidth + 100) Mod 100 <> 11 Then
                        txt2 = txt2 + "st"
                    ElseIf (textwidth + 10) Mod 10 = 2 And (textwidth + 100) Mod 100 <> 12 Then
                        txt2 = txt2 + "nd"
                    ElseIf (textwidth + 10) Mod 10 = 3 And (textwidth + 100) Mod 100 <> 13 Then
                        txt2 = txt2 + "rd"
                    Else
                        txt2 = txt2 + "th"
                    End If


                    If useZoom = 1 Then

                        ' The suffix is measured before the number on purpose: txtSize must still
                        ' hold the number's width when the suffix is placed below.
                        txtSize = g2.MeasureString(txt2, stdFont2)
                        textwidth = txtSize.Width

                        txtSize = g2.MeasureString(txt, stdFont1)
                        textwidth = textwidth + txtSize.Width

                        ' The number and suffix are centred together in 76 pixels, plus 3.
                        ' Example: a total width of 30 gives CInt(23) + 3 = 26.
                        textNear = CInt((76 - textwidth) / 2) + 3

                        ' Small marks left of the text show HistoricalSubPart + 1 as one to four
                        ' stacked squares. Each is a black 4 by 4 (or 4 by 3) block with a 3 by 3
                        ' (or 3 by 2) block in the text colour over it. They appear only for real
                        ' units outside badge mode, with rule 711 above 0, when the historical has
                        ' a second sub part.
                        If OverruleHis = -1 And game.EditObj.HideUnit <> 2 AndAlso OverruleHis = -1 And game.Data.RuleVar(711) > 0 And game.Data.UnitObj(nr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SubParts(1) > -1 Then

                            subPartNr = game.Data.UnitObj(nr).HistoricalSubPart + 1
                            ' Anti-aliasing is switched on here and stays on for the rest of g2's
                            ' drawing.
                            g2.SmoothingMode = SmoothingMode.AntiAlias
                            If subPartNr = 1 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 2 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 6, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 6, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 3 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 13, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 13, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 4 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 8, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 8, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 14, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 14, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)
                            End If

                        End If

                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt), stdFont1, tx + textNear, ty + 3 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                        ' The suffix starts where the number ends, pulled back 2 pixels.
                        textNear = (textNear + (txtSize.Width - 2))
                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt2), stdFont2, tx + textNear, ty + 3 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                    ElseIf useZoom = 0 Then

                        ' Zoom 0 works the same way within 38 pixels, uses stdFont1b for the
                        ' number, centres plus 1 and draws no sub-part marks.
                        txtSize = g2.MeasureString(txt2, stdFont2)
                        textwidth = txtSize.Width

                        txtSize = g2.MeasureString(txt, stdFont1b)
                        textwidth = textwidth + txtSize.Width

                        textNear = CInt((38 - textwidth) / 2) + 1

                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt), stdFont1b, tx + textNear, ty - 0 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                        textNear = (textNear + txtSize.Width)
                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt2), stdFont2, tx + textNear, ty - 0 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                    End If


                Else
                    ' Non-numeric designations at zoom 1 are shortened to fit 40 pixels (76 minus
                    ' 36). They are cut first to 6 characters and, if still too wide, to 4. A text
                    ' shorter than 4 characters is never cut.
                    If useZoom = 1 Then

                        txtSize = g2.MeasureString(txt, stdFont1)
                        textwidth = txtSize.Width


                        If (textwidth > (76 - 36)) And (txt.Length >= 6) Then
                            txt = Left(txt, 6)
                            txtSize = g2.MeasureString(txt, stdFont1)
                            textwidth = txtSize.Width

                        End If

                        If (textwidth > (76 - 36)) And (txt.Length >= 4) Then
                            txt = Left(txt, 4)
                            txtSize = g2.MeasureString(txt, stdFont1)
                            textwidth = txtSize.Width
                        End If

                        ' Centred in 76 plus 1. The sub-part marks repeat the numeric case and sit
                        ' 3 pixels left of where the text starts.
                        textNear = CInt((76 - textwidth) / 2) + 1

                        If OverruleHis = -1 And game.EditObj.HideUnit <> 2 AndAlso OverruleHis = -1 And game.Data.RuleVar(711) > 0 And game.Data.UnitObj(nr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SubParts(1) > -1 Then

                            subPartNr = game.Data.UnitObj(nr).HistoricalSubPart + 1
                            g2.SmoothingMode = SmoothingMode.AntiAlias
                            If subPartNr = 1 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 2 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 6, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 6, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 3 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 9, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 13, 4, 4, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 13, 3, 3, CInt(r3), CInt(g4), CInt(b4), 255)
                            ElseIf subPartNr = 4 Then
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 5, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 8, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 8, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 11, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)

                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 14, 4, 3, 0, 0, 0, 255)
                                DrawMod.DrawBlock(g2, tx + textNear - 3, ty + 14, 3, 2, CInt(r3), CInt(g4), CInt(b4), 255)
                            End If
                        End If

                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt), stdFont1, tx + textNear, ty + 3 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                    ElseIf useZoom = 0 Then

                        ' At zoom 0 characters are dropped from the end one at a time until the
                        ' text fits 28 pixels in stdFont2. It is then centred in 38, minus 1.
                        txtSize = g2.MeasureString(txt, stdFont2)

                        While txtSize.Width > 28
                            txt = Left(txt, (txt.Length - 1))
                            txtSize = g2.MeasureString(txt, stdFont2)
                        End While

                        textwidth = txtSize.Width

                        textNear = CInt((38 - textwidth) / 2) - 1

                        DrawMod.DrawTextColouredMarcCounter(g2, Trim(txt), stdFont2, tx + textNear, ty - 0 + ma, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                    End If
                End If

            End If

        ElseIf useZoom >= 0 Then
            ' The unit is not known well enough: a question mark in the regime's text colour,
            ' alpha 205, is centred on the counter and the call ends. No power, meters or outlines
            ' are drawn.
            r3 = game.Data.RegimeObj(regimeNr).Red2
            g4 = game.Data.RegimeObj(regimeNr).Green2
            b4 = game.Data.RegimeObj(regimeNr).Blue2

            'draw a question mark over the counter
            If useZoom = 1 Then
                txtSize = g2.MeasureString("?", game.MarcFont2)
                ' CInt(38 - width / 2) centres the mark on the 76-pixel counter. At zoom 0 the
                ' centre is 19.
                textNear = CInt(38 - txtSize.Width / 2)
                DrawMod.DrawTextColouredMarc(g2, "?", game.MarcFont2, tx + textNear, ty + 22, Color.FromArgb(205, CInt(r3), CInt(g4), CInt(b4)), False)
            ElseIf useZoom = 0 Then
                txtSize = g2.MeasureString("?", game.MarcFont4)
                textNear = CInt(19 - txtSize.Width / 2)
                DrawMod.DrawTextColouredMarc(g2, "?", game.MarcFont4, tx + textNear, ty + 11, Color.FromArgb(205, CInt(r3), CInt(g4), CInt(b4)), False)
            End If

            ' Without toG the bitmap is returned here, so the letter below is drawn only onto a
            ' caller's Graphics.
            If IsNothing(toG) Then
                If useZoom = 1 Then Return tmpbmp2b
                Return tmpbmp2
            End If

            If game.Data.SubProduct = 1 And nr > -1 Then
                txt = ""

                If game.Data.UnitObj(nr).Spotted Then
                    txt = "S"
                End If

                If game.Data.UnitObj(nr).Identified Then
                    txt = "I"
                End If

                If useZoom = 1 And txt.Length > 0 Then

                    If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                        DrawMod.DrawBlock(g2, tx + 2, ty + 2, 10, 10, 0, 0, 0, 172)
                        txtSize = g2.MeasureString(txt, game.MarcFont5)
                        textNear = CInt(-5 + (10 - txtSize.Width / 2))
                        DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont5, tx + 2 + textNear, ty + 2, Color.White, False)
                    Else
                        DrawMod.DrawBlock(g2, tx + 64, ty + 2, 10, 10, 0, 0, 0, 172)
                        txtSize = g2.MeasureString(txt, game.MarcFont5)
                        textNear = CInt(-5 + (10 - txtSize.Width / 2))
                        DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont5, tx + 64 + textNear, ty + 2, Color.White, False)
                    End If

                End If

            End If

            Exit Function
        End If

        ' OverrulePower -1 means the figure is computed. The colour comes from regime k either
        ' way.
        If OverrulePower = -1 Then

            regimeNr = game.Data.UnitObj(nr).Regime

            r3 = game.Data.RegimeObj(k).Red2
            g4 = game.Data.RegimeObj(k).Green2
            b4 = game.Data.RegimeObj(k).Blue2

            ' At recon level 2, resMinusHide.y from GetReconMinusHide is passed to GetPower. At
            ' any other level -1 is passed together with FullRecon. Rule 847 at 1 only changes the
            ' last argument.
            If resMinusHide.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    rc = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, resMinusHide.y, False, True)
                Else
                    rc = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, resMinusHide.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    rc = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    rc = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If

            End If

        ElseIf OverrulePower >= 0 Then
            'Overrulepower is mainly used on editor to show the true Power
            rc = OverrulePower

            r3 = game.Data.RegimeObj(k).Red2
            g4 = game.Data.RegimeObj(k).Green2
            b4 = game.Data.RegimeObj(k).Blue2
        End If

        ' Power is shown in steps of 5, at least 1 for any positive value and at most 99.
        ' Examples: 3 becomes 5 and then 1; 62 gives 12.4 and then 12; 600 gives 120 and then 99.
        ' A quotient of a whole number by 5 never ends in .5, so CInt's round-half-to-even never
        ' comes into play.
        If rc >= 0 Then

            If rc > 0 And rc < 5 Then rc = 5
            rc = CInt(rc / 5)
            If rc > 99 Then rc = 99

            If OverrulePower >= 0 Then

                ' Preview figures are centred on fixed points: at zoom 1 on 9 + 30, so a width of
                ' 20 gives 29. At zoom 0 the centre is 18, and at zoom -1 it is 12 minus 2.
                If useZoom = 1 Then textNear = 9
                If useZoom = 0 Then textNear = 18
                If useZoom = -1 Then textNear = 12

                'Draw the unit´s power over the counter
                If useZoom = 1 Then
                    txtSize = g2.MeasureString(Trim(Str(rc)), game.MarcFont16)
                    textNear = CInt(textNear + (30 - txtSize.Width / 2))
                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), game.MarcFont16, tx + textNear, ty + 56, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                ElseIf useZoom = 0 Then
                    txtSize = g2.MeasureString(Trim(Str(rc)), stdFont1)
                    textNear = CInt(textNear - (txtSize.Width / 2))
                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), stdFont1, tx + textNear, ty + 26, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                ElseIf useZoom = -1 And game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    txtSize = g2.MeasureString(Trim(Str(rc)), game.MarcFont15)
                    textNear = CInt(textNear - ((txtSize.Width / 2) + 2))
                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), game.MarcFont15, tx + textNear, ty + 9, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), True)
                End If

            ElseIf OverrulePower <> -9999 Then

                'the transport counter is drawn if the unit belongs to the regime in turn
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 1 Then
                    txt = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                    txtSize = g2.MeasureString(txt, game.MarcFont3)
                    textNear = CInt(10 + (30 - (txtSize.Width / 2)))

                    DrawMod.DrawBlock(g2, tx + textNear - 2, ty + 29, CInt(txtSize.Width + 4), CInt(txtSize.Height - 4), game.Data.RegimeObj(regimeNr).Red, game.Data.RegimeObj(regimeNr).Green, game.Data.RegimeObj(regimeNr).Blue, 100)
                    DrawMod.DrawRectangle(g2, tx + textNear - 2, ty + 29, CInt(txtSize.Width + 4), CInt(txtSize.Height - 4), game.Data.RegimeObj(regimeNr).Red, game.Data.RegimeObj(regimeNr).Green, game.Data.RegimeObj(regimeNr).Blue, 255, 1)

                    DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont3, tx + textNear, ty + 28, Color.White, False)

                ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 0 Then
                    txt = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                    txtSize = g2.MeasureString(txt, game.MarcFont4)
                    textNear = CInt(3 + (16 - (txtSize.Width / 2)))

                    DrawMod.DrawBlock(g2, tx + textNear - 2, ty + 12, CInt(txtSize.Width + 2), CInt(txtSize.Height - 6), game.Data.RegimeObj(regimeNr).Red, game.Data.RegimeObj(regimeNr).Green, game.Data.RegimeObj(regimeNr).Blue, 100)
                    DrawMod.DrawRectangle(g2, tx + textNear - 2, ty + 12, CInt(txtSize.Width + 2), CInt(txtSize.Height - 6), game.Data.RegimeObj(regimeNr).Red, game.Data.RegimeObj(regimeNr).Green, game.Data.RegimeObj(regimeNr).Blue, 255, 1)

                    DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont4, tx + textNear, ty + 10, Color.White, False)
                End If

                'show short text for units that have an automatic route
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 1 Then
                    DrawMod.DrawBlock(g2, tx + 32, ty + 57, 30, 17, 255, 255, 255, 100)

                    txt = "AU"
                    txtSize = g2.MeasureString(txt, game.MarcFont4)
                    textNear = CInt(18 + (30 - (txtSize.Width / 2)))

                    DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont4, tx + textNear, ty + 56, Color.White, False)

                ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 0 Then
                    DrawMod.DrawBlock(g2, tx + 1 * 12, ty + 1 * 28, 15, 8, 255, 255, 255, 100)
                    txt = "AU"
                    txtSize = g2.MeasureString(txt, game.marcFont18)
                    textNear = CInt(3 + (16 - (txtSize.Width / 2)))

                    DrawMod.DrawTextColouredMarc(g2, txt, game.marcFont18, tx + textNear, ty + 26, Color.White, False)

                ElseIf useZoom = 1 Then
                    'draw power of the unit
                    txtSize = g2.MeasureString(Trim(Str(rc)), game.MarcFont16)
                    ' The power is centred on 17 + 30 = 47 pixels, so a width of 14 gives 40. At
                    ' zoom -1 HQs show no figure.
                    textNear = CInt(17 + (30 - txtSize.Width / 2))
                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), game.MarcFont16, tx + textNear, ty + 56, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                ElseIf useZoom = 0 Then
                    txtSize = g2.MeasureString(Trim(Str(rc)), stdFont1)
                    textNear = CInt(18 - (txtSize.Width / 2))
                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), stdFont1, tx + textNear, ty + 27, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), False)
                ElseIf useZoom = -1 And game.Data.UnitObj(nr).IsHQ = False Then

                    txtSize = g2.MeasureString(Trim(Str(rc)), game.MarcFont15)
                    textNear = CInt(9 - txtSize.Width / 2 + 2)

                    DrawMod.DrawTextColouredMarc(g2, Trim(Str(rc)), game.MarcFont15, tx + textNear, ty + 9, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), True)

                End If

            End If
        End If

        ' Preview calls end here, after the power, because every layer below reads UnitObj(nr).
        If OverruleHis > -1 Or overruleSfType > -1 Then
            If IsNothing(toG) Then
                If useZoom = 1 Then Return tmpbmp2b Else Return tmpbmp2
            End If
        Else
            If useZoom >= 0 Then

                'SHOW SUPPLY COUNTERS
                If (resMinusHide.x >= 3 And game.Data.SubProduct < 1) Or game.Data.UnitObj(nr).Regime = game.Data.Turn Then
                    If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then

                        SupplySpriteNr = 0

                        If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                            ' The level is received supply and fuel over requested, as a
                            ' percentage. Example: 30 of 40 gives 75 and sprite 1, 45 gives sprite
                            ' 3, 10 gives 4, and 0 gives 5.
                            rc = CInt(Int((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100 / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested)))
                            If rc >= 75 Then
                                SupplySpriteNr = 1
                            ElseIf rc >= 50 Then
                                SupplySpriteNr = 2
                            ElseIf rc >= 25 Then
                                SupplySpriteNr = 3
                            ElseIf rc > 0 Then
                                SupplySpriteNr = 4
                            Else
                                SupplySpriteNr = 5
                            End If

                        ElseIf game.Data.UnitObj(nr).HQ = -1 Or (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0) Then
                            SupplySpriteNr = 1

                        Else
                            SupplySpriteNr = 5
                        End If

                        ' Each icon is drawn twice from the same row of the sheet. First the level
                        ' cell at 153 + sprite * 17 is drawn, tinted with the k regime's text
                        ' colour; then the untinted cell at 153 is drawn on top. At zoom 0 cells
                        ' are 8 pixels wide, starting at x 76. Mirrored regimes place it top left,
                        ' others top right.
                        If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                            If useZoom = 1 Then
                                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + (SupplySpriteNr * 17), 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17), r3 / 255, g4 / 255, b4 / 255, 1)
                                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17))
                            ElseIf useZoom = 0 Then
                                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + (SupplySpriteNr * 8), 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8), r3 / 255, g4 / 255, b4 / 255, 1)
                                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8))
                            End If
                        Else
                            If useZoom = 1 Then
                                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + (SupplySpriteNr * 17), 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17), r3 / 255, g4 / 255, b4 / 255, 1)
                                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17))
                            ElseIf useZoom = 0 Then
                                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + (SupplySpriteNr * 8), 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8), r3 / 255, g4 / 255, b4 / 255, 1)
                                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8))
                            End If
                        End If

                    End If
                Else
                    ' When the icon's visibility test fails, SubProduct 1 units get the spotted or
                    ' identified letter in the same corner instead.
                    If game.Data.SubProduct = 1 And nr > -1 Then

                        txt = ""
                        If game.Data.UnitObj(nr).Spotted Then
                            txt = "S"
                        End If
                        If game.Data.UnitObj(nr).Identified Then
                            txt = "I"
                        End If

                        If useZoom = 1 And txt.Length > 0 Then

                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                                DrawMod.DrawBlock(g2, tx + 2, ty + 2, 10, 10, 0, 0, 0, 172)
                                txtSize = g2.MeasureString(txt, game.MarcFont5)
                                textNear = CInt(-5 + (10 - txtSize.Width / 2))
                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont5, tx + 2 + textNear, ty + 2, Color.White, False)
                            Else
                                DrawMod.DrawBlock(g2, tx + 64, ty + 2, 10, 10, 0, 0, 0, 172)
                                txtSize = g2.MeasureString(txt, game.MarcFont5)
                                textNear = CInt(-5 + (10 - txtSize.Width / 2))
                                DrawMod.DrawTextColouredMarc(g2, txt, game.MarcFont5, tx + 64 + textNear, ty + 2, Color.White, False)
                            End If

                        End If
                    End If
                End If
            End If

            'fuel meter
            If useZoom >= 0 AndAlso resMinusHide.x >= 3 AndAlso game.HandyFunctionsObj.DoesUnitUseFuel(nr) Then
                ' The fuel meter uses 100 plus the average offensive modifier from
                ' GetAverageOffensiveMod_SupplyOnly. A modifier of -30 gives 70 and sprite 3; 0 or
                ' more gives sprite 1; below -75 gives sprite 5. It uses row 0 of the sheet,
                ' bottom left.
                rc = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, False, True, -1, False)
                SupplySpriteNr = 0

                If rc >= 100 Then
                    SupplySpriteNr = 1
                ElseIf rc >= 75 Then
                    SupplySpriteNr = 2
                ElseIf rc >= 50 Then
                    SupplySpriteNr = 3
                ElseIf rc >= 25 Then
                    SupplySpriteNr = 4
                Else
                    SupplySpriteNr = 5
                End If

                If useZoom = 1 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + (SupplySpriteNr * 17), 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17), r3 / 255, g4 / 255, b4 / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17))
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + (SupplySpriteNr * 8), 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8), r3 / 255, g4 / 255, b4 / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8))
                End If
            End If

            'supply meter
            If useZoom >= 0 AndAlso resMinusHide.x >= 3 AndAlso game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                ' The supply meter uses the same banding with the two flags swapped. It is drawn
                ' only for units that use supply, from row 17 at the bottom right.
                rc = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, True, False, -1, False)

                SupplySpriteNr = 0

                If rc >= 100 Then
                    SupplySpriteNr = 1
                ElseIf rc >= 75 Then
                    SupplySpriteNr = 2
                ElseIf rc >= 50 Then
                    SupplySpriteNr = 3
                ElseIf rc >= 25 Then
                    SupplySpriteNr = 4
                Else
                    SupplySpriteNr = 5
                End If

                If useZoom = 1 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + (SupplySpriteNr * 17), 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17), r3 / 255, g4 / 255, b4 / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17))
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + (SupplySpriteNr * 8), 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8), r3 / 255, g4 / 255, b4 / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8))
                End If

            End If

            'Draw the action points and the move mode of the unit
            If useZoom >= 0 AndAlso useZoom = 1 AndAlso resMinusHide.x >= 3 Then

                ' The AP box is drawn only at zoom 1 with recon 3 or more.
                ys = game.HandyFunctionsObj.GetLowestAp(nr, False)

                apMode = 0
                ' moveMode 0 gives white digits on cell 0 and moveMode 1 gives black digits on
                ' cell 2 of row 51. Any other moveMode keeps cell 0 and the k regime's text colour
                ' still held in r3, g4 and b4. DidAttack and DidMove lead to the same cell in both
                ' modes.
                If game.Data.UnitObj(nr).moveMode = 0 Then
                    r3 = 255
                    g4 = 255
                    b4 = 255

                    If game.Data.UnitObj(nr).DidAttack Or game.Data.UnitObj(nr).DidMove Then
                        apMode = 0
                    Else
                        apMode = 0
                    End If
                ElseIf game.Data.UnitObj(nr).moveMode = 1 Then
                    r3 = 0
                    g4 = 0
                    b4 = 0

                    If game.Data.UnitObj(nr).DidAttack Or game.Data.UnitObj(nr).DidMove Then
                        apMode = 2
                    Else
                        apMode = 2
                    End If
                End If

                ' The lowest AP is shown as one digit in tens, capped at 9. CInt rounds half to
                ' even: 47 gives 5, 45 gives 4, 35 gives 4 and 120 gives 9.
                ys = CInt(ys / 10)
                If ys > 9 Then ys = 9

                ' The box sits just right of the fuel meter, at tx + 21. The digit is centred on
                ' its middle, 8 pixels in.
                rc = 17 + tx + 4

                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + (apMode * 17), 51, 17, 17), New Rectangle(rc, ty + 58, 17, 17))

                txtSize = g2.MeasureString(Trim(Str(ys)), game.MarcFont7)
                textNear = rc + 8 - CInt(txtSize.Width / 2)
                DrawMod.DrawTextColouredNicely(g2, Trim(Str(ys)), game.MarcFont7, textNear, ty + 58, Color.FromArgb(255, CInt(r3), CInt(g4), CInt(b4)), 8)
            End If

            'readiness bar
            If useZoom >= 0 AndAlso (game.Data.Turn = game.Data.UnitObj(nr).Regime Or Not game.Data.FOWOn) AndAlso Not game.Data.UnitObj(nr).IsHQ Then

                ' The readiness bar appears for own units, or for every unit with fog of war off,
                ' and never for HQs.
                rc = game.HandyFunctionsObj.GetAverageRdn(nr)
                ts = game.HandyFunctionsObj.GetBreakPercent(nr)
                mp = game.HandyFunctionsObj.GetPowerPtsAbsolute(nr, True, True)
                startPower = game.HandyFunctionsObj.GetStartPower(nr)

                barHeight = CInt(startPower * (ts / 100))

                ' Colour by readiness: 75 and up green, 50 and up yellow, 25 and up light blue,
                ' else red.
                If rc >= 75 Then
                    r3 = 0
                    g4 = 255
                    b4 = 0
                ElseIf rc >= 50 Then
                    r3 = 255
                    g4 = 255
                    b4 = 0
                ElseIf rc >= 25 Then
                    r3 = 0
                    g4 = 170
                    b4 = 255
                Else
                    r3 = 255
                    g4 = 0
                    b4 = 0
                End If

                ' The gradient's dark end is each channel minus 85, floored at 0, so yellow gives
                ' (170, 170, 0).
                rrt1 = Max(0.0F, r3 - 85)
                rdt1 = Max(0.0F, g4 - 85)
                brt1 = Max(0.0F, b4 - 85)

                ' The bar sits on the right at x 64 (31 at zoom 0), or on the left at 8 (3) for
                ' mirrored regimes, away from the HQ badge side.
                barX = 64
                If useZoom = 0 Then barX = 31
                If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                    barX = 8
                    If useZoom = 0 Then barX = 3
                End If

                ' Bar length is mp over startPower in 22 pixels (15 at zoom 0), capped, and full
                ' when startPower is 0. Example: mp 50 of 100 gives 11, a gradient from ty + 42
                ' that is 12 high, and a dark block of 11 above it shading the empty part.
                If useZoom = 1 Then
                    If startPower > 0 Then
                        barHeight = CInt(22 * mp / startPower)
                    Else
                        barHeight = 22
                    End If
                    If barHeight > 22 Then barHeight = 22
                    DrawMod.DrawBlockGradient2(g2, barX + tx, ty + 31 + (22 - barHeight), 4, 23 - (22 - barHeight), Color.FromArgb(200, CInt(r3), CInt(g4), CInt(b4)), Color.FromArgb(200, CInt(rrt1), CInt(rdt1), CInt(brt1)))
                    If barHeight < 21 Then
                        DrawMod.DrawBlock(g2, barX - 1 + tx, ty + 30, 6, 22 - barHeight, 0, 0, 0, 120)
                    End If
                    DrawMod.DrawRectangle(g2, barX - 1 + tx, ty + 30, 6, 24, 0, 0, 0, 180, 1)
                ElseIf useZoom = 0 Then
                    If startPower > 0 Then
                        barHeight = CInt(15 * mp / startPower)
                    Else
                        barHeight = 15
                    End If
                    If barHeight > 15 Then barHeight = 15
                    DrawMod.DrawBlockGradient2(g2, barX + tx, ty + 10 + (15 - barHeight), 2, 16 - (15 - barHeight), Color.FromArgb(200, CInt(r3), CInt(g4), CInt(b4)), Color.FromArgb(220, CInt(rrt1), CInt(rdt1), CInt(brt1)))
                    If barHeight < 21 Then
                        DrawMod.DrawBlock(g2, barX - 1 + tx, ty + 9, 4, 15 - barHeight, 0, 0, 0, 120)
                    End If
                    DrawMod.DrawRectangle(g2, barX - 1 + tx, ty + 10, 4, 17, 0, 0, 0, 180, 1)
                End If
            End If

            'the badge of the HQ of the unit
            If useZoom >= 0 AndAlso useZoom = 1 AndAlso Not game.Data.UnitObj(nr).IsHQ Then
                ' At zoom 1, a non-HQ unit shows its HQ's historical art, SmallGfx or else the
                ' NATO counter, from the small set. It goes 15 pixels down on the side away from
                ' the national icon. Nothing is drawn when the HQ has no such art.
                hqNr = game.Data.UnitObj(nr).HQ
                If hqNr > -1 Then
                    symbolSprite = -1
                    If game.Data.UnitObj(hqNr).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqNr).Historical).SmallGfx > -1 Then
                            symbolSprite = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(hqNr).Historical).SmallGfx)
                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(hqNr).Historical).Counter > 0 Then
                            symbolSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(hqNr).Historical).Counter)
                        End If
                    End If
                    If symbolSprite > -1 Then
                        If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx + 1, ty + 15)
                        Else
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolSprite, -1), tx + 57, ty + 15)
                        End If
                    End If
                End If
            End If

            'mark the sand AI area of the unit
            If sandMode AndAlso game.Data.UnitObj(nr).sandAIGroup > -1 Then
                ' sandAI and sandState were checked when sandMode was set, so FindArea is called
                ' directly and only the returned area is tested for Nothing. sandAIGroup is read
                ' here, while the base tile used AIGroup.
                sandArea = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.FindArea(game.Data.UnitObj(nr).sandAIGroup)
                If Not IsNothing(sandArea) Then
                    maxColor = Max(sandArea.red, Max(sandArea.green, sandArea.blue))

                    ' The selected area gets a thicker, more opaque outline (alpha 232, width 4)
                    ' than other areas (alpha 172, width 2). Widths are halved at zoom 0.
                    If game.delegateAreaSelected = sandArea.id Then
                        If useZoom = 1 Then
                            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, sandArea.red, sandArea.green, sandArea.blue, 232, 4)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, sandArea.red, sandArea.green, sandArea.blue, 232, 2)
                        End If
                    ElseIf useZoom = 1 Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, sandArea.red, sandArea.green, sandArea.blue, 172, 2)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, sandArea.red, sandArea.green, sandArea.blue, 172, 1)
                    End If

                    ' The dotted overlay is black when any channel of the area colour is above 127
                    ' and light grey otherwise, so it contrasts with the outline under it.
                    If maxColor > 127 Then
                        If useZoom = 1 Then
                            DrawMod.DrawRectangleDotted(g2, tx + 2, ty + 2, 71, 71, 0, 0, 0, 255, 4)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawRectangleDotted(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 2)
                        End If
                    ElseIf useZoom = 1 Then
                        DrawMod.DrawRectangleDotted(g2, tx + 2, ty + 2, 71, 71, 200, 200, 200, 255, 4)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawRectangleDotted(g2, tx + 1, ty + 1, 35, 35, 200, 200, 200, 255, 2)
                    End If

                    ' In delegate mode 1, or with SuperAdminRights, and with EditObj.Zoom at 1 or
                    ' more, a black box at the top left shows the unit's subFrontNr. This happens
                    ' only when that sub front belongs to the same area, that is when
                    ' subFrontForId equals the area id.
                    If (game.EditObj.delegateMode = 1 Or game.SuperAdminRights) And useZoom >= 0 And game.EditObj.Zoom >= 1 AndAlso Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI.subFrontState) AndAlso game.Data.UnitObj(nr).sandAISubfront > -1 Then
                        sandSubFront = game.Data.RegimeObj(game.Data.Turn).sandAI.subFrontState.FindArea(game.Data.UnitObj(nr).sandAISubfront)
                        If Not IsNothing(sandSubFront) AndAlso sandSubFront.subFrontForId = sandArea.id Then
                            DrawMod.DrawBlock(g2, tx + 5, ty + 5, 12, 16, 0, 0, 0, 255)
                            DrawMod.DrawTextColouredMarcCenter(g2, sandSubFront.subFrontNr.ToString(), game.MarcFont4, tx + 5 + 5, ty + 5 - 2, Color.White, True)
                        End If
                    End If
                End If
            End If

            ' hideRectangles, passed in or forced by sand mode, suppresses both white outlines
            ' below. Both mark own units only.
            If Not hideRectangles Then
                'mark the units of the same historical unit as the selected unit
                If useZoom >= 0 AndAlso game.EditObj.ShowSameHistorical AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical AndAlso game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                    If useZoom = 1 Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                    End If
                End If

                'mark the units under the selected HQ
                If useZoom >= 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso game.EditObj.ShowUnderHQ AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                    If useZoom = 1 Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                    End If
                End If
            End If

            ' Order outlines are drawn only when the caller asks for them, and this chain draws at
            ' most one. isPossible gets white, highlightArea gets green, and other own units get
            ' red while a special order is active. Each is a coloured rectangle with a thin black
            ' line inside, at every zoom.
            If isPossible And ShowAttacker Then
                If useZoom = 1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 3)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 2)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                ElseIf useZoom = -1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 255, 255, 255, 255, 1)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
                End If
            ElseIf highlightArea And ShowAttacker Then
                If useZoom = 1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 50, 255, 50, 255, 3)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 50, 255, 50, 255, 2)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                ElseIf useZoom = -1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 50, 255, 50, 255, 1)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
                End If
            ElseIf ShowAttacker And game.Data.UnitObj(nr).Regime = game.Data.Turn And highlightSpecial Then
                If useZoom = 1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 50, 50, 255, 3)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 50, 50, 255, 2)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                ElseIf useZoom = -1 Then
                    DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 255, 50, 50, 255, 1)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
                End If
            End If

            ' Only the bitmap path returns a value. With toG the function ends without a Return
            ' and yields Nothing.
            If IsNothing(toG) Then
                If useZoom = 1 Then Return tmpbmp2b
                Return tmpbmp2
            End If
        End If

    End Function


End Class
