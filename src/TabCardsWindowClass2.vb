''' <summary>
''' Shows the current regime's action cards as a tab with three areas: a category column on the
''' left, the cards of the chosen category in columns in the middle, and a close-up panel with a
''' play button on the right. Calculations runs each targeting card's pre-execute event once and
''' caches, per hand slot, a target count and feedback texts. dostuff redraws the whole bitmap from
''' those caches and from the detailnr, hovernr and currentCat state. Mouse moves change hovernr,
''' and clicks change detailnr or currentCat or play the selected card, each followed by a redraw.
''' PopUpRefresh is handed to popups as their callback so they rebuild the caches and redraw when
''' they close.
''' </summary>
Public Class TabCardsWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part id of the enabled PLAY CARD button, or 0 when none exists. dostuff removes the
    ''' button and zeroes this id before every redraw, so buttons never pile up. HandleMouseClick
    ''' plays the card when the clicked SubPartID equals this id.
    ''' </summary>
    Private Info1Id As Integer
    ''' <summary>
    ''' Id of the disabled PLAY CARD button shown when PP is short. It has no click case, so a click
    ''' on it ends in Case Else.
    ''' </summary>
    Private info2id As Integer

    Private ShowString As String
    Private ShowTime As Date

    ''' <summary>
    ''' Window size copied from the constructor's rectangle. All layout math in dostuff and the
    ''' click-area test in HandleMouseClick use it.
    ''' </summary>
    Private w, h As Integer
    ''' <summary>
    ''' Hand slot (an index into the regime's ActionCard list, not a card id) shown in the close-up
    ''' with a play button, or -1 when none. Clicks set it, and DoRefresh and dostuff clear it when
    ''' it points past the hand or at a different card.
    ''' </summary>
    Private detailnr As Integer
    ''' <summary>
    ''' Hand slot under the mouse, or -1. It is shown in the close-up only while detailnr is -1, and
    ''' it is highlighted only when allowAutoCardSelect is also True.
    ''' </summary>
    Private hovernr As Integer
    Private CurrentView As Integer
    Private tSelectX, tSelectY, tSelectMap As Integer
    Private tCornerX, tCornerY As Integer
    ''' <summary>
    ''' Category whose cards are listed. Any value below 1 lists every card, and a redraw with the
    ''' category column on replaces such a value with the first category that has cards.
    ''' </summary>
    Private currentCat As Integer
    ''' <summary>
    ''' Card id (not slot) that PLAY CARD was pressed for, or -1. DoRefresh compares it with the
    ''' card now in slot detailnr to see whether playing it removed or shifted the hand, then sets
    ''' it back to -1.
    ''' </summary>
    Private lastActualCard As Integer
    ''' <summary>
    ''' Allows the hovered card to be drawn highlighted while nothing is selected. DoRefresh clears
    ''' it when it drops a selection after a play, and a category click sets it again.
    ''' </summary>
    Private allowAutoCardSelect As Boolean

    ''' <summary>
    ''' Per-slot caches, filled by Calculations for slots 0 to ActionCardCounter, so the hand must
    ''' stay under 4000 cards. cardTargetNumber holds the hex or unit count for targeting cards and
    ''' -1 for cards that do no targeting. A value of 0 draws the NO TARGET stamp.
    ''' </summary>
    Private cardTargetNumber(3999) As Integer
    ''' <summary>
    ''' Long feedback goes into the card's tooltip and short feedback is stamped on the card. A
    ''' colour with alpha 0 means no stamp is drawn.
    ''' </summary>
    Private cardFeedback(3999) As String
    Private cardFeedbackShort(3999) As String
    Private cardFeedbackColor(3999) As System.Drawing.Color

    ''' <summary>
    ''' The base window takes the rectangle's size. Calculations must run before dostuff, because
    ''' drawing reads the per-slot caches that Calculations fills.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle, ByVal trect As Rectangle)
        MyBase.New(tGame, trect.Width, trect.Height, 8, -1, False)
        w = trect.Width
        h = trect.Height
        detailnr = -1
        lastActualCard = -1
        hovernr = -1
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        ' The AI's hex neighbour table is rebuilt only when either bound is smaller than the map
        ' size. For example, an upper bound of 50 against a MapWidth of 60 triggers
        ' SetTempHexNeighbours.
        If game.DC2AIObj.TempHexNeighbour.GetUpperBound(0) < game.DC2AIObj.game.Data.MapObj(0).MapWidth Or game.DC2AIObj.TempHexNeighbour.GetUpperBound(1) < game.DC2AIObj.game.Data.MapObj(0).MapHeight Then
            game.DC2AIObj.SetTempHexNeighbours()
        End If
        Calculations()
        dostuff()
        ' This is set after the first dostuff has already picked a category from a currentCat of
        ' 0. The next redraw then picks the first non-empty category again.
        currentCat = -1
        allowAutoCardSelect = True

    End Sub

    ''' <summary>
    ''' Pre-executes every targeting card to learn its feedback and target count. PlayCardPreEvent
    ''' writes into the shared EditObj temp matrices, so all six are cloned first and written back
    ''' at the end, and the map's working data stays as it was. Each slot's caches are reset first,
    ''' so a card with no event ends with -1 targets and empty feedback.
    ''' </summary>
    Sub Calculations()
        ' Each temp matrix is allocated when slot 0 is Nothing, so the Clone calls below always
        ' have an object to copy.
        If IsNothing(game.EditObj.TempValue(0)) Then game.HandyFunctionsObj.RedimTempValue(9999)
        If IsNothing(game.EditObj.TempValueSpecial(0)) Then game.HandyFunctionsObj.RedimTempValueSpecial(0)
        If IsNothing(game.EditObj.TempValueSpecial2(0)) Then game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        If IsNothing(game.EditObj.TempValue2(0)) Then game.HandyFunctionsObj.RedimTempValue2(9999)
        If IsNothing(game.EditObj.TempCameFrom(0)) Then game.HandyFunctionsObj.RedimTempCameFrom()
        If IsNothing(game.EditObj.TempAttack(0)) Then game.HandyFunctionsObj.RedimTempAttack(True)

        Dim temp As MapMatrix2, temp2 As MapMatrix2Coordinate
        Dim tempplus As MapMatrix2Plus6
        temp = game.EditObj.TempValue(0).Clone
        temp2 = game.EditObj.TempCameFrom(0).Clone
        Dim tempss, tempss2 As MapMatrix2
        tempss = game.EditObj.TempValueSpecial(0).Clone
        tempss2 = game.EditObj.TempValueSpecial2(0).Clone

        Dim temp2tmv2 As MapMatrix2
        temp2tmv2 = game.EditObj.TempValue2(0).Clone
        tempplus = game.EditObj.TempAttack(0).Clone

        game.EditObj.dc4_temp_cardtab_cache = False
        Dim j, i, k, m As Integer
        ' j is the hand slot and i is the card id at that slot. The caches are indexed by slot, so
        ' two copies of one card each get their own entry.
        For j = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            cardTargetNumber(j) = 0
            cardFeedbackColor(j) = Color.FromArgb(0, 0, 0, 0)
            cardFeedback(j) = ""
            cardFeedbackShort(j) = ""
            i = game.Data.RegimeObj(game.Data.Turn).ActionCard(j)
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).PreExecuteEvent > -1 Then
                Dim calculated As Integer = 0, calculated2 As Integer = 0
                ' The shared feedback fields are blanked before each pre-event, so text left by
                ' the previous card is never copied into this slot.
                game.EditObj.dc4_card_select_feedback = ""
                game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
                game.EditObj.dc4_card_select_feedback_short = ""

                If game.Data.ActionCardObj(i).AreaSlot > -1 Then
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, j)
                    cardFeedback(j) = game.EditObj.dc4_card_select_feedback
                    cardFeedbackShort(j) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(j) = game.EditObj.dc4_card_select_feedback_Color
                    ' Counts the hexes of map 0 whose AreaCode at the card's slot is positive,
                    ' with both bounds inclusive. For example, three such hexes give
                    ' cardTargetNumber 3, while none gives 0 and a NO TARGET stamp.
                    For k = 0 To game.Data.MapObj(0).MapWidth
                        For m = 0 To game.Data.MapObj(0).MapHeight
                            If game.Data.MapObj(0).HexObj(k, m).AreaCode(game.Data.ActionCardObj(i).AreaSlot) > 0 Then
                                calculated2 += 1
                            End If
                        Next
                    Next
                    ' Marks that a targeting branch ran, so a count of 0 is stored as 0 rather
                    ' than turned into -1.
                    calculated = 1
                ElseIf game.Data.ActionCardObj(i).UnitSelect = True Then
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, j)
                    cardFeedback(j) = game.EditObj.dc4_card_select_feedback
                    cardFeedbackShort(j) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(j) = game.EditObj.dc4_card_select_feedback_Color
                    ' Counts the units whose TempUnitSelectable flag is True after this card's
                    ' pre-event, over all units 0 to UnitCounter.
                    For k = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(k).TempUnitSelectable = True Then

                            calculated2 += 1
                        End If
                    Next
                    calculated = 1
                End If

                If calculated > 0 Then
                    cardTargetNumber(j) = calculated2
                Else
                    cardTargetNumber(j) = -1
                End If
            Else
                cardTargetNumber(j) = -1
            End If
            ' The PP check applies only when the pre-event left no colour, so pre-event feedback
            ' takes precedence. For example, with ResPts 5 and PPCost 10 the slot gets a grey PP
            ' MISSING stamp and explanation.
            If cardFeedbackColor(j).A = 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.ActionCardObj(i).PPCost Then
                    cardFeedbackColor(j) = Color.FromArgb(172, 100, 100, 100)
                    cardFeedbackShort(j) = "PP MISSING"
                    cardFeedback(j) = "You do not have enough Political Points (PP) to play this card."
                End If
            End If
        Next

        'reset temp values
        game.EditObj.dc4_temp_cardtab_cache = False
        ' Puts the snapshots back so the pre-events leave no trace in the temp matrices.
        game.EditObj.TempValue(0) = temp
        game.EditObj.TempCameFrom(0) = temp2
        game.EditObj.TempValueSpecial(0) = tempss
        game.EditObj.TempValueSpecial2(0) = tempss2
        game.EditObj.TempValue2(0) = temp2tmv2
        game.EditObj.TempAttack(0) = tempplus
    End Sub

    ''' <summary>
    ''' After a PLAY CARD press, checks whether slot detailnr still holds the remembered card. If
    ''' the slot is now past the end of the hand or holds another card, the selection is dropped and
    ''' auto-highlight is disabled, so the close-up never shows a different card than the one
    ''' chosen. The caches are not recomputed here; PopUpRefresh does that first.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        If detailnr > -1 And lastActualCard <> -1 Then
            If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
                detailnr = -1
                allowAutoCardSelect = False
            ElseIf game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr) <> lastActualCard Then
                detailnr = -1
                allowAutoCardSelect = False
            End If
            lastActualCard = -1
        End If

        dostuff()
    End Sub

    Sub dostuff()
        ' Old buttons are removed before the redraw adds new ones, and the ids are zeroed so a
        ' stale id cannot match a later click.
        If Info1Id > 0 Then RemoveSubPart(Info1Id) : Info1Id = 0
        If info2id > 0 Then RemoveSubPart(info2id) : info2id = 0
        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY
        ' Area picks are reset on every redraw. The area-card branch of HandleMouseClick requires
        ' AreaX to be -1 and shows an error otherwise.
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        ClearMouse()
        NewBackGroundAndClearAll(w, h)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim r As Rectangle
        r = DrawBackTab(g, w, h, "CARDS", 5)
        ' Mouse data 999 marks the close area, and HandleMouseClick's Select Case handles it.
        AddMouse(r, "CLOSE TAB", "Click here to close this tab. [ESC/F6]", 999)

        ' Keeps a copy of the bare tab background taken before any card is drawn. DrawFrame at the
        ' end uses it for the close-up panel's frame.
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        BackBitmap = OwnBitmap.Clone

        Dim temp As New SimpleList
        Dim i, j, k, m, o, x, y, z, w1 As Integer
        ' Counts the cards per category for categories 1 to 98, leaving out cards with quickButton
        ' 2 or more. The array has at least 99 entries, and categories 0 and 99 or above are never
        ' counted.
        Dim tempcat(Math.Max(98, CInt(game.Data.RuleVar(905)))) As Integer
        For j = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            x = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).ColorScheme * 1000
            x += game.Data.RegimeObj(game.Data.Turn).ActionCard(j)
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).Category > 0 Then
                If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).quickButton < 2 Then
                    If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).Category < 99 Then tempcat(game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).Category) += 1
                End If
            End If
        Next


        ' The category column is drawn only when RuleVar(905) is positive. Category j gets a
        ' 60-pixel band running from y = 60j-40 to 60j+20, with dotted lines between the bands.
        If game.Data.RuleVar(905) > 0 Then
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            drawLineDot(g, 135, 0, 135, 340, Color.White, 1)
            j = 0
            drawLineDot(g, 15, 20, 135, 20, Color.White, 1)
            For j = 1 To game.Data.RuleVar(905)
                ' A category with an empty label gets no band, no thumbnails and no click area.
                If game.Data.TempString(704 + j).Length > 0 Then


                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                    ' At most six thumbnails are drawn per category, although the label shows the
                    ' full count.
                    z = tempcat(j)
                    If z > 6 Then z = 6
                    m = 0
                    ' When no category is chosen yet, the first category that has cards becomes
                    ' current, and its band gets the gradient highlight below.
                    If z > 0 And currentCat < 1 Then currentCat = j
                    If j = currentCat Then
                        DrawBlockGradient(g, 35, -40 + 60 * j, 100, 60, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(96, 255, 255, 255))
                    End If
                    For o = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                        If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).Category = j Then
                            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).quickButton < 2 Then
                                m += 1
                                If m <= z Then
                                    ' Here y holds the horizontal position and w1 the vertical
                                    ' one, matching DrawScaled's argument order. The row of
                                    ' 17-pixel thumbnails is centred on x 70. For example, z=3
                                    ' places them at x 49, 63 and 77, and category 1 puts them at
                                    ' y 35.
                                    y = 70 - z * 7 + m * 14 - 14
                                    w1 = 60 * j - 25
                                    DrawScaled(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).ActionCard(o), -1, 3, False), y, w1, 17, 23, False)
                                End If
                            End If
                        End If
                    Next
                    ' Mouse data 1000+j marks a category click. HandleMouseClick recognises any
                    ' value above 1000 as a category, and HandleMouseMove ignores it.
                    AddMouse(New Rectangle(15, -40 + 60 * j, 120, 60), "Action Card Category " + game.Data.TempString(704 + j), "Click to see all action cards in this category", 1000 + j)

                    ' The label sits below the thumbnails when there are any, and higher in the
                    ' band when the category is empty. For category 1 that is y 61 or y 45.
                    w1 = 60 * j + 1
                    If tempcat(j) < 1 Then
                        w1 = 60 * j - 15
                    End If
                    DrawTextColouredMarcCenter(g, game.Data.TempString(704 + j) + " ( " + tempcat(j).ToString + " )", game.MarcFont5, 75, w1, Color.White)

                    g.SmoothingMode = Drawing2D.SmoothingMode.None
                    drawLineDot(g, 15, 20 + j * 60, 135, 20 + j * 60, Color.White, 1)
                End If
            Next
            ' When no category has any cards, category 1 is used so the card list is not left
            ' unfiltered.
            If currentCat < 1 Then currentCat = 1
        End If

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Collects the slots to draw, with sort key ColorScheme*1000 + card id, so cards group by
        ' colour scheme and then by id. For example, scheme 2 and card 37 give 2037. The groups
        ' stay apart only while card ids are below 1000.
        For j = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).Category = currentCat Or currentCat < 1 Then
                If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).quickButton < 2 Then

                    x = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(j)).ColorScheme * 1000
                    x += game.Data.RegimeObj(game.Data.Turn).ActionCard(j)
                    temp.Add(j, x)

                End If
            End If

        Next
        temp.Sort()

        ' Clamps stale indices left over from a hand that has since shrunk.
        If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then detailnr = -1
        If hovernr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then hovernr = -1

        Dim categoryColumnWidth, closeUpWidth As Integer
        categoryColumnWidth = 150
        closeUpWidth = 250

        Dim maxi As Integer = h - 40
        Dim verticalStep, playercards_maxrow, cardWidth, cardHeight As Integer
        ' Counts how many 190-pixel columns fit between the 150-pixel category column and the
        ' 250-pixel close-up. For example, w 1200 gives (1200-400)/190 = 4.2, so 4 columns.
        playercards_maxrow = Math.Floor((w - (categoryColumnWidth + closeUpWidth)) / 190)
        ' In this layout y is the number of cards stacked per column, and verticalStep is the
        ' step between them. Cards overlap when the step is under the card height.
        y = Math.Ceiling((temp.Counter + 1) / playercards_maxrow) - 0
        If y > 1 Then
            ' Spreads each column over the usable height maxi. For example, h 700 gives maxi 660;
            ' 10 cards in 4 columns stack 3 high, so the step is (660-266)/2-6 = 191.
            verticalStep = (maxi - 266) / (y - 1) - 6
        Else
            verticalStep = 266
        End If
        ' The step is capped at the card height, so cards in a short column never get gaps between
        ' them.
        If verticalStep > 266 Then verticalStep = 266

        cardWidth = 190
        cardHeight = 266

        ' Below a 100-pixel step the cards would overlap too much, so the layout switches to
        ' 105x147 cards and recomputes. For example, 30 cards at w 1200 give 7 columns of 5 and a
        ' step of (660-147)/4-6, about 122.
        If verticalStep < 100 Then
            playercards_maxrow = Math.Floor((w - (categoryColumnWidth + closeUpWidth)) / 105)
            y = Math.Ceiling((temp.Counter + 1) / playercards_maxrow) - 0
            If y > 1 Then
                verticalStep = (maxi - 147) / (y - 1) - 6
            Else
                verticalStep = 147
            End If
            If verticalStep > 147 Then verticalStep = 147
            cardWidth = 105
            cardHeight = 147
        End If
        ' Narrow screens always use the small card size, but keep the step and column math
        ' computed for the chosen layout.
        If game.ScreenWidth < 1600 Then
            cardWidth = 105
            cardHeight = 147
        End If
        ' The cards start to the right of the category column. y starts one step above 5, so the
        ' first increment puts the first card at 5.
        x = 3 + categoryColumnWidth
        y = 5 - verticalStep
        For j = 0 To temp.Counter
            y += verticalStep
            ' Starts a new column, cardWidth to the right, when the card's bottom edge would pass maxi.
            If y > maxi - cardHeight Then
                x += cardWidth
                y = 5
            End If
            ' temp.Id(j) is the hand slot and k is the card id at that slot. The caches use the
            ' slot and ActionCardObj uses the card id.
            k = game.Data.RegimeObj(game.Data.Turn).ActionCard(temp.Id(j))


            ' cardWidth above 105 means the large layout: style 1 draws large cards and style 2 draws
            ' small ones. The selected card, or the hovered one while nothing is selected and
            ' auto-select is allowed, is drawn through Draw instead of DrawSimple.
            If cardWidth > 105 Then
                If temp.Id(j) = detailnr Or (temp.Id(j) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Draw(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, k, -1, 1, False), x, y, 0.2, 0.2, 0.2, 1)

                Else
                    DrawSimple(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, k, -1, 1, False), x, y)
                End If
            Else
                If temp.Id(j) = detailnr Or (temp.Id(j) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Draw(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, k, -1, 2, False), x, y, 0.2, 0.2, 0.2, 1)

                Else
                    DrawSimple(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, k, -1, 2, False), x, y)
                End If
            End If
            ' MouseOver is replaced with an empty string when it is Nothing, so the Length and
            ' EndsWith calls below can run.
            If IsNothing(game.Data.ActionCardObj(k).MouseOver) = True Then game.Data.ActionCardObj(k).MouseOver = ""
            ' A stamp is drawn for zero targets or for any short feedback. Cards with -1 targets
            ' and no short text get neither.
            If cardTargetNumber(temp.Id(j)) = 0 Or cardFeedbackShort(temp.Id(j)).Length > 0 Then
                Dim s As String
                Dim col As Color = cardFeedbackColor(temp.Id(j))
                If cardFeedbackShort(temp.Id(j)).Length > 0 Then
                    s = cardFeedbackShort(temp.Id(j))

                Else
                    ' The generic NO TARGET stamp is used only when the pre-event gave no short
                    ' text, and it is drawn dark and semi-transparent.
                    s = "NO TARGET"
                    col = Color.FromArgb(172, 0, 0, 0)
                End If
                ' An alpha of 0 means the feedback asked for no stamp, even if short text exists.
                If col.A > 0 Then
                    Dim mod1 As Integer
                    mod1 = -60
                    If cardWidth > 105 Then
                        ' The band is a parallelogram rising to the right. For a large card it
                        ' runs from (x, y+90) and (x, y+140) on the left to (x+184, y+90) and
                        ' (x+184, y+40) on the right, matching the -15 degree text.
                        DrawFilledPolygon(g, x, y + 150 + mod1, x, y + 200 + mod1, x + 184, y + 150 + mod1, x + 184, y + 100 + mod1, col.R, col.G, col.B, col.A)
                    Else
                        mod1 = -20
                        DrawFilledPolygon(g, x, y + 75 + mod1, x, y + 100 + mod1, x + 101, y + 75 + mod1, x + 101, y + 50 + mod1, col.R, col.G, col.B, col.A)
                    End If
                    Dim textSize As SizeF
                    textSize = g.MeasureString(s, game.MarcFont1)
                    Dim x22, y22 As Integer
                    If cardWidth > 105 Then
                        x22 = x + 92
                        y22 = y + 153 + mod1
                    Else
                        x22 = x + 50
                        y22 = y + 76 + mod1
                    End If
                    ' Rotates about the text centre by moving the origin there, rotating, and
                    ' moving back. ResetTransform below keeps the rotation from affecting later
                    ' drawing.
                    g.TranslateTransform(x22, y22)
                    g.RotateTransform(-15)
                    g.TranslateTransform(-x22, -y22)
                    If cardWidth > 105 Then
                        textSize = g.MeasureString(s, game.MarcFont1)
                        DrawTextColouredConsole(g, s, game.MarcFont1, x22 - (textSize.Width / 2), y22 - (textSize.Height / 2), Color.WhiteSmoke)
                    Else
                        textSize = g.MeasureString(s, game.MarcFont4)
                        DrawTextColouredConsole(g, s, game.MarcFont4, x22 - (textSize.Width / 2), y22 - (textSize.Height / 2), Color.WhiteSmoke)
                    End If
                    g.ResetTransform()
                End If

            End If
            ' Each card's mouse area carries slot+100, which the move and click handlers turn back
            ' into a slot. A card with no target still gets a tooltip giving the reason, but not
            ' the play hint.
            If cardTargetNumber(temp.Id(j)) = 0 Then
                Dim s As String
                If cardFeedback(temp.Id(j)).Length > 0 Then
                    s = cardFeedback(temp.Id(j))
                Else
                    s = "Card cannot be played at the moment because no target can be found."
                End If

                AddMouse(New Rectangle(x, y, cardWidth, cardHeight), game.Data.ActionCardObj(k).Title, s, temp.Id(j) + 100)

            Else

                Dim s As String = ""

                ' The tooltip combines the card's MouseOver text, the pre-event feedback and the
                ' click hint. One extra blank line is added when MouseOver does not already end
                ' with a newline.
                If cardFeedback(temp.Id(j)).Length > 0 Then
                    s = cardFeedback(temp.Id(j)) + vbNewLine + vbNewLine
                End If
                If game.Data.ActionCardObj(k).MouseOver.Length > 0 Then
                    If game.Data.ActionCardObj(k).MouseOver.EndsWith(vbNewLine) Then
                        AddMouse(New Rectangle(x, y, cardWidth, cardHeight), game.Data.ActionCardObj(k).Title, game.Data.ActionCardObj(k).MouseOver + vbNewLine + s + "Click for close up and play option", temp.Id(j) + 100)
                    Else
                        AddMouse(New Rectangle(x, y, cardWidth, cardHeight), game.Data.ActionCardObj(k).Title, game.Data.ActionCardObj(k).MouseOver + vbNewLine + vbNewLine + s + "Click for close up and play option", temp.Id(j) + 100)
                    End If
                Else
                    AddMouse(New Rectangle(x, y, cardWidth, cardHeight), game.Data.ActionCardObj(k).Title, s + "Click for close up and play option", temp.Id(j) + 100)
                End If
            End If


        Next
        ' The close-up panel sits 240 pixels from the right edge and is 200 pixels wide, inside
        ' the 250 pixels reserved in the layout.
        x = w - 240
        DrawBlockGradient2(g, x, 0, 200, 335, game.MarcCol1, game.MarcCol2)

        Dim showcardfeedback As Integer = -1
        ' A selected card gets the close-up with a play button. Otherwise a hovered card gets a
        ' preview with no button.
        If detailnr > -1 Then
            i = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)

            DrawSimple(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, i, -1, 1, False), x + 10, 10)
            showcardfeedback = detailnr

            If IsNothing(game.Data.ActionCardObj(i).MouseOver) = True Then game.Data.ActionCardObj(i).MouseOver = ""
            If game.Data.ActionCardObj(i).MouseOver.Length > 0 Then
                AddMouse(New Rectangle(x + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(i).MouseOver)
            End If

            ' The enabled button appears when PP covers the cost or the cost is 0. Otherwise a
            ' disabled button appears with an explanation.
            If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost Or game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost = 0 Then
                Info1Id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "Click to play this actioncard", OwnBitmap, x + 50, 280, False, False, 40, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x + 50, 280, 105, 40, 1)
            Else
                info2id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "You dont have the PP to play this card.", OwnBitmap, x + 50, 280, True, False, 40, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x + 50, 280, 105, 40, 1)

            End If
        Else
            If hovernr > -1 Then
                showcardfeedback = hovernr
                i = game.Data.RegimeObj(game.Data.Turn).ActionCard(hovernr)

                DrawSimple(g, game.CustomBitmapObj.DrawActionCardMarc2(game.Data.Turn, i, -1, 1, False), x + 10, 10)
                If game.Data.ActionCardObj(i).MouseOver.Length > 0 Then
                    AddMouse(New Rectangle(x + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(i).MouseOver)
                End If
            End If
        End If

        ' Repeats the selected or hovered card's short-feedback stamp on the close-up, at a
        ' slightly steeper angle.
        If showcardfeedback > -1 Then
            If cardFeedbackShort(showcardfeedback).Length > 0 Then
                Dim s As String
                s = cardFeedbackShort(showcardfeedback)
                Dim col As Color = cardFeedbackColor(showcardfeedback)
                If col.A > 0 Then
                    Dim mod1 As Integer
                    mod1 = -60
                    x = w - 240 + 10
                    y = 10
                    DrawFilledPolygon(g, x, y + 150 + mod1, x, y + 200 + mod1, x + 184, y + 150 + mod1, x + 184, y + 100 + mod1, col.R, col.G, col.B, col.A)
                    Dim textSize As SizeF
                    textSize = g.MeasureString(s, game.MarcFont1)
                    Dim x22, y22 As Integer
                    x22 = x + 92
                    y22 = y + 153 + mod1
                    g.TranslateTransform(x22, y22)
                    g.RotateTransform(-16.5)
                    g.TranslateTransform(-x22, -y22)
                    textSize = g.MeasureString(s, game.MarcFont1)
                    DrawTextColouredConsole(g, s, game.MarcFont1, x22 - (textSize.Width / 2), y22 - (textSize.Height / 2), Color.WhiteSmoke)
                    g.ResetTransform()
                End If
            End If
        End If

        ' Frames the close-up panel using the saved background copy.
        DrawFrame(Me.OwnBitmap, BackBitmap, g, w - 240, 0, 201, 336)
        g.Dispose()
    End Sub


    ''' <summary>
    ''' Buttons are checked first, then mouse areas from the last added backwards, so later areas
    ''' drawn on top win. The edges are excluded by the strict comparisons. TipButton is set only
    ''' for areas whose data is -1 or above.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        Dim i, j As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        For i = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > -1 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Scans the card areas, whose data runs from 100 to 100+ActionCardCounter+100. For example, a
    ''' counter of 5 accepts 100 to 205. Only a change of hovered card triggers a redraw and sets
    ''' the flag. Leaving every card clears the hover, with one redraw.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim i As Integer
        Dim tFound As Boolean
        Dim value As New WindowReturnClass
        value = MyBase.HandleMouseMove(x, y)

        tFound = False
        For i = MouseCounter To 0 Step -1
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        If MouseData(i) >= 100 And MouseData(i) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            ' The same card is still hovered, so nothing is redrawn.
                            If hovernr = MouseData(i) - 100 Then
                                tFound = True
                            Else
                                tFound = True
                                hovernr = MouseData(i) - 100
                                dostuff()
                                value.SetFlag(True)
                            End If
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        If tFound = False Then
            If hovernr > -1 Then
                hovernr = -1
                dostuff()
                value.SetFlag(True)
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Registered as EditObj.MyDelegate before every popup this window opens. It rebuilds the
    ''' caches first, because a played card can change targets and PP, and then lets DoRefresh check
    ''' the selection.
    ''' </summary>
    Public Sub PopUpRefresh()
        Calculations()
        DoRefresh()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, j As Integer
        Dim value As New WindowReturnClass

        For i = MouseCounter To 0 Step -1
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        ' Clicking an unselected card selects it and redraws. Clicking the
                        ' selected card matches no case and falls through to the remaining checks.
                        If MouseData(i) >= 100 And MouseData(i) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            If MouseData(i) - 100 <> detailnr Then
                                detailnr = MouseData(i) - 100
                                dostuff()
                                value.SetFlag(True)
                                Return value
                            End If
                        ElseIf MouseData(i) > 1000 Then
                            detailnr = -1
                            currentCat = MouseData(i) - 1000
                            allowAutoCardSelect = True
                            dostuff()
                            value.SetFlag(True)
                            Return value

                        End If
                        Select Case MouseData(i)
                            ' The close area resets the view mode and returns fixed command pairs
                            ' with the flag set.
                            Case 999
                                game.EditObj.SetViewMode2 = 0
                                value.AddCommand(1, 9)
                                value.AddCommand(7, 12)
                                value.AddCommand(4, 67)
                                value.SetFlag(True)
                                Return value
                        End Select
                    End If
                End If
            End If
        Next


        ' A click inside the window, except the 8-pixel sides and the bottom 24 pixels, is marked
        ' so windows below do not also handle it.
        If x > 8 And x < w - 8 Then
            If y < h - 24 Then
                value.NoMouseClickBelow = True

            End If
        End If

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then


                        Select Case SubPartID(i)
                            Case Info1Id

                                'remember this pointer to later check if the card chosen has been played.
                                lastActualCard = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)

                                Dim cardnr As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)

                                ' Reset before each play. It is set True when a targeting card
                                ' could not open its selection popup and is played directly
                                ' instead.
                                game.EditObj.SkippedPreSelectPopup = False

                                If game.Data.ActionCardObj(cardnr).AreaSlot > -1 Then

                                    ' Area cards need a fresh area pick. dostuff resets AreaX on
                                    ' every redraw, so reaching the else branch means something
                                    ' set it in between.
                                    If game.EditObj.AreaX = -1 Then

                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        ' DoCardSlot is set before the pre-event, so the pre-event
                                        ' knows which slot is being played.
                                        game.EditObj.DoCardSlot = detailnr

                                        Dim temp As MapMatrix2, temp2 As MapMatrix2Coordinate
                                        Dim tempplus As MapMatrix2Plus6
                                        temp = game.EditObj.TempValue(0).Clone
                                        temp2 = game.EditObj.TempCameFrom(0).Clone
                                        Dim tempss, tempss2 As MapMatrix2
                                        tempss = game.EditObj.TempValueSpecial(0).Clone
                                        tempss2 = game.EditObj.TempValueSpecial2(0).Clone

                                        Dim temp2tmv2 As MapMatrix2
                                        temp2tmv2 = game.EditObj.TempValue2(0).Clone
                                        tempplus = game.EditObj.TempAttack(0).Clone

                                        ' Runs the pre-event again to prepare the targets, with
                                        ' the same snapshot and restore of the temp matrices as
                                        ' Calculations.
                                        game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)

                                        'reset temp values
                                        game.EditObj.TempValue(0) = temp
                                        game.EditObj.TempCameFrom(0) = temp2
                                        game.EditObj.TempValueSpecial(0) = tempss
                                        game.EditObj.TempValueSpecial2(0) = tempss2
                                        game.EditObj.TempValue2(0) = temp2tmv2
                                        game.EditObj.TempAttack(0) = tempplus

                                        ' When a hex can be picked, the area fields are cleared,
                                        ' the card's AreaSlot and AreaValue are loaded, and the
                                        ' hex selection popup is requested with PopUpRefresh as
                                        ' its callback. Otherwise control falls through to direct
                                        ' play below.
                                        If game.HandyFunctionsObj.CardSelectHexTestPossible(cardnr, game.Data.ActionCardObj(cardnr).AreaSlot, game.Data.ActionCardObj(cardnr).AreaValue) = True Then
                                            game.FormRef.Cursor = Cursors.Default
                                            game.EditObj.DoCardSlot = detailnr
                                            game.EditObj.HandCard = -1
                                            game.EditObj.AreaSlot = -1
                                            game.EditObj.AreaValue = -1
                                            game.EditObj.AreaX = -1
                                            game.EditObj.AreaY = -1
                                            game.EditObj.AreaMap = -1

                                            game.EditObj.AreaSlot = game.Data.ActionCardObj(cardnr).AreaSlot
                                            game.EditObj.AreaValue = game.Data.ActionCardObj(cardnr).AreaValue
                                            game.EditObj.PopupValue = 1
                                            value.AddCommand(5, 14)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            value.SetFlag(True)
                                            Return value
                                        End If
                                        game.EditObj.SkippedPreSelectPopup = True
                                    Else
                                        MsgBox("Error. Cant have selected an Area X,Y already.")
                                        value.SetFlag(True)
                                        Return value

                                    End If
                                ElseIf game.Data.ActionCardObj(cardnr).UnitSelect = True Then

                                    Dim temp As MapMatrix2, temp2 As MapMatrix2Coordinate
                                    Dim tempplus As MapMatrix2Plus6
                                    temp = game.EditObj.TempValue(0).Clone
                                    temp2 = game.EditObj.TempCameFrom(0).Clone
                                    Dim tempss, tempss2 As MapMatrix2
                                    tempss = game.EditObj.TempValueSpecial(0).Clone
                                    tempss2 = game.EditObj.TempValueSpecial2(0).Clone

                                    Dim temp2tmv2 As MapMatrix2
                                    temp2tmv2 = game.EditObj.TempValue2(0).Clone
                                    tempplus = game.EditObj.TempAttack(0).Clone

                                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)

                                    'reset temp values
                                    game.EditObj.TempValue(0) = temp
                                    game.EditObj.TempCameFrom(0) = temp2
                                    game.EditObj.TempValueSpecial(0) = tempss
                                    game.EditObj.TempValueSpecial2(0) = tempss2
                                    game.EditObj.TempValue2(0) = temp2tmv2
                                    game.EditObj.TempAttack(0) = tempplus

                                    ' Only when a unit can be picked does the popup open.
                                    ' Otherwise the card is played directly below with
                                    ' SkippedPreSelectPopup True.
                                    If game.HandyFunctionsObj.CardSelectUnitTestPossible(cardnr) = True Then
                                        game.EditObj.DoCardSlot = detailnr
                                        game.EditObj.HandCard = -1
                                        game.EditObj.AreaSlot = -1
                                        game.EditObj.AreaValue = -1
                                        game.EditObj.AreaX = -1
                                        game.EditObj.AreaY = -1
                                        game.EditObj.AreaMap = -1
                                        game.EditObj.PopupValue = 3
                                        value.AddCommand(5, 14)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        value.SetFlag(True)
                                        Return value
                                    End If
                                    game.EditObj.SkippedPreSelectPopup = True
                                End If


                                If game.Data.RuleVar(408) > 0 Then 'confirmation
                                    ' The card is played here, and then a result popup is
                                    ' requested with PopUpRefresh as its callback. DoCardSlot is
                                    ' cleared right after PlayCard.
                                    game.EditObj.DoCardSlot = detailnr
                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                    game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)
                                    game.EditObj.DoCardSlot = -1
                                    value.SetFlag(True)
                                    game.EditObj.PopupValue = 21
                                    value.AddCommand(5, 14)
                                    value.SetFlag(True)
                                    Return value
                                Else


                                    ' Records the message count before the play, so new messages
                                    ' can be detected afterwards.
                                    i = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                    game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)
                                    game.EditObj.HandCard = -1
                                    game.EditObj.DoCardSlot = -1

                                    If game.Data.RuleVar(701) > 0 And game.Data.Product >= 6 Then
                                        game.EditObj.udsReturnFromPopup = True
                                    End If

                                    ' A quit requested by the card rebuilds Data and EditObj from
                                    ' scratch and returns commands that leave for the initial
                                    ' menu.
                                    If game.EditObj.DoQuit = True Then
                                        game.Data = New DataClass(25, 25, False)
                                        game.EditObj.DoQuit = False
                                        game.EditObj = New EditClass(game.AppPath + "editobj.txt")
                                        If game.Data.UseAI = 1 Then game.NewAIObj.LastRegime = -1
                                        game.EditObj.ShowInitialMenu = True
                                        value.AddCommand(3, 12)
                                        value.SetFlag(True)
                                        Return value
                                    End If


                                    ' A pending load runs only when the card produced no new
                                    ' messages. FormRef is saved and reassigned around
                                    ' LoadGameNow, so the form reference survives the load.
                                    If Len(game.Data.LoadGame) > 0 And game.Data.RegimeObj(game.Data.Turn).MessCounter <= i Then


                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        Dim tform As Form
                                        tform = game.FormRef
                                        game.HandyFunctionsObj.LoadGameNow()
                                        game.FormRef = tform
                                        game.FormRef.Cursor = Cursors.Default

                                        'allow loadgame function to skip everything away
                                        value.AddCommand(3, 13)
                                        Return value
                                    End If

                                    j = 0

                                    Dim locnr, nr As Integer
                                    ' For each location on the selected map owned by the current
                                    ' regime, every used production slot of the four is checked
                                    ' again. An item that can no longer be produced is cancelled,
                                    ' and its remainder and percent are zeroed. For example, two
                                    ' cancelled lines produce a message starting " 2".
                                    For locnr = 0 To game.Data.LocCounter
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).regime = game.Data.Turn Then
                                            For nr = 0 To 3
                                                If game.Data.LocObj(locnr).Production(nr) > -1 Then
                                                    If game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, game.Data.LocObj(locnr).Production(nr)).result = False Then
                                                        j = j + 1
                                                        game.Data.LocObj(locnr).Production(nr) = -1
                                                        game.Data.LocObj(locnr).ProdPointRemainder(nr) = 0
                                                        game.Data.LocObj(locnr).ProdPercent(nr) = 0
                                                    End If

                                                End If

                                            Next
                                        End If
                                    Next
                                    If j > 0 Then MsgBox(Str(j) + " production lines have been cancelled due to this action card being played.", , "Decisive Campaigns : East")




                                    ' New messages open the message popup at the first new one
                                    ' (i+1), after clearing the area picks. PopUpRefresh is the
                                    ' callback.
                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > i Then
                                        game.EditObj.AreaSlot = -1
                                        game.EditObj.AreaValue = -1
                                        game.EditObj.AreaX = -1
                                        game.EditObj.AreaY = -1
                                        game.EditObj.AreaMap = -1
                                        game.EditObj.PopupValue = 0
                                        game.EditObj.FromMessage = i + 1
                                        value.AddCommand(5, 14)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        value.SetFlag(True)
                                        Return value
                                    End If
                                    ' With no popup to show, the window refreshes at once, and
                                    ' DoRefresh drops the selection if the played card left the
                                    ' slot.
                                    DoRefresh()
                                    value.SetFlag(True)
                                    Return value
                                End If


                            ' Any other button, including the disabled PLAY CARD button, returns
                            ' without setting the flag.
                            Case Else

                                Return value
                        End Select


                    End If
                End If
            Next
        End If


        ' Nothing was hit, so the flag is cleared.
        value.SetFlag(False)
        Return value
    End Function

End Class
