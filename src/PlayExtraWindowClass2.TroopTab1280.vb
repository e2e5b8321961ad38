' Draws the troop tab of a selected unit onto the Graphics passed in. Each column of the
' subformation list becomes one picture tile, drawn large while there is room and then as two
' stacked small tiles per column, with buttons for merged/split mode and for paging. First the
' visible info level is found, then the list is fetched and the layout sizes are worked out. Each
' column in the current page is then drawn as a layered picture, a quantity/name label, modifier
' badges and a flag, and gets a mouse region with a tooltip. The page state is kept in pageNr, and
' the figurine bitmap is freed at the end.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    Public Sub TroopTab1280(ByVal g As Graphics)
        Dim FigurinesGfx As Bitmap
        Dim FigurinesCanvas As Graphics
        Dim eventpic As Integer
        Dim w2 As Single

        Dim m As Single
        Dim pr As Single
        Dim pr2 As Single
        Dim eventpicx As Integer
        Dim eventpicy As Integer
        Dim w3 As Integer
        Dim x2 As Integer

        Dim x As Integer
        Dim listnr As Integer
        Dim area2 As Integer
        Dim areamargin As Integer = 5
        Dim extramarginversfarray As Integer
        Dim PicList As SimpleList
        Dim DefensiveStr As String
        Dim y As Integer
        Dim texttodraw As String
        Dim qtystring As String
        Dim trooptypenr As Integer
        Dim b1 As Integer
        Dim a As Integer
        Dim SmallR As Rectangle
        Dim cc As Integer
        Dim buttonSymbol As String
        Dim temphexpos As Coordinate
        Dim tmpsubpart As SubPartClass

        Dim mybitmap As Bitmap
        Dim myr As Rectangle
        Dim myr2 As Rectangle

        Dim tooltip As String

        Dim SFselected As Integer

        Dim ShowMixed As Boolean

        Dim trooptype As Integer
        Dim people As Integer
        Dim picnr2 As Integer
        Dim Qty As Integer
        Dim QtyInUnit As Integer
        Dim modelshowing As Boolean

        Dim b3 As Boolean

        Dim picnr As Integer

        Dim StuffAfterSubHex As Integer
        Dim maxwidth2 As Integer

        Dim highestcolumn As Integer

        Dim TitleString As String
        Dim PicString As String
        Dim TooltipText As String

        Dim Highestcolumn2 As Integer
        Dim lowestcolumn As Integer
        Dim highestrow2 As Integer

        Dim Data1 As Integer

        Dim Counter As Integer

        Dim lastshown As Integer
        Dim nextdone As Boolean

        Dim ShowingMultipleRowsNow As Boolean
        Dim shownumberofrows As Integer
        Dim maxnumberofrows As Integer

        Dim infoy As Integer
        Dim infox As Integer
        Dim extramarginhor As Integer
        Dim extramarginver As Integer
        Dim subsize2scale As Single
        Dim scale As Single
        Dim calendarsize As Integer = 0
        Dim fullsize2scale As Single
        Dim Art2Use As Integer
        Dim NewWidth As Integer
        Dim selectedUnit = game.EditObj.UnitSelected
        Dim eventpicx2 As Integer
        Dim eventpicy2 As Integer
        Dim missingtroops As Integer

        Dim hisNr As Integer
        Dim samemix As Boolean
        Dim landscapetype As Integer
        ' The x of temphexpos is used as an info level: 3 (full detail, shown modifiers, exact
        ' numbers) for the own regime, with fog of war off, or in round 0; otherwise it comes from
        ' the recon-minus-hide value. Below 2 nothing but the mode button is drawn.
        If game.Data.UnitObj(selectedUnit).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            temphexpos.x = 3
        Else
            temphexpos = game.HandyFunctionsObj.GetReconMinusHide(selectedUnit, game.Data.Turn, False)
        End If

        '------------MERGED / SPLIT MODE BUTTON------------------
        x = 38
        y = w - 40
        cc = 11
        ' The mode button comes first and is added whatever the info level, so the player can
        ' switch between merged and split mode even when no troops are visible.
        If game.EditObj.SubformationListMode = False Then
            buttonSymbol = "◰"
            tooltip = "Currently in merged mode. We can show multiple trooptypes as 1 illustration."
        Else
            buttonSymbol = "◻◻"
            tooltip = "Currently in split mode. We show each trooptype in its own illustration. Even if this gives multiple pages."
        End If

        ' The same 35 by 13 text-button pattern is reused below for the paging arrows, with only
        ' the symbol, tooltip and vertical offset changed.
        tmpsubpart = New TextButtonPartClass2(2, buttonSymbol, x, tooltip, BackBitmap, y, cc, False, False, 35, 13, Nothing)
        sfid1 = AddSubPart(tmpsubpart, y, cc, x, 35, 1)


        '------------------------------------------
        maxwidth2 = 580 + Math.Max(0, game.ScreenWidth - 1280)
        ' Page capacity grows with screen width beyond 1280. At width 1280, maxwidth2 = 580, so
        ' 580/145 gives 4 small columns, and two rows each makes 8 slots per page in split mode.
        maxnumberofrows = Math.Floor(maxwidth2 / 145) * 2
        StuffAfterSubHex = Math.Floor(maxwidth2 / 293)
        viewingtrooptab = True

        ' High-quality smoothing and bicubic interpolation matter because every picture here is
        ' scaled down from 420x240 artwork.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        SFselected = selectedUnit
        ' Troop pictures are only drawn when the info level is at least 2.
        If temphexpos.x >= 2 Then

            ' Split mode passes True so each troop type gets its own entry. In merged mode several
            ' troop types can share one column.
            If game.EditObj.SubformationListMode Then
                PicList = game.HandyFunctionsObj.Get8Subformations(SFselected, 0, True)

            Else
                PicList = game.HandyFunctionsObj.Get8Subformations(SFselected, 0, False)
            End If
            ' Data1 of each list entry is the column (tile slot) it belongs to. The highest value
            ' gives the total column count minus one, and it starts at -1 so an empty list leaves
            ' it at -1.
            highestcolumn = -1
            For listnr = 0 To PicList.Counter
                If PicList.Data1(listnr) > highestcolumn Then
                    highestcolumn = PicList.Data1(listnr)
                End If
            Next

            ' This loop finds the last column that can still be drawn large (293 wide) while all
            ' remaining columns fit as small tiles, two per 145-wide column. Example with
            ' maxwidth2 = 580 and highestcolumn = 2: trying one large tile gives 293 +
            ' ceil(2/2)*145 = 438, which fits, so lowestcolumn = 0. Trying two gives 586 + 145 =
            ' 731, which does not fit, so the loop stops. With highestcolumn = 3 even one large
            ' tile gives 583, so lowestcolumn stays -1 and everything is small.
            lowestcolumn = -1
            lastshown = -1
            nextdone = True
            Do While nextdone
                nextdone = False
                lastshown = lastshown + 1
                'If this would still be THIS last shown would give troops outside current view we break ...
                NewWidth = (lastshown + 1) * 293 + Math.Ceiling((highestcolumn + 1 - (lastshown + 1)) / 2) * 145
                ' The loop stops at the first width that does not fit, so lowestcolumn is always a
                ' contiguous prefix of large columns starting at 0.
                If NewWidth <= maxwidth2 Then
                    lowestcolumn = lastshown
                    nextdone = True
                End If
                If lastshown >= highestcolumn Then Exit Do
            Loop
            Highestcolumn2 = -1
            lastshown = -1
            highestrow2 = -1
            ' pageNr is clamped so that a page past the end (for example after the list shrank or
            ' the mode changed) falls back to page 1 instead of showing nothing.
            If pageNr < 1 Then pageNr = 1
            If (pageNr - 1) * maxnumberofrows > highestcolumn Then
                pageNr = 1
            End If

            '-----------------
            missingtroops = 0
            x = 720
            ShowingMultipleRowsNow = True
            ' With no large tiles at all, the row toggle starts False so that the first small tile
            ' on the page goes to the top row.
            If lowestcolumn = -1 Then ShowingMultipleRowsNow = False
            ' Entries whose column is strictly greater than the previous entry's and strictly less
            ' than the next entry's are marked with Data2 = 1. Only Data2 = 1 entries are drawn
            ' below as tiles. The loop reads listnr + 1, so it stops one short of the last index.
            For listnr = 1 To PicList.Counter - 1
                If PicList.Data1(listnr) > PicList.Data1(listnr - 1) And PicList.Data1(listnr) < PicList.Data1(listnr + 1) Then
                    PicList.Data2(listnr) = 1
                End If
            Next
            ' Left edge of the first tile. The x value only moves right as tiles are placed, and
            ' it is not reset per page.
            x = 670
            For listnr = 0 To PicList.Counter
                missingtroops = 0
                ' missingtroops is reset per drawn tile because it collects the total quantity of
                ' all entries that share this tile's column.
                If PicList.Data2(listnr) = 1 Then
                    Data1 = PicList.Data1(listnr)
                    If Data1 > Highestcolumn2 Then
                        Highestcolumn2 = Data1
                    End If
                    ' Merged mode pages by a fixed 8 columns, while split mode uses the
                    ' width-dependent capacity computed above.
                    shownumberofrows = 8
                    If game.EditObj.SubformationListMode = True Then
                        shownumberofrows = maxnumberofrows
                    End If
                    ' A column is on the current page when it lies in [rows*(pageNr-1),
                    ' rows*pageNr). With 8 per page, page 2 shows columns 8 to 15. highestrow2
                    ' records the first column shown, and lastshown records the highest.
                    If Data1 >= shownumberofrows * (pageNr - 1) And Data1 < shownumberofrows * pageNr Then
                        If highestrow2 = -1 Then highestrow2 = Data1
                        If Data1 > lastshown Then lastshown = Data1


                        area2 = 5 + areamargin

                        ' The first column on a page stays at the starting x and top row. Later
                        ' columns advance: after a large tile, x jumps 285 and the next tile goes
                        ' on top. For small tiles the toggle alternates top (y 10) and bottom (y
                        ' 77), and x only moves 142 when a new top slot is started. With all-small
                        ' tiles starting at x = 670 the sequence is (670,10), (670,77), (812,10),
                        ' (812,77).
                        If Data1 > shownumberofrows * (pageNr - 1) Then
                            If lowestcolumn >= Data1 - 1 Then
                                area2 = 5 + areamargin
                                x += 285
                                ShowingMultipleRowsNow = False
                            Else
                                If ShowingMultipleRowsNow = True Then
                                    ShowingMultipleRowsNow = False
                                    x += 142
                                    area2 = 5 + areamargin
                                Else
                                    ShowingMultipleRowsNow = True
                                    area2 = 72 + areamargin
                                End If
                            End If
                        End If
                        ' The default picture sprite of the troop type is overridden by an extra
                        ' graphic whose code matches the regime's ExtraGraphicUse, or, if the
                        ' regime has none, the people's ExtraGraphicUse. Because the loop does not
                        ' exit, the last matching code wins.
                        trooptype = game.Data.SFObj(PicList.Id(listnr)).Type
                        people = game.Data.SFObj(PicList.Id(listnr)).People
                        picnr2 = game.Data.SFTypeObj(trooptype).PicSpriteID

                        If game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).ExtraGraphicUse > -1 Then
                            For a = 0 To game.Data.SFTypeObj(trooptype).ExtraCounter
                                If game.Data.SFTypeObj(trooptype).ExtraCode(a) = game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).ExtraGraphicUse Then
                                    picnr2 = game.Data.SFTypeObj(trooptype).ExtraPicSpriteID(a)

                                End If
                            Next
                        Else
                            If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                For a = 0 To game.Data.SFTypeObj(trooptype).ExtraCounter
                                    If game.Data.SFTypeObj(trooptype).ExtraCode(a) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                        picnr2 = game.Data.SFTypeObj(trooptype).ExtraPicSpriteID(a)

                                    End If

                                Next
                            End If
                        End If
                        ' Data3 picks the label source. 0 is a normal subformation: its own
                        ' quantity, scaled by the type Ratio when positive, and its type name or a
                        ' matching extra name when ModelID <= 0. Otherwise a reinforcement or
                        ' unit-group name is used with the quantity carried in Data4. VB names are
                        ' case-insensitive, so the qty assigned in the tally loop below replaces
                        ' this Qty.
                        Qty = game.Data.SFObj(PicList.Id(listnr)).Qty
                        If PicList.Data3(listnr) = 0 Then
                            If game.Data.SFTypeObj(trooptype).Ratio > 0 Then
                                Qty = Qty * game.Data.SFTypeObj(trooptype).Ratio
                            End If
                            texttodraw = game.Data.SFTypeObj(trooptype).Name
                            If game.Data.SFTypeObj(trooptype).ModelID <= 0 Then
                                If game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).ExtraGraphicUse > -1 Then
                                    For a = 0 To game.Data.SFTypeObj(trooptype).ExtraCounter
                                        If game.Data.SFTypeObj(trooptype).ExtraCode(a) = game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).ExtraGraphicUse Then
                                            texttodraw = game.Data.SFTypeObj(trooptype).ExtraName(a)

                                        End If

                                    Next
                                Else
                                    If game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).ExtraGraphicUse > -1 Then

                                        For a = 0 To game.Data.SFTypeObj(trooptype).ExtraCounter
                                            If game.Data.SFTypeObj(trooptype).ExtraCode(a) = game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).ExtraGraphicUse Then
                                                texttodraw = game.Data.SFTypeObj(trooptype).ExtraName(a)

                                            End If
                                        Next

                                    End If
                                End If
                            End If
                        Else
                            ' ReinforcementType -1 means no reinforcement name exists, so the
                            ' unit-group text indexed at UnitGroup + 400 is used instead.
                            If PicList.Data3(listnr) = 1 And game.Data.SFTypeObj(trooptype).ReinforcementType > -1 Then
                                texttodraw = game.Data.ReinfName(game.Data.SFTypeObj(trooptype).ReinforcementType)
                                Qty = PicList.Data4(listnr)
                            Else
                                texttodraw = game.Data.TempString(game.Data.SFTypeObj(trooptype).UnitGroup + 400)
                                Qty = PicList.Data4(listnr)
                            End If
                        End If


                        ' Small-tile defaults: a 140x67 box, figurines drawn at one third of the
                        ' 420x240 art size, and an 82-pixel-tall figure area. The vertical source
                        ' offset of 40 and height of 200 cut the landscape art strip used for the
                        ' backdrops.
                        infox = 140
                        infoy = 67
                        extramarginhor = 200
                        extramarginver = 40
                        calendarsize = 82
                        subsize2scale = 0
                        extramarginversfarray = -5
                        scale = 0.33
                        fullsize2scale = 1
                        ' This product/subproduct combination shifts the figure 5 pixels higher on
                        ' small tiles.
                        If game.Data.SubProduct = 1 And game.Data.Product = 6 Then extramarginversfarray = -10

                        ' Columns up to lowestcolumn are drawn at double size: a 280x135 box,
                        ' scale 0.66 and a 165-pixel figure area. All layers are clipped to the
                        ' box so oversized art cannot bleed into neighbouring tiles.
                        If lowestcolumn >= Data1 Then

                            scale = 0.66

                            infox = 140 * 2
                            infoy = 135
                            calendarsize = 165
                            extramarginhor = 200
                            extramarginver = 40
                            subsize2scale = 0
                            extramarginversfarray = -10
                            If game.Data.SubProduct = 1 And game.Data.Product = 6 Then extramarginversfarray = -25

                            ' The clip stays in force for every draw of this tile and is only
                            ' reset to the whole bitmap after the loop.
                            g.SetClip(New Rectangle(x, area2, infox, infoy))

                        Else

                            g.SetClip(New Rectangle(x, area2, 140, 67))

                        End If
                        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        ' Names longer than 20 characters are cut to 20 and marked with a dot, so
                        ' a 25-character name becomes its first 20 characters plus ".".
                        If Left(texttodraw, 20) <> texttodraw Then
                            texttodraw = Left(texttodraw, 20) & "."
                        End If
                        'DRAW sf GFX!
                        If game.Data.RuleVar(845) > 0 Then

                            ' When this rule variable is set, the tile is built as layered scenery
                            ' for the landscape of the selected hex: sky, background, weather
                            ' background, troop figure, foreground and weather foreground, in that
                            ' order. A layer whose event picture is -1 is skipped.
                            samemix = False
                            If game.Data.RuleVar(491) > 0 And game.Data.Product >= 6 Then
                                samemix = True
                                landscapetype = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                If game.Data.LandscapeTypeObj(landscapetype).NewGfxSkyEventPic < 0 Then
                                    samemix = False
                                End If
                            End If

                            landscapetype = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            eventpic = game.Data.LandscapeTypeObj(landscapetype).NewGfxSkyEventPic
                            eventpicx = game.Data.LandscapeTypeObj(landscapetype).NewGfxSkyX
                            eventpicy = game.Data.LandscapeTypeObj(landscapetype).NewGfxSkyY
                            If eventpic > -1 Then


                                mybitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(eventpic), 0)
                                ' Landscape art is a grid of 420x240 cells. The source is the cell
                                ' at (NewGfxSkyX, NewGfxSkyY), starting 40 pixels down and 200
                                ' tall. For cell (2,1) that is the rectangle (840, 280, 420, 200),
                                ' stretched into the tile box.
                                myr = New Rectangle(eventpicx * 420, eventpicy * 240 + extramarginver, 420, extramarginhor)

                                myr2 = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                                DrawMod.DrawSimplePart2(g, mybitmap, myr, myr2)

                            End If


                            eventpic = game.Data.LandscapeTypeObj(landscapetype).NewGfxBackgroundEventPic
                            eventpicx = game.Data.LandscapeTypeObj(landscapetype).NewGfxBackgroundX
                            eventpicy = game.Data.LandscapeTypeObj(landscapetype).NewGfxBackgroundY
                            If eventpic > -1 Then


                                mybitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(eventpic), 0)
                                myr2 = New Rectangle(eventpicx * 420, eventpicy * 240 + extramarginver, 420, extramarginhor)

                                myr = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                                DrawMod.DrawSimplePart2(g, mybitmap, myr2, myr)

                            End If

                            '----------
                            eventpic = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherBackgroundEventPic
                            eventpicx = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherBackgroundX
                            eventpicy = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherBackgroundY
                            If eventpic > -1 Then


                                mybitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(eventpic), 0)
                                myr2 = New Rectangle(eventpicx * 420, eventpicy * 240 + extramarginver, 420, extramarginhor)

                                myr = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                                DrawMod.DrawSimplePart2(g, mybitmap, myr2, myr)

                            End If


                            b3 = False
                            ' Figurines are composed only for units with a historical entry, when
                            ' rule variable 728 is positive and the troop type has at least one
                            ' figurine entry. Otherwise b3 stays False and the sideways sprite
                            ' below is drawn instead.
                            If IsNothing(game.Data.SFTypeObj(trooptype).FigurinesList) = False Then
                                If game.Data.UnitObj(SFselected).Historical > -1 AndAlso (game.Data.RuleVar(728) > 0 And (game.Data.SFTypeObj(trooptype).FigurinesList.Counter > -1)) Then
                                    If IsNothing(FigurinesGfx) = False Then
                                        ' fullsize2scale is set to 1 on every pass and scale is
                                        ' 0.33 or 0.66, so an existing offscreen bitmap is
                                        ' disposed and rebuilt at the current tile's scale.
                                        If fullsize2scale <> scale Then
                                            FigurinesCanvas.Dispose()
                                            FigurinesCanvas = Nothing
                                            FigurinesGfx.Dispose()
                                            FigurinesGfx = Nothing
                                        End If
                                    End If
                                    If IsNothing(FigurinesGfx) Then
                                        ' Offscreen canvas in premultiplied ARGB sized to the art
                                        ' at the current scale, for example 420*0.33 by 240*0.33
                                        ' for small tiles, with the same DPI as DrawMod uses so it
                                        ' is not rescaled on copy.
                                        FigurinesGfx = New Bitmap(420 * scale, 240 * scale, Imaging.PixelFormat.Format32bppPArgb)
                                        FigurinesGfx.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                                        FigurinesCanvas = Graphics.FromImage(FigurinesGfx)
                                    End If

                                    ' Cleared to fully transparent so only the figurines cover the
                                    ' scenery already drawn on the tile.
                                    FigurinesCanvas.Clear(Color.FromArgb(0, 128, 128, 128))

                                    modelshowing = False
                                    If game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).Mirror = True Then
                                        modelshowing = True
                                    End If


                                    Art2Use = game.Data.PeopleObj(people).artCode

                                    hisNr = game.Data.UnitObj(SFselected).Historical
                                    eventpicx2 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(4502)
                                    eventpicy2 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(4505)
                                    eventpicx = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(4503)
                                    eventpicy = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(4504)
                                    ' The four positions come from historical-unit variables and
                                    ' are passed through to DrawDynamicGfx_Fast together with the
                                    ' people art code and the regime's mirror flag. The result is
                                    ' then scaled into the tile at infox by calendarsize.
                                    game.CustomBitmapObj.DrawDynamicGfx_Fast(scale, FigurinesCanvas, FigurinesGfx, 0, 0, -1, -1, trooptype, Art2Use, 0, eventpicx2, eventpicy2, eventpicx, eventpicy, -1, modelshowing, -1, False)
                                    g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                                    DrawMod.DrawScaled(g, FigurinesGfx, x, area2 + extramarginversfarray + subsize2scale, infox, calendarsize, False)
                                    g.CompositingQuality = Drawing2D.CompositingQuality.Default
                                    b3 = True
                                End If
                            End If
                            ' Fallback figure: the type's sideways sprite drawn with the people's
                            ' art code, mirrored for regimes that have Mirror set.
                            If b3 = False Then
                                picnr = game.Data.SFTypeObj(trooptype).SidewaysSpriteID
                                If game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).Mirror Then
                                    ' Scale(-1,1) followed by a prepended translate maps a point
                                    ' px to 2x + infox - px, which flips the drawing inside its
                                    ' own tile. With x = 670 and infox = 140, the left edge 670
                                    ' lands on 810 and 810 lands on 670. ResetTransform afterwards
                                    ' keeps later draws unflipped.
                                    Dim matrix2 As New Drawing2D.Matrix
                                    matrix2.Scale(-1, 1)
                                    matrix2.Translate(-(2 * x + infox), 0)
                                    g.Transform = matrix2
                                    mybitmap = BitmapStore.GetBitmap(picnr, 0)
                                    DrawMod.DrawWithArtCode(g, mybitmap, 420, 240, trooptype, people, x, area2 + extramarginversfarray + subsize2scale, infox, calendarsize, SFselected)
                                    g.ResetTransform()
                                Else
                                    mybitmap = BitmapStore.GetBitmap(picnr, 0)
                                    DrawMod.DrawWithArtCode(g, mybitmap, 420, 240, trooptype, people, x, area2 + extramarginversfarray + subsize2scale, infox, calendarsize, SFselected)
                                End If
                            End If

                            ' The foreground and weather foreground are drawn after the figure so
                            ' terrain and weather overlap the troops.
                            landscapetype = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            eventpic = game.Data.LandscapeTypeObj(landscapetype).NewGfxForegroundEventPic
                            eventpicx = game.Data.LandscapeTypeObj(landscapetype).NewGfxForegroundX
                            eventpicy = game.Data.LandscapeTypeObj(landscapetype).NewGfxForegroundY
                            If eventpic > -1 Then

                                mybitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(eventpic), 0)
                                myr2 = New Rectangle(eventpicx * 420, eventpicy * 240 + extramarginver, 420, extramarginhor)

                                myr = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                                DrawMod.DrawSimplePart2(g, mybitmap, myr2, myr)

                            End If

                            eventpic = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherForegroundEventPic
                            eventpicx = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherForegroundX
                            eventpicy = game.Data.LandscapeTypeObj(landscapetype).NewGfxWeatherForegroundY
                            If eventpic > -1 Then


                                mybitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(eventpic), 0)
                                myr2 = New Rectangle(eventpicx * 420, eventpicy * 240 + extramarginver, 420, extramarginhor)

                                myr = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                                DrawMod.DrawSimplePart2(g, mybitmap, myr2, myr)

                            End If
                        Else



                            ' Without layered scenery the whole picture sprite chosen above,
                            ' including any extra-graphic override, is stretched into the tile
                            ' box.
                            mybitmap = BitmapStore.GetBitmap(picnr2, 0)
                            myr2 = New Rectangle(0, 0, BitmapStore.GetWidth(picnr2, 0), BitmapStore.Getheight(picnr2, 0))

                            myr = New Rectangle(x, area2 + subsize2scale, infox, infoy)
                            DrawMod.DrawSimplePart2(g, mybitmap, myr2, myr)

                        End If

                        '---------------------

                        TitleString = ""
                        PicString = ""
                        TooltipText = ""
                        ShowMixed = False
                        QtyInUnit = 0
                        trooptypenr = 0

                        ' Walks every list entry in the same column as this tile, whatever its
                        ' Data2, from the last index down to 0. It adds one tooltip line per entry
                        ' and counts how many entries share the tile. TitleString and b1 end up
                        ' holding the values of the lowest-index entry.
                        For Counter = PicList.Counter To 0 Step -1

                            If PicList.Data1(listnr) = PicList.Data1(Counter) Then
                                If QtyInUnit > 0 Then
                                    TooltipText &= vbCrLf

                                End If
                                QtyInUnit += 1
                                trooptypenr = game.Data.SFObj(PicList.Id(Counter)).Type


                                ' The per-entry quantity used for the label and tooltip, replacing
                                ' the value set earlier for the tile.
                                qty = game.Data.SFObj(PicList.Id(Counter)).Qty

                                ' For an enemy unit under fog of war with less than full info,
                                ' RandomizeForUnit is called before Rnd. At info level 2 the shown
                                ' quantity is further scattered around the true value.
                                If temphexpos.x < 3 AndAlso (game.Data.FOWOn And game.Data.UnitObj(SFselected).Regime <> game.Data.Turn) Then
                                    game.HandyFunctionsObj.RandomizeForUnit(SFselected, PicList.Id(Counter))
                                    If temphexpos.x = 2 Then

                                        game.HandyFunctionsObj.RandomizeForUnit(SFselected, PicList.Id(Counter))

                                        ' m is the recon margin as a fraction of the rule-variable
                                        ' range. The shown factor is uniform in [m, 2 - m). For
                                        ' example m = 0.5 gives factors 0.5 to 1.5, so 10 troops
                                        ' show as 5 to 14, but never below 1.
                                        m = temphexpos.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                        pr = (1 - m) * 2
                                        pr2 = (Rnd() * pr + m)
                                        qty = Int(pr2 * qty)
                                        If qty < 1 Then
                                            qty = 1
                                        End If
                                        ' Randomize() reseeds from the system timer after the
                                        ' per-unit randomisation, so later Rnd calls elsewhere do
                                        ' not follow that sequence.
                                        Randomize()
                                    End If
                                End If
                                If game.Data.SFTypeObj(trooptypenr).Ratio > 0 Then
                                    qty = qty * game.Data.SFTypeObj(trooptypenr).Ratio
                                End If
                                ' b1 keeps the single-entry quantity for the label, while
                                ' missingtroops sums all entries in the column for the mixed case.
                                b1 = qty
                                missingtroops += qty

                                TitleString = game.Data.SFTypeObj(trooptypenr).Name
                                TooltipText &= "•" & qty.ToString & "x " & game.Data.SFTypeObj(trooptypenr).Name & " (" & game.Data.PeopleObj(game.Data.SFObj(PicList.Id(Counter)).People).Name & ")"

                                If game.Data.Turn = game.Data.UnitObj(SFselected).Regime Then
                                    TooltipText &= " have " & game.Data.SFObj(PicList.Id(Counter)).Xp.ToString & " XP and " & game.Data.SFObj(PicList.Id(Counter)).Rdn.ToString & " RDN."
                                End If


                                If game.Data.SFTypeObj(trooptypenr).redeployer AndAlso game.Data.UnitObj(SFselected).DidMove Then
                                    ShowMixed = True
                                    TooltipText &= " [re(D)eploying]"
                                End If

                            End If

                        Next

                        ' Several entries in one column make a mixed tile: the label shows the
                        ' summed quantity and "Mixed", and the click tooltip refers to the top
                        ' listed troops.
                        If QtyInUnit > 1 Then
                            PicString = "Mixed Troops"
                            b1 = missingtroops
                            texttodraw = "Mixed"
                            TooltipText &= vbCrLf & vbCrLf & "Click to get more information on the top listed troops."

                        Else
                            PicString = TitleString
                            TooltipText &= vbCrLf & vbCrLf & "Click to get more information on these troops."
                        End If

                        ' Large tile label: the quantity in MarcFont6 followed by the name in
                        ' MarcFont8, with " [D]" for redeploying troops and " ◰" for mixed tiles.
                        ' The frame width is fitted to the label.
                        If Data1 <= lowestcolumn Then

                            qtystring = Trim(Str(b1)) & "x"
                            w2 = g.MeasureString(qtystring, game.MarcFont6).Width
                            x2 = w2
                            If ShowMixed Then texttodraw &= " [D]"
                            If QtyInUnit > 1 Then
                                texttodraw &= " ◰"
                            End If
                            w2 = g.MeasureString(texttodraw, game.MarcFont8).Width
                            w3 = w2
                            ' Quantity plus name is capped at 190 pixels. A 30-pixel quantity with
                            ' a 180-pixel name gives w3 = 160, so the frame is 30 + 160 + 25 = 215
                            ' wide.
                            If x2 + w3 > 190 Then
                                w3 = 190 - x2
                            End If

                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, (x - 1), (area2 - 2), infox + 2, 139, x2 + w3 + 5 + 20, 24)


                            DrawMod.DrawTextColouredMarc(g, qtystring, game.MarcFont6, x - 1 + 20, area2 + 2, Color.White, False)
                            DrawMod.DrawTextColouredMarc(g, texttodraw, game.MarcFont8, x - 1 + 20 + x2, area2 + 4, Color.White, False)

                            ' Attack (red) and defence (blue) modifier badges appear only at full
                            ' info level, stacked 20 pixels apart below the label. A zero modifier
                            ' draws no badge.
                            If temphexpos.x = 3 Then
                                If game.Data.SFObj(PicList.Id(listnr)).OffMod > 0 Then
                                    ' Str puts a leading space before non-negative numbers, and
                                    ' Trim removes it. Negative values already carry their minus
                                    ' sign, so only positives get "+".
                                    DefensiveStr = "+" & Trim(Str(game.Data.SFObj(PicList.Id(listnr)).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 11, area2 + 5 + 30 + 2, 40, 16, Color.Red, Color.DarkRed)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 11, area2 + 5 + 30, Color.White, False)
                                ElseIf game.Data.SFObj(PicList.Id(listnr)).OffMod < 0 Then
                                    DefensiveStr = Trim(Str(game.Data.SFObj(PicList.Id(listnr)).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 11, area2 + 5 + 30 + 2, 40, 16, Color.Red, Color.DarkRed)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 11, area2 + 5 + 30, Color.White, False)
                                End If
                                If game.Data.SFObj(PicList.Id(listnr)).DefMod > 0 Then
                                    DefensiveStr = "+" & Trim(Str(game.Data.SFObj(PicList.Id(listnr)).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 11, area2 + 5 + 50 + 2, 40, 16, Color.Blue, Color.DarkBlue)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 11, area2 + 5 + 50, Color.White, False)
                                ElseIf game.Data.SFObj(PicList.Id(listnr)).DefMod < 0 Then

                                    DefensiveStr = Trim(Str(game.Data.SFObj(PicList.Id(listnr)).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 11, area2 + 5 + 50 + 2, 40, 16, Color.Blue, Color.DarkBlue)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 11, area2 + 5 + 50, Color.White, False)
                                End If

                            End If


                            ' Artillery-range badge: a 54x20 translucent block with a grey icon
                            ' and the range number, placed at a fixed y of 120 near the tile's
                            ' right edge.
                            If trooptype > -1 Then
                                If game.Data.SFTypeObj(trooptype).ArtRange > 0 Then

                                    picnr2 = game.Data.SmallPicNr(CInt(game.Data.TempString(1011)))
                                    If picnr2 > 0 Then
                                        DrawMod.DrawBlock(g, x + infox - 60, 120, 54, 20, 0, 0, 0, 128)
                                        mybitmap = BitmapStore.GetBitmap(picnr2, 0)
                                        DrawMod.DrawGray2(g, mybitmap, x + infox - 62, 120 - 2, 0.66)


                                        DrawMod.DrawTextColouredMarc(g, game.Data.SFTypeObj(trooptype).ArtRange.ToString, game.MarcFont3, x + infox - 29, 119, Color.FromArgb(255, 220, 220, 220), False)

                                    End If
                                End If
                            End If

                            ' People using the transparent national file take the regime's
                            ' national icon. A historical unit's UsePeopleGfx, when set, overrides
                            ' both.
                            If game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                picnr = game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).NationalIconSprite
                            Else
                                picnr = game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).NationalSpriteID

                            End If

                            If game.Data.UnitObj(SFselected).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(SFselected).Historical).UsePeopleGfx > -1 Then
                                    picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(SFselected).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If


                            mybitmap = BitmapStore.GetBitmap(picnr, 1)
                            ' The flag is scaled to 16x16 at the tile's top-left corner from
                            ' sprite variant 1. Small tiles draw variant 0 unscaled.
                            DrawMod.DrawScaled(g, mybitmap, x + 1, area2 + 5, 16, 16, False)
                            ' Click id is 99000 plus the subformation id of the drawn entry. The
                            ' rectangle also adds subsize2scale, which is 0 here.
                            SmallR = New Rectangle(x, area2, infox, infoy + subsize2scale)

                            'CHECK MOUSE 99000
                            AddMouse(SmallR, PicString, TooltipText, 99000 + PicList.Id(listnr), -1)
                        Else
                            ' Small tile label: only the quantity in MarcFont8 inside a 72-tall
                            ' frame. The name is left to the tooltip.
                            qtystring = Trim(Str(b1)) & "x"
                            w2 = g.MeasureString(qtystring, game.MarcFont8).Width
                            x2 = w2


                            ' Frame is 10 pixels wider than the quantity text, just enough to hold
                            ' it after the 10-pixel inset.
                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, (x - 1), (area2 - 2), infox + 2, 72, 10 + x2, 14)


                            DrawMod.DrawTextColouredMarc(g, qtystring, game.MarcFont8, x - 1 + 10, area2 - 2, Color.White, False)


                            ' Same modifier badges as large tiles, placed closer (18 pixels apart)
                            ' to fit the 72-pixel tile.
                            If temphexpos.x = 3 Then
                                If game.Data.SFObj(PicList.Id(listnr)).OffMod > 0 Then
                                    DefensiveStr = "+" & Trim(Str(game.Data.SFObj(PicList.Id(listnr)).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 9, area2 + 24, 40, 16, Color.Red, Color.DarkRed)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 9, area2 + 22, Color.White, False)
                                ElseIf game.Data.SFObj(PicList.Id(listnr)).OffMod < 0 Then
                                    DefensiveStr = Trim(Str(game.Data.SFObj(PicList.Id(listnr)).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 9, area2 + 24, 40, 16, Color.Red, Color.DarkRed)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 9, area2 + 22, Color.White, False)
                                End If
                                If game.Data.SFObj(PicList.Id(listnr)).DefMod > 0 Then
                                    DefensiveStr = "+" & Trim(Str(game.Data.SFObj(PicList.Id(listnr)).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 9, area2 + 24 + 18, 40, 16, Color.Blue, Color.DarkBlue)

                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 9, area2 + 22 + 18, Color.White, False)
                                ElseIf game.Data.SFObj(PicList.Id(listnr)).DefMod < 0 Then
                                    DefensiveStr = Trim(Str(game.Data.SFObj(PicList.Id(listnr)).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, x + 9, area2 + 24 + 18, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredMarc(g, DefensiveStr, game.MarcFont4, x + 9, area2 + 22 + 18, Color.White, False)
                                End If
                            End If

                            ' Same flag choice as for large tiles: regime icon for the transparent
                            ' file, historical override last.
                            If game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                picnr = game.Data.RegimeObj(game.Data.UnitObj(SFselected).Regime).NationalIconSprite
                            Else
                                picnr = game.Data.PeopleObj(game.Data.SFObj(PicList.Id(listnr)).People).NationalSpriteID

                            End If

                            If game.Data.UnitObj(SFselected).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(SFselected).Historical).UsePeopleGfx > -1 Then
                                    picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(SFselected).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If

                            ' Variant 0 of the flag sprite is drawn at its own size instead of
                            ' being scaled to 16x16.
                            mybitmap = BitmapStore.GetBitmap(picnr, 0)

                            DrawMod.DrawSimple(g, mybitmap, x + 1, area2 + 3)

                            ' The mouse region covers the whole 72-pixel small tile.
                            SmallR = New Rectangle(x, area2, infox, 72)

                            'CHECK MOUSE 99000
                            AddMouse(SmallR, PicString, TooltipText, 99000 + PicList.Id(listnr), -1)
                        End If
                    End If
                End If

            Next

            ' Clears the per-tile clip so later drawing on this bitmap is not cut to the last
            ' tile.
            g.SetClip(New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height))


            ' Paging buttons exist only in split mode. In merged mode the loop above still pages
            ' by 8 columns, but no arrows are added.
            If game.EditObj.SubformationListMode Then
                b3 = False
                ' A column beyond the last one shown on this page means there is more to see, so a
                ' down arrow is added.
                If Highestcolumn2 > lastshown Then

                    '----------------
                    x = 38
                    y = w - 40
                    cc = 110

                    buttonSymbol = "▼"
                    b3 = True
                    tooltip = "Scroll down a page."

                    tmpsubpart = New TextButtonPartClass2(2, buttonSymbol, x, tooltip, BackBitmap, y, cc, False, False, 35, 13, Nothing)
                    sfid3 = AddSubPart(tmpsubpart, y, cc, x, 35, 1)

                    '-----------------------------
                End If
                'UP
                If highestrow2 > 0 Then
                    '----------------
                    x = 38
                    y = w - 40
                    cc = 50

                    ' An up arrow appears when the first column shown is not column 0, that is on
                    ' any page after the first with visible tiles.
                    b3 = True
                    buttonSymbol = "▲"
                    tooltip = "Scroll up a page."

                    tmpsubpart = New TextButtonPartClass2(2, buttonSymbol, x, tooltip, BackBitmap, y, cc, False, False, 35, 13, Nothing)
                    sfid2 = AddSubPart(tmpsubpart, y, cc, x, 35, 1)

                    '-----------------------------
                End If


                'DRAW PAGE NR
                '-----------
                If b3 Then
                    ' The page count is the number of full or partial pages over all drawn
                    ' columns. For example Highestcolumn2 = 11 with 8 per page gives ceil(12/8) =
                    ' 2, drawn as "1/2". area2 is reused here to hold that count.
                    y = w - 20
                    cc = 87
                    area2 = Math.Ceiling((Highestcolumn2 + 1) / maxnumberofrows)

                    DrawMod.DrawTextColouredMarcCenter(g, pageNr.ToString + "/" + area2.ToString, game.MarcFont3, y, cc, Color.White, False)


                    '--------------------
                    If Highestcolumn2 <= lastshown Then
                        '----------------
                        x = 38
                        ' With the arrow pair in use, a missing direction is filled by the same
                        ' down button built with the eighth argument True, keeping the pair in
                        ' place.
                        y = w - 40
                        cc = 110

                        buttonSymbol = "▼"
                        b3 = True
                        tooltip = "Scroll down a page."

                        tmpsubpart = New TextButtonPartClass2(2, buttonSymbol, x, tooltip, BackBitmap, y, cc, True, False, 35, 13, Nothing)
                        sfid3b = AddSubPart(tmpsubpart, y, cc, x, 35, 1)

                        '-----------------------------
                    End If
                    ' The matching fill-in for the up arrow when on the first page, also built
                    ' with the eighth argument True.
                    If highestrow2 <= 0 Then
                        '----------------
                        x = 38
                        y = w - 40
                        cc = 50

                        b3 = True
                        buttonSymbol = "▲"
                        tooltip = "Scroll up a page."

                        tmpsubpart = New TextButtonPartClass2(2, buttonSymbol, x, tooltip, BackBitmap, y, cc, True, False, 35, 13, Nothing)
                        sfid2b = AddSubPart(tmpsubpart, y, cc, x, 35, 1)

                        '-----------------------------
                    End If

                End If

            End If
        End If
        ' The offscreen figurine bitmap and its canvas outlive the tile loop so they can be
        ' reused, and they are disposed here once drawing ends.
        If IsNothing(FigurinesGfx) = False Then

            FigurinesCanvas.Dispose()
            FigurinesCanvas = Nothing
            FigurinesGfx.Dispose()
            FigurinesGfx = Nothing
        End If


    End Sub

End Class
