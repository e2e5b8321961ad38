''' <summary>
''' Shows the result window for the combat held in game.TempCombat and lets the player step,
''' autoplay or close it. dostuff rebuilds the whole picture on every call: it removes the previous
''' buttons, draws the header art and roundels, and tallies units and individuals into per-row and
''' per-type arrays. It then draws either the graphic rows (showdetail 0) or a monospaced textual
''' table, and adds the buttons that fit the battle's state. HandleMouseClick and HandleKeyup turn
''' buttons and SPACE/ESC into DoRound, autoplay, view switches, popups, or closing through
''' EndTheBattle, while handleTimer runs paced rounds and also closes quick intercept battles.
''' Round-0 averages are stored in game.EditObj so that later redraws and new instances can show
''' them, and PopUpRefresh is installed as the follow-up after card popups.
''' </summary>
Public Class CombatResultWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Subpart ids, where 0 means the part is not present. showdetail is 0 for the graphic view and
    ''' 1 for the textual view.
    ''' </summary>
    Private okid, tbacknr, typeid, oktextid, detailid, noteid, note2id, cloudid, Pic1Id, TAid, showdetail As Integer
    ''' <summary>
    ''' Time of construction or of the last round. handleTimer measures its 250 ms pacing from here,
    ''' and a manual NEXT ROUND resets it, so a timer round never follows a click immediately.
    ''' </summary>
    Private lasttime As Date
    ''' <summary>
    ''' Copied from game.EditObj.FromMessage when the window is built.
    ''' </summary>
    Private FromMessage As Integer
    ''' <summary>
    ''' Set to False before each simulated button press in HandleKeyup. If it is True once OK has
    ''' been pressed on an ended battle, HandleKeyup returns the click result without adding its own
    ''' fallback close commands.
    ''' </summary>
    Private ForwardKey As Boolean
    Private LastDrawAfterEnd As Boolean
    ''' <summary>
    ''' Window height given to the first constructor. dostuff uses it for the background, the frame,
    ''' the bottom separator at Hn - 50 and the button row at Hn - 40.
    ''' </summary>
    Private Hn As Integer

    ''' <summary>
    ''' Subpart id of the DynamicArea that holds the textual table. dostuff removes it on every
    ''' pass, so the table is rebuilt from scratch whenever the textual view is redrawn.
    ''' </summary>
    Private resolveId As Integer
    ''' <summary>
    ''' Round-0 averages per side, index 1 attacker and 0 defender.
    ''' </summary>
    Private StartRdn(1), StartEntr(1), StartMor(1), StartXp(1) As Integer
    ''' <summary>
    ''' Ids of the AUTOPLAY and NEXT ROUND buttons. They are only created while the battle runs and
    ''' the player steps manually, and HandleKeyup checks them for &gt; 0 before simulating a click
    ''' on them.
    ''' </summary>
    Private playId, roundId As Integer
    ''' <summary>
    ''' Set by the AUTOPLAY click. From then on handleTimer drives the rounds and dostuff no longer
    ''' adds the stepping buttons, so the flag is one-way for the life of this window.
    ''' </summary>
    Private playBattle As Boolean
    ''' <summary>
    ''' Id of the BAT.REP button. It exists only after the battle has ended and the attacker's
    ''' battle report holds at least one step.
    ''' </summary>
    Private batRepButId As Integer

    ''' <summary>
    ''' Reads the stored textual/graphic choice, clears any pending action card slot and the
    ''' intercept/break-contact timer flags, then draws.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal thn As Integer)
        ' The base window is 1010 wide and thn high, matching the 1010 × Hn background and frame
        ' that dostuff draws.
        MyBase.New(tGame, 1010, thn, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        ' Copied here so the value the window opened with is kept, even if EditObj.FromMessage
        ' changes later, for example when EndTheBattle opens the message popup.
        Me.FromMessage = tGame.EditObj.FromMessage
        ' Because lasttime starts now, the first timer-driven round cannot fire until 250 ms after
        ' the window opens.
        Me.lasttime = Now
        Me.Hn = thn

        ' EndTheBattle plays a card only if DoCardSlot is set again after this point.
        game.EditObj.DoCardSlot = -1

        ' CombatTextual is Boolean, and CInt(True) is -1 in Visual Basic, so showdetail is 0 or -1
        ' here. Every test compares showdetail with 0 only, so -1 selects the textual view just as
        ' 1 does after a click.
        Me.showdetail = CInt(game.EditObj.CombatTextual)

        ' Both battle timer flags start cleared for this window, so neither an intercept-fire nor
        ' a break-contact state carries over from earlier.
        game.EditObj.battleTimerInterceptFire = False
        game.EditObj.battleTimerBreakCloseContact = False

        ' The content is drawn straight away, so the window is complete before its first paint and
        ' before any timer tick.
        Me.dostuff()

    End Sub

    ''' <summary>
    ''' Builds the window at height 700 without drawing any content; dostuff is not called.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tUseWidth As Integer, ByVal tUseHeight As Integer)

        ' This constructor draws nothing and sets no Hn, lasttime or showdetail. Those fields keep
        ' their defaults until dostuff or a handler runs.
        MyBase.New(tGame, 1010, 700, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        ' The same two timer flags are cleared here as in the main constructor.
        game.EditObj.battleTimerInterceptFire = False
        game.EditObj.battleTimerBreakCloseContact = False

    End Sub

    ''' <summary>
    ''' Subparts are tested before mouse regions, and the first hit wins. Bounds are exclusive on
    ''' every edge, and MouseData &gt; 0 marks the tip as a button tip.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i, j As Integer

        ' The base handler runs first. A hit on a subpart or a mouse region below overwrites the
        ' tip fields it set.
        MyBase.HandleToolTip(x, y)

        ' SubPartCounter is -1 when no subpart exists, for example before dostuff has added any
        ' button.
        If Me.SubPartCounter > -1 Then
            For i = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
                    If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then
                        ' The coordinates are passed relative to the part, so a part can choose
                        ' its description by where the pointer sits inside it.
                        Me.SubPartList(i).DescriptInfo(x - Me.SubPartX(i), y - Me.SubPartY(i))

                        ' The string comparison fails for an empty description, so a part without
                        ' text lets the search go on to later parts and to the mouse regions.
                        If Me.SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = Me.SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next i
        End If

        ' The mouse regions are the AddMouse calls made in dostuff (markers, dice, recon, hidden
        ' troops, structural points). ClearMouse at the start of dostuff drops the old ones, so
        ' only regions from the latest drawing are hit here.
        For j = 0 To Me.MouseCounter
            If x > Me.MouseRect(j).X And x < Me.MouseRect(j).X + Me.MouseRect(j).Width Then
                If y > Me.MouseRect(j).Y And y < Me.MouseRect(j).Y + Me.MouseRect(j).Height Then

                    If Me.MouseData(j) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    ' Mouse regions supply both a title and a text, unlike subparts, which set an
                    ' empty title.
                    game.EditObj.TipTitle = Me.MouseTitle(j)
                    game.EditObj.TipText = Me.MouseText(j)
                    Exit Sub
                End If
            End If
        Next j

    End Sub

    ''' <summary>
    ''' Returns the panel heading from CombatType and BattleEnded (0 ongoing, 1 attacker won, 2
    ''' defender held, 3 standoff, per the labels). Combat types not listed leave text as Nothing.
    ''' </summary>
    Public Function GetCombatDescription() As String

        Dim attackerState As Integer
        Dim ui As Integer
        Dim text As String

        ' attackerState is 0 with no attacking units, 1 when every attacker has retreated or died,
        ' and 2 when at least one is still active. With 1, a defender hold reads as running out of
        ' AP.
        attackerState = 0
        For ui = 0 To game.TempCombat.UCounter
            If game.TempCombat.UList(ui).Uattacker = 1 Then
                If attackerState = 0 Then
                    attackerState = 1
                End If
                ' Once some attacker is found with URetreat and UDead both 0, the state stays 2.
                ' Only the first attacker can move it from 0 to 1, so a later dead attacker never
                ' lowers it.
                If game.TempCombat.UList(ui).URetreat = 0 And game.TempCombat.UList(ui).UDead = 0 Then
                    attackerState = 2
                End If
            End If
        Next ui

        ' CombatType 11 uses ambush labels. With BattleEnded 2 and every attacker retreated or
        ' dead, "OUT OF AP" replaces the success label.
        If game.TempCombat.CombatType = 11 Then

            If game.TempCombat.BattleEnded = 0 Then
                text = "AMBUSH ONGOING"
            ElseIf game.TempCombat.BattleEnded = 1 Then
                text = "AMBUSH FAILED"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                text = "AMBUSH SUCCES"
                If attackerState = 1 Then
                    text = "AMBUSH OUT OF AP"
                End If
            ElseIf game.TempCombat.BattleEnded = 3 Then
                text = "STANDOFF"
            End If

        ElseIf game.TempCombat.CombatType = 1 Or game.TempCombat.CombatType = 2 Or game.TempCombat.CombatType = 10 _
            Or game.TempCombat.CombatType = 9 Then

            ' Combat types 1, 2, 9 and 10 share the general battle labels. The defender-held case
            ' turns into "ATTACK OUT OF AP" when no attacker remains active.
            If game.TempCombat.BattleEnded = 0 Then
                text = "BATTLE ONGOING"
            ElseIf game.TempCombat.BattleEnded = 1 Then
                text = "ATTACKER WON"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                text = "DEFENDER HELD"
                If attackerState = 1 Then
                    text = "ATTACK OUT OF AP"
                End If
            ElseIf game.TempCombat.BattleEnded = 3 Then
                text = "STANDOFF"
            End If

        ElseIf game.TempCombat.CombatType = 3 Or game.TempCombat.CombatType = 4 Then

            ' For types 3 and 4, InterceptFire chooses between intercept labels and bombardment
            ' labels. Every ended state (1 to 3) reads the same within each kind.
            If game.TempCombat.InterceptFire = True Then
                If game.TempCombat.BattleEnded = 0 Then
                    text = "INTERCEPT FIRE"
                ElseIf game.TempCombat.BattleEnded = 1 Then
                    text = "INTERCEPT FIRE ENDED"
                ElseIf game.TempCombat.BattleEnded = 2 Then
                    text = "INTERCEPT FIRE ENDED"
                ElseIf game.TempCombat.BattleEnded = 3 Then
                    text = "INTERCEPT FIRE ENDED"
                End If
                ' "(bcf)" is appended to whichever intercept label was chosen. If BattleEnded lies
                ' outside 0 to 3, text is still Nothing, and Nothing & "(bcf)" yields just
                ' "(bcf)".
                If game.TempCombat.breakContactFire = True Then
                    text = text & "(bcf)"
                End If
            Else
                If game.TempCombat.BattleEnded = 0 Then
                    text = "ARTILLERY BOMBARDMENT"
                ElseIf game.TempCombat.BattleEnded = 1 Then
                    text = "END OF BOMBARDMENT"
                ElseIf game.TempCombat.BattleEnded = 2 Then
                    text = "END OF BOMBARDMENT"
                ElseIf game.TempCombat.BattleEnded = 3 Then
                    text = "END OF BOMBARDMENT"
                End If

            End If

        ElseIf game.TempCombat.CombatType = 5 Or game.TempCombat.CombatType = 6 Then

            ' Types 5 and 6 share the airstrike labels, and every ended state reads "END OF
            ' AIRSTRIKE".
            If game.TempCombat.BattleEnded = 0 Then
                text = "AIRSTRIKE"
            ElseIf game.TempCombat.BattleEnded = 1 Then
                text = "END OF AIRSTRIKE"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                text = "END OF AIRSTRIKE"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                text = "END OF AIRSTRIKE"
            End If

        ElseIf game.TempCombat.CombatType = 13 Then

            ' Type 13 uses the air recon labels in the same way.
            If game.TempCombat.BattleEnded = 0 Then
                text = "AIRRECON"
            ElseIf game.TempCombat.BattleEnded = 1 Then
                text = "END OF AIRRECON"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                text = "END OF AIRRECON"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                text = "END OF AIRRECON"
            End If

        End If

        ' dostuff draws this heading centred under the round number, at y 75.
        Return text

    End Function

    ''' <summary>
    ''' Rebuilds the window's bitmap, mouse regions and buttons from game.TempCombat, and is called
    ''' again after each round, view switch, autoplay click and card popup. The order matters: old
    ''' subparts and regions are removed first, then the counts are gathered, then the chosen view
    ''' is drawn, and the buttons come last so their ids match what is on screen. It reads and
    ''' writes the Start* fields and game.EditObj.Start*, so round 0 must be drawn once for later
    ''' rounds to show initial averages.
    ''' </summary>
    Public Sub dostuff()

        ' Indexed (side, row), with side 1 for attacker and 0 for defender. They hold each listed
        ' unit's number and its index in TempCombat.UList.
        Dim rowUnitNr(,), rowUnitListNr(,) As Object
        ' Indexed (side, row, slot, state) and filled with per-state counts of individuals.
        Dim stateCounts(,,,) As Object
        ' Indexed (side, visible row, slot) and filled with subformation numbers. A value of -1
        ' marks an empty slot.
        Dim sfnrs(,,) As Integer
        Dim i3, i4, i5, un, uis, tt, ii, n5, row, lastRow, state, nt, nAtt, nDef As Integer
        Dim text As String
        Dim paneltext As String = ""
        Dim ui As String
        Dim name, t, j3, krachts, krachtd, krachtm, krachtr, krachtx, estsize As Integer
        Dim strL, strR As Coordinate
        Dim b As Graphics
        Dim msize As SizeF
        Dim sfSprite, t1, t1o, imodx, imodxo, tot_a3, tot_d3, fnd, sft, v_cur, reinft As Integer
        Dim imap, imap2, imgx_w, imod, icount, strT, s1, s2, cntAtt, cntDef As Integer
        Dim r_a2, g_a2, b_a2 As Integer
        Dim defenderNoticeShown, attackerNoticeShown As Boolean
        Dim absfrom, absto, ipart As Single
        Dim bm As Bitmap
        Dim i7 As Drawing2D.Matrix
        Dim typelist As SimpleList
        Dim armyloss1() As Integer
        Dim newsortR(,), newsortX(,), newsortL(,), newsorty(,) As Integer
        Dim newsortDR(), newsortDXp(), newsortDM(), newsortDE(), newsortD(), newsortM(), newsortE(), startX() As Integer

        ' dostuff reruns after every round and mode change. Each button from the previous pass is
        ' removed and its id reset to 0, which elsewhere means "not present".
        If Me.batRepButId > 0 Then
            Me.RemoveSubPart(Me.batRepButId)
            Me.batRepButId = 0
        End If

        If Me.okid > 0 Then
            Me.RemoveSubPart(Me.okid)
            Me.okid = 0
        End If
        If Me.typeid > 0 Then
            RemoveSubPart(Me.typeid)
            Me.typeid = 0
        End If
        If Me.TAid > 0 Then
            RemoveSubPart(Me.TAid)
            Me.TAid = 0
        End If
        If Me.detailid > 0 Then
            Me.RemoveSubPart(Me.detailid)
            Me.detailid = 0
        End If
        If Me.resolveId > 0 Then
            Me.RemoveSubPart(Me.resolveId)
            Me.resolveId = 0
        End If
        If Me.roundId > 0 Then
            Me.RemoveSubPart(Me.roundId)
            Me.roundId = 0
        End If
        If Me.playId > 0 Then
            Me.RemoveSubPart(Me.playId)
            Me.playId = 0
        End If

        ' Every tooltip region from the previous drawing is dropped here. The drawing below
        ' re-adds the regions for the rows now visible.
        ClearMouse()

        ' The background is reset to 1010 × Hn before anything is drawn, so nothing from the
        ' previous round shows through.
        Me.NewBackGroundAndClearAll(1010, Hn, -1)

        ' Every draw below goes through this Graphics object. Each mirrored draw resets its
        ' transform afterwards, so later draws are not flipped.
        b = Graphics.FromImage(Me.OwnBitmap)

        DrawMod.DrawMessFrame(Me.OwnBitmap, b, 0, 0, 1010, Hn, -1)


        ' BackBitmap is taken after the frame but before any content, so it holds the bare frame.
        Me.BackBitmap = CType(Me.OwnBitmap.Clone, Bitmap)

        ' The header art is placed at 180,10, with two 140 px rules at y 105 under the left and
        ' right halves of the header.
        bm = BitmapStore.GetBitmap(game.COMBATART2, 0)
        DrawMod.DrawSimple(b, bm, 180, 10)
        DrawMod.DrawBlock(b, 249, 105, 140, 2, game.MarcCol4.R, game.MarcCol4.G, game.MarcCol4.B, game.MarcCol4.A)
        DrawMod.DrawBlock(b, 608, 105, 140, 2, game.MarcCol4.R, game.MarcCol4.G, game.MarcCol4.B, game.MarcCol4.A)

        ' With no combat, only an OK button is shown.
        If IsNothing(game.TempCombat) Then

            ' The OK button sits at x 580, y Hn - 40 and is 100 × 20, the same spot it takes after
            ' an ended battle without a report.
            Me.okid = Me.AddSubPart(New TextButtonPartClass("OK", 100, "Click to return to main screen." & vbCrLf & "Or press SPACE/ESC instead.", OwnBitmap, 580, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 580, Me.Hn - 40, 100, 20, 1)

            ' Leaving here skips every read of TempCombat below, which would otherwise fail on
            ' Nothing.
            Exit Sub

        Else

            ' RuleVar(701) > 0 draws whole roundels, with the defender's mirrored at the right
            ' edge. Otherwise the attacker uses the left half (0-65) and the defender the right
            ' half (65-130) of its sprite, scaled from 65 × 135 to 41 × 82.
            If game.Data.RuleVar(701) > 0 Then

                ' rotated roundels and info
                If game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1 Then
                    bm = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                    ' The attacker roundel is drawn unmirrored at the top left corner.
                    DrawMod.DrawSimple(b, bm, 5, 5)
                End If

                ' A DefenderRegime of -1 means there is no defending regime, so no defender
                ' roundel is drawn and RegimeObj is never indexed with -1.
                If game.TempCombat.DefenderRegime > -1 Then
                    If game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1 Then

                        Dim iw, ix, iy As Integer
                        iw = BitmapStore.GetWidth(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                        ' The icon's right edge is kept 15 px inside the 1010 px window. With iw
                        ' 95, ix is 1010 - 110 = 900.
                        ix = 1010 - (iw + 15)
                        iy = 5
                        i7 = New Drawing2D.Matrix
                        i7.Scale(-1, 1)
                        ' This mirrors about the icon's centre. With iw = 95 and ix = 900, x
                        ' 900..995 maps to 995..900, so the icon stays in place but is flipped.
                        i7.Translate(-(2 * ix + iw), 0)
                        b.Transform = i7

                        bm = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                        DrawMod.DrawSimple(b, bm, ix, iy)

                        ' Without this reset, every later draw on b would be mirrored.
                        b.ResetTransform()

                    End If
                End If

            Else

                If game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1 Then
                    bm = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                    ' The left 65 px of the roundel sprite are scaled into a 41 × 82 slot at
                    ' 349,45, just left of the header art.
                    Dim rect1 As New Rectangle(0, 0, 65, 135)
                    Dim rect2 As New Rectangle(349, 45, 41, 82)
                    DrawMod.DrawSimplePart2(b, bm, rect1, rect2)
                End If

                ' AndAlso short-circuits, so a DefenderRegime of -1 never reaches RegimeObj.
                If game.TempCombat.DefenderRegime > -1 AndAlso game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1 Then

                    bm = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    Dim rect1 As New Rectangle(65, 0, 65, 135)
                    ' The defender half goes into the matching slot at 619,45, on the right side
                    ' of the header.
                    Dim rect2 As New Rectangle(619, 45, 41, 82)

                    DrawMod.DrawSimplePart2(b, bm, rect1, rect2)

                End If

            End If

            ' The centre header art is drawn after the roundels, so it paints over them wherever
            ' they overlap.
            bm = BitmapStore.GetBitmap(game.COMBATART1, 0)
            DrawMod.DrawSimple(b, bm, 362, 0)

            ' Str puts a leading space before non-negative numbers. Trim removes it, so the
            ' measured width matches the drawn digits and the centring is exact.
            text = Trim(Str(game.TempCombat.CombatRound))

            msize = b.MeasureString(text, game.MarcFont1)
            ' The round number is centred on x = 502 (462 + 40). The description below is centred
            ' on the same x (397 + 105).
            DrawMod.DrawTextColouredMarc(b, text, game.MarcFont1, 462 + (40 - msize.Width / 2), 40, Color.White, False)

            ' paneltekst
            text = GetCombatDescription()

            ' The description is measured in MarcFont4, the font it is drawn in, so its centre
            ' lands on x 502.
            msize = b.MeasureString(text, game.MarcFont4)
            DrawMod.DrawTextColouredMarc(b, text, game.MarcFont4, 397 + (105 - msize.Width / 2), 75, Color.White, False)

            'Attacker troops

            ReDim rowUnitNr(1, 99)
            ' Each side gets rows 0 to 99, so the arrays hold up to 100 units per side.
            ReDim rowUnitListNr(1, 99)

            ' The slot dimension runs 0 to 8, but only slots 0 to 7 are ever written.
            ReDim sfnrs(1, 99, 8)
            ' The last index is the state: 0 fighting, 1 retreated, 2 lost.
            ReDim stateCounts(1, 99, 8, 2)

            ' Each of these counters starts at -1 and ends as the last filled index, so -1
            ' afterwards means that category is empty.
            nAtt = -1
            nDef = -1
            krachtd = -1
            krachts = -1
            ' n5 is the pass number: 1 for units with UfbmRoundEnter > 0, and 2 for the rest.
            n5 = 1

            ' Two passes over the combat units. Pass 1 takes units with UfbmRoundEnter > 0 and
            ' pass 2 the rest, so units arriving in Fire Brigade Mode fill the top rows of each
            ' side.
            Do Until n5 > 2
                For un = 0 To game.TempCombat.UCounter
                    If (game.TempCombat.UList(un).UfbmRoundEnter > 0 And n5 = 1) Or (game.TempCombat.UList(un).UfbmRoundEnter <= 0 And n5 = 2) Then

                        ' fnd is declared Integer, so True stores -1. Later tests such as fnd =
                        ' True compare against -1 as well, so the value acts as a Boolean flag.
                        fnd = True
                        ' With RuleVar(431) on, an enemy unit is listed only if one of its
                        ' individuals is visible by this round, the unit is spotted, or fog of war
                        ' is off. Units of the regime whose turn it is always pass.
                        If game.Data.RuleVar(431) > 0 And game.Data.UnitObj(game.TempCombat.UList(un).UNr).Regime <> game.Data.Turn Then
                            fnd = False
                            For tt = 0 To game.TempCombat.ICounter

                                If game.TempCombat.IList(tt).IUlistNr = un Then
                                    If game.TempCombat.IList(tt).IvisibleFromRound <= game.TempCombat.CombatRound Then
                                        fnd = True
                                    End If
                                End If

                            Next tt
                            If game.Data.UnitObj(game.TempCombat.UList(un).UNr).Spotted = True Then
                                fnd = True
                            End If

                            If game.Data.FOWOn = False Then
                                fnd = True
                            End If

                        End If
                        ' krachts/krachtd count every unit of a side, hidden or not, and index
                        ' rowUnitNr (unit number) and rowUnitListNr (combat list index). nAtt/nDef count only
                        ' visible units and index sfnrs. The drawing loop uses the same row number
                        ' for both sets.
                        If game.TempCombat.UList(un).Uattacker = 1 Then
                            krachts = krachts + 1
                            rowUnitNr(1, krachts) = game.TempCombat.UList(un).UNr
                            rowUnitListNr(1, krachts) = un
                        Else
                            krachtd = krachtd + 1
                            rowUnitNr(0, krachtd) = game.TempCombat.UList(un).UNr
                            rowUnitListNr(0, krachtd) = un
                        End If

                        If fnd = True Then
                            If game.TempCombat.UList(un).Uattacker = 1 Then

                                nAtt = nAtt + 1
                                ' j3 is the unit number, used to read the unit's subformation
                                ' list.
                                j3 = game.TempCombat.UList(un).UNr
                                For tt = 0 To 7
                                    sfnrs(1, nAtt, tt) = -1
                                Next tt

                                ' At most eight subformation slots (0-7) are kept per unit. Unused
                                ' slots stay -1, which every later loop treats as empty.
                                For tt = 0 To Math.Min(7, game.Data.UnitObj(j3).SFCount)
                                    ' SFCount is used as the last index, so a unit with SFCount 2
                                    ' fills slots 0 to 2.
                                    name = game.Data.UnitObj(j3).SFList(tt)
                                    sfnrs(1, nAtt, tt) = name
                                Next tt

                            Else
                                ' Defender rows mirror the attacker case and are written into side
                                ' 0.
                                nDef = nDef + 1
                                j3 = game.TempCombat.UList(un).UNr
                                For tt = 0 To 7
                                    sfnrs(0, nDef, tt) = -1
                                Next tt
                                For tt = 0 To Math.Min(7, game.Data.UnitObj(j3).SFCount)
                                    name = game.Data.UnitObj(j3).SFList(tt)
                                    sfnrs(0, nDef, tt) = name
                                Next tt
                            End If
                        End If

                    End If
                Next un
                ' After pass 2, n5 is 3 and the loop ends. Every unit has then been tested exactly
                ' once per pass.
                n5 += 1
            Loop

            ' Tally each individual into stateCounts(side, row, slot, state). State 0 means still
            ' fighting, 1 retreated or retreating, 2 killed or capitulated. Capitulation is tested
            ' first, so it counts as a loss even when the individual also retreated.
            For i5 = 0 To game.TempCombat.ICounter

                If game.TempCombat.IList(i5).ICapitulate = True Then
                    state = 2
                ElseIf game.TempCombat.IList(i5).IRetreated = 0 And game.TempCombat.IList(i5).IKilled = 0 Then
                    state = 0
                ElseIf (game.TempCombat.IList(i5).IRetreated > 0 Or (game.TempCombat.IList(i5).IRetreat > 0 And game.TempCombat.IList(i5).IRetreatMode <> 2)) And _
                    game.TempCombat.IList(i5).IKilled = 0 Then
                    ' A pending retreat (IRetreat > 0) already counts as retreated, unless
                    ' IRetreatMode is 2.
                    state = 1
                ElseIf game.TempCombat.IList(i5).IKilled > 0 Then
                    state = 2
                Else
                    state = 1
                End If

                ' IAttacker picks the side: 1 is attacker and 0 is defender. lastRow limits the
                ' row search to the rows filled for that side.
                nt = game.TempCombat.IList(i5).IAttacker
                If nt = 0 Then lastRow = krachtd
                If nt = 1 Then lastRow = krachts

                fnd = True
                If game.Data.RuleVar(431) > 0 Then
                    fnd = False

                    ' An individual is visible once IvisibleFromRound has been reached, or when
                    ' its unit belongs to the regime whose turn it is.
                    If game.TempCombat.IList(i5).IvisibleFromRound <= game.TempCombat.CombatRound Then
                        fnd = True
                    ElseIf game.Data.UnitObj(game.TempCombat.UList(game.TempCombat.IList(i5).IUlistNr).UNr).Regime = game.Data.Turn Then
                        fnd = True
                    Else
                        fnd = False
                    End If

                End If

                If game.Data.FOWOn = False Then
                    fnd = True
                End If

                If fnd Then

                    ' An individual is matched to a row by unit number and to a slot by
                    ' subformation number. One whose unit or subformation is not among the listed
                    ' rows is not counted here.
                    For row = 0 To lastRow
                        ' The row is found by unit number, not by combat list index, so an
                        ' individual counts in every row whose unit number matches.
                        If rowUnitNr(nt, row) = game.TempCombat.IList(i5).IUnr Then
                            For ii = 0 To 7
                                If sfnrs(nt, row, ii) = game.TempCombat.IList(i5).ISFNr Then
                                    ' stateCounts is an Object array, so unset cells are Nothing. The
                                    ' late-bound + treats Nothing as 0 and CInt later turns it
                                    ' into 0, so the cells need no explicit zeroing.
                                    stateCounts(nt, row, ii, state) = stateCounts(nt, row, ii, state) + 1
                                End If
                            Next ii

                        End If

                    Next row

                End If

            Next i5

            ' These arrays are indexed (subformation type, side) and feed only the textual table.
            ReDim newsortR(game.Data.SFTypeCounter, 1)
            ReDim newsortX(game.Data.SFTypeCounter, 1)
            ReDim newsortL(game.Data.SFTypeCounter, 1)
            ReDim newsorty(game.Data.SFTypeCounter, 1)
            ' These are per-side totals, index 1 attacker and 0 defender. DR, DXp, DM and DE hold
            ' current readiness, experience, morale and entrenchment. D, M and E hold PowerPts for
            ' killed, retreating and present individuals.
            ReDim newsortDR(1)
            ReDim newsortDXp(1)
            ReDim newsortDM(1)
            ReDim newsortDE(1)
            ReDim newsortD(1)
            ReDim newsortM(1)
            ReDim newsortE(1)
            ReDim startX(1)


            ' Only Product 6 computes recon-based size estimates. Elsewhere newsorty stays 0, and
            ' the textual table adds nothing for unseen troops.
            If game.Data.Product = 6 Then
                ' extra for current reconhex
                For un = 0 To game.TempCombat.UCounter

                    ' The estimates are built per unit, so the recon class can differ from unit to
                    ' unit.
                    j3 = game.TempCombat.UList(un).UNr

                    ' Recon class 3 means exact numbers: own units, before round 1, or fog of war
                    ' off. Otherwise GetReconMinusHide returns a class in x and a margin in y.
                    If game.Data.UnitObj(j3).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                        strL.x = 3
                    Else
                        ' GetReconMinusHide returns a Coordinate used as a pair: x is the recon
                        ' class and y the margin that sets the spread below.
                        strL = game.HandyFunctionsObj.GetReconMinusHide(j3, game.Data.Turn, False)
                    End If

                    ' Unlike sfnrs, this loop is not capped at eight slots, so every subformation
                    ' of the unit adds to its type's estimate.
                    For tt = 0 To game.Data.UnitObj(j3).SFCount
                        name = game.Data.UnitObj(j3).SFList(tt)
                        ' t is the subformation type, which is the first index of newsorty.
                        t = game.Data.SFObj(name).Type
                        krachtm = -1

                        krachtm = game.Data.SFObj(name).Qty

                        ' Enemy quantities under fog: class 2 gives a randomised estimate, and any
                        ' class below 2 gives 0.
                        If strL.x < 3 AndAlso game.Data.FOWOn = True And game.Data.UnitObj(j3).Regime <> game.Data.Turn Then

                            If strL.x = 2 Then

                                game.HandyFunctionsObj.RandomizeForUnit(j3, name)

                                ' The factor is drawn from [absfrom, 2 - absfrom), centred on 1.
                                ' With y = 5 and RuleVar(56) - RuleVar(55) = 10, absfrom is 0.5
                                ' and the factor lies in [0.5, 1.5), so a Qty of 8 shows as 4 to
                                ' 11. A larger margin narrows the spread.
                                absfrom = strL.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                absto = (1 - absfrom) * 2
                                ipart = Rnd() * absto + absfrom

                                ' Int floors the estimate. A class-2 estimate is never below 1, so
                                ' a present subformation never shows as empty.
                                krachtm = Int(ipart * krachtm)
                                If krachtm < 1 Then
                                    krachtm = 1
                                End If

                                ' Randomize() with no argument reseeds Rnd from the system timer
                                ' once this estimate is drawn.
                                Randomize()
                            Else
                                ' Below class 2 the subformation adds nothing to the estimate.
                                krachtm = 0
                            End If

                        End If

                        ' newsorty sums estimated quantities per subformation type and side (1
                        ' attacker, 0 defender). The textual table uses it to pad the initial
                        ' count with troops not yet seen.
                        newsorty(t, game.TempCombat.UList(un).Uattacker) = newsorty(t, game.TempCombat.UList(un).Uattacker) + krachtm

                    Next tt
                Next un


            End If

            ' imap counts surviving attacker individuals and imap2 surviving defender ones. They
            ' are the divisors for the averages.
            imap = 0
            imap2 = 0

            newsortDR(0) = 0
            newsortDR(1) = 0

            newsortDXp(0) = 0
            newsortDXp(1) = 0

            newsortDM(0) = 0
            newsortDM(1) = 0

            newsortDE(0) = 0
            newsortDE(1) = 0

            newsortD(0) = 0
            newsortD(1) = 0

            newsortM(0) = 0
            newsortM(1) = 0

            newsortE(0) = 0
            newsortE(1) = 0

            startX(0) = 0
            startX(1) = 0

            ' Without this ReDim, a second round-0 redraw would add the same individuals onto the
            ' sums from the previous call.
            ReDim StartRdn(1), StartEntr(1), StartMor(1), StartXp(1)

            ' Per-type tallies for the textual table: newsortR killed, newsortX retreating,
            ' newsortL still present. newsortD/M/E sum PowerPts over the same three groups.
            For tt = 0 To game.TempCombat.ICounter

                ' nt is the side and sft the subformation type, which together index the newsort
                ' arrays.
                nt = game.TempCombat.IList(tt).IAttacker
                sft = game.TempCombat.IList(tt).ISFType

                fnd = True
                If game.Data.RuleVar(431) > 0 Then
                    ' Here only enemy individuals can be hidden. An own-regime individual is
                    ' always counted, whatever its IvisibleFromRound.
                    If game.Data.UnitObj(game.TempCombat.IList(tt).IUnr).Regime <> game.Data.Turn Then
                        fnd = False
                        If game.TempCombat.IList(tt).IvisibleFromRound <= game.TempCombat.CombatRound Then
                            fnd = True
                        End If
                    End If
                End If

                If game.Data.FOWOn = False Then
                    fnd = True
                End If

                If fnd Then

                    ' Killed is tested first, then IRetreat, and everything else counts as
                    ' present. A capitulated individual that is not killed therefore lands in the
                    ' retreat or present group in this table, though the graphic rows count it as
                    ' a loss.
                    If game.TempCombat.IList(tt).IKilled > 0 Then

                        newsortR(sft, nt) = newsortR(sft, nt) + 1
                        newsortD(nt) = newsortD(nt) + game.Data.SFTypeObj(sft).PowerPts

                    ElseIf game.TempCombat.IList(tt).IRetreat > 0 Then

                        newsortX(sft, nt) = newsortX(sft, nt) + 1
                        newsortM(nt) = newsortM(nt) + game.Data.SFTypeObj(sft).PowerPts

                    Else

                        newsortL(sft, nt) = newsortL(sft, nt) + 1
                        newsortE(nt) = newsortE(nt) + game.Data.SFTypeObj(sft).PowerPts

                    End If

                    ' Readiness, experience, morale and entrenchment are summed only over
                    ' individuals not killed. imap (attacker) and imap2 (defender) count those
                    ' individuals for the averages below.
                    If game.TempCombat.IList(tt).IKilled <= 0 Then

                        ' In round 0 the sums go into the Start* fields as the initial snapshot.
                        ' In later rounds they go into newsortD* as current values.
                        If game.TempCombat.CombatRound = 0 Then

                            ' startX sums the PowerPts of surviving individuals in round 0.
                            startX(nt) = startX(nt) + game.Data.SFTypeObj(sft).PowerPts

                            Me.StartRdn(nt) = Me.StartRdn(nt) + game.TempCombat.IList(tt).IRdn
                            Me.StartXp(nt) = Me.StartXp(nt) + game.TempCombat.IList(tt).IXp
                            Me.StartMor(nt) = Me.StartMor(nt) + game.TempCombat.IList(tt).IMor
                            Me.StartEntr(nt) = Me.StartEntr(nt) + game.TempCombat.IList(tt).IEntrench

                        Else

                            newsortDR(nt) = newsortDR(nt) + game.TempCombat.IList(tt).IRdn
                            newsortDXp(nt) = newsortDXp(nt) + game.TempCombat.IList(tt).IXp
                            newsortDM(nt) = newsortDM(nt) + game.TempCombat.IList(tt).IMor
                            newsortDE(nt) = newsortDE(nt) + game.TempCombat.IList(tt).IEntrench

                        End If

                        If nt = 1 Then
                            imap += 1
                        Else
                            imap2 += 1
                        End If

                    End If

                End If

            Next tt

            ' A side with no counted individuals divides by 1, so its averages read 0 instead of
            ' dividing by zero.
            If imap < 1 Then imap = 1
            ' With imap2 = 1 and no defender counted, every defender average stays 0.
            If imap2 < 1 Then imap2 = 1

            If game.TempCombat.CombatRound = 0 Then
                ' Int floors the average. Readiness 60, 70 and 75 over 3 individuals gives 205 / 3
                ' = 68.33, shown as 68.
                Me.StartRdn(0) = Int(Me.StartRdn(0) / imap2)
                Me.StartXp(0) = Int(Me.StartXp(0) / imap2)
                Me.StartMor(0) = Int(Me.StartMor(0) / imap2)
                Me.StartEntr(0) = Int(Me.StartEntr(0) / imap2)

                Me.StartRdn(1) = Int(Me.StartRdn(1) / imap)
                Me.StartXp(1) = Int(Me.StartXp(1) / imap)
                Me.StartMor(1) = Int(Me.StartMor(1) / imap)
                Me.StartEntr(1) = Int(Me.StartEntr(1) / imap)

                ' The round-0 averages are stored in EditObj so later rounds can read them back.
                For i5 = 0 To 1

                    game.EditObj.StartRdn(i5) = Me.StartRdn(i5)
                    game.EditObj.StartXp(i5) = Me.StartXp(i5)
                    game.EditObj.StartMor(i5) = Me.StartMor(i5)
                    game.EditObj.StartEntr(i5) = Me.StartEntr(i5)

                Next i5

            Else

                ' The current averages are floored the same way as the round-0 ones, over the same
                ' surviving individuals.
                newsortDR(0) = Int(newsortDR(0) / imap2)
                newsortDXp(0) = Int(newsortDXp(0) / imap2)
                newsortDM(0) = Int(newsortDM(0) / imap2)
                newsortDE(0) = Int(newsortDE(0) / imap2)


                newsortDR(1) = Int(newsortDR(1) / imap)
                newsortDXp(1) = Int(newsortDXp(1) / imap)
                newsortDM(1) = Int(newsortDM(1) / imap)
                newsortDE(1) = Int(newsortDE(1) / imap)

                For i5 = 0 To 1

                    ' From round 1 on, the initial values come from EditObj. A new instance of
                    ' this window, whose Start* fields start at 0, therefore still shows the
                    ' round-0 snapshot.
                    Me.StartRdn(i5) = game.EditObj.StartRdn(i5)
                    Me.StartXp(i5) = game.EditObj.StartXp(i5)
                    Me.StartMor(i5) = game.EditObj.StartMor(i5)
                    Me.StartEntr(i5) = game.EditObj.StartEntr(i5)

                Next i5
            End If


            ' The graphic view is drawn when showdetail is 0. Any other value, including -1 from
            ' the constructor, draws the textual table.
            If Me.showdetail = 0 Then

                icount = 0
                attackerNoticeShown = False
                defenderNoticeShown = False
                ' imodx starts at 92 and gains 37 before the first row, which puts row 0 at y 129.
                imodx = 92
                strT = 0
                ' With uncertainty on, status text moves up 10 px to leave room for the dice boxes
                ' below it.
                If game.Data.UncertaintyOn = True Then
                    strT = -10
                End If
                ' At most 16 rows (0-15) are drawn, 37 px apart, the first at y = 129. A side with
                ' fewer units leaves its half of the later rows blank.
                For uis = 0 To Math.Min(15, Math.Max(krachtd, krachts))
                    imodx = imodx + 37

                    ' Rows up to nAtt are visible attackers. uis indexes sfnrs and rowUnitListNr
                    ' alike for this row.
                    If uis <= nAtt Then
                        krachtm = 0
                        krachtx = 0
                        For ii = 0 To game.TempCombat.ICounter
                            ' krachtm counts this unit's individuals still fighting and krachtx
                            ' those that capitulated. Both feed the "completely capitulated" test
                            ' below.
                            If game.TempCombat.IList(ii).IUlistNr = rowUnitListNr(1, uis) Then
                                If game.TempCombat.IList(ii).IKilled < 1 And game.TempCombat.IList(ii).IBroken = False Then
                                    If game.TempCombat.IList(ii).ICapitulate = False Then

                                        ' normal troop
                                        krachtm = krachtm + 1

                                    End If
                                End If
                                If game.TempCombat.IList(ii).ICapitulate = True Then
                                    ' capitulated
                                    krachtx = krachtx + 1
                                End If

                            End If
                        Next ii


                        ' The recon class for this row's unit decides below whether its remaining
                        ' troop sizes are exact, estimated or 0.
                        If game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                            strR.x = 3
                        Else
                            strR = game.HandyFunctionsObj.GetReconMinusHide(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, game.Data.Turn, False)
                        End If
                        ' The attacker's unit picture is drawn at x 80, between the status column
                        ' and the losses panel.
                        t1 = 80

                        If game.Data.RuleVar(431) < 1 Then
                            bm = game.CustomBitmapObj.DrawUnit(rowUnitNr(1, uis), False, Nothing, 0, 0, False, -1, -1, -1, True, -1)
                            DrawMod.DrawSimple(b, bm, t1, imodx)
                        Else
                            bm = game.CustomBitmapObj.DrawUnit(rowUnitNr(1, uis), False, Nothing, 0, 0, False, -1, -1, -1, False, -1)
                            DrawMod.DrawSimple(b, bm, t1, imodx)
                        End If

                        ' The marker and its tip stay empty unless one of the two checks below
                        ' fills them.
                        Dim attackMark As String = ""
                        Dim attackMarkTip As String = ""

                        If game.TempCombat.UList(rowUnitListNr(1, uis)).UpartialAttack = True Then
                            attackMark = "%"
                            attackMarkTip = "Unit is only partially attacking. (no free move into Hex on victory)"

                            r_a2 = 0
                            g_a2 = 188
                            b_a2 = 200
                        End If

                        ' This check comes after the partial-attack marker. A unit that gained
                        ' free movement into the target hex shows this marker instead, since both
                        ' write attackMark and attackMarkTip.
                        If game.TempCombat.BattleEnded > 0 And game.TempCombat.CombatType = 1 Then
                            If game.Data.UnitObj(rowUnitNr(1, uis)).FreeCombatX > -1 Then
                                attackMark = ChrW(8618)
                                attackMarkTip = "Unit now has free movement into target Hex"

                                r_a2 = 200
                                g_a2 = 188
                                b_a2 = 0
                            End If
                        End If

                        ' The row's original position is saved, because the marker box is placed
                        ' with imodx shifted up 5 and t1 moved right 12.
                        t1o = t1
                        imodxo = imodx
                        imodx = imodx - 5
                        t1 = t1 + 12
                        If attackMark.Length > 0 Then
                            ' With t1 at 92, the 19 × 14 box sits at x 101 and 9 px below the row
                            ' top.
                            DrawMod.DrawBlock(b, t1 + 18 - 9, imodx + 18 - 4, 19, 14, r_a2, g_a2, b_a2, 255)
                            DrawMod.DrawRectangle(b, t1 + 18 - 9, imodx + 18 - 4, 19, 14, 0, 0, 0, 200, 1)

                            DrawMod.DrawTextColouredConsoleCenter(b, attackMark, game.MarcFont4, t1 + 20, imodx + 13, Color.WhiteSmoke)
                            ' The tooltip region covers exactly the marker box.
                            AddMouse(New Rectangle(t1 + 18 - 9, imodx + 18 - 4, 19, 14), "", attackMarkTip, -1, -1)
                        End If

                        ' The status column starts at x 10 and is 69 px wide, and imodx is
                        ' restored to the row top.
                        t1 = 10
                        imodx = imodxo

                        ' Status branches are tested in order and the first match wins:
                        ' capitulated, retreating, retreated, stuck without AP (mode 2-4), panic
                        ' (mode 5), broken, then held or remaining AP.
                        If game.Data.Product >= 6 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreat > 0 And krachtm < 1 And krachtx > 0 Then
                            ' gradient completely capitulated
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                            ' The status text is right-aligned to x 75 because msize.Width is
                            ' subtracted from it.
                            text = "CAPITUL."
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))

                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode = 1 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreated < 1 Then
                            ' gradient retreating
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 175, 255, 0), Color.FromArgb(155, 175, 255, 0))
                            text = "RETR-ING"
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 75, 75, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).URetreated > 0 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode <= 1 Then
                            ' gradient retreated
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 255, 255, 0), Color.FromArgb(155, 255, 255, 0))
                            text = "RETR-ED"
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 75, 75, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode >= 2 And _
                            game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode < 5 Then
                            'vast stuck: gradient no ap
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(155, 0, 0, 0))
                            text = "0 AP"
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 98, 98, 98))
                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).UBreaks = False And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode = 5 Then
                            'cant reach permanent retreat point: gradient panick
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 255, 128, 0), Color.FromArgb(155, 255, 128, 0))
                            text = "PANICK."
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 75, 50, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).UBreaks = True Then
                            ' gradient broken
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                            text = "BROKEN"
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(1, uis)).UBreaks = True And game.TempCombat.UList(rowUnitListNr(1, uis)).URetreatMode = 5 Then
                            ' gradient broken panic
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 175, 0, 0), Color.FromArgb(155, 175, 0, 0))
                            text = "BROKEN"
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.BattleEnded > 0 Then
                            ' held
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 0, 255, 0), Color.FromArgb(255, 0, 255, 0))

                            If game.TempCombat.BattleEnded > 0 Then
                                text = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, False))) & "AP"
                            Else
                                text = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, False) - game.TempCombat.UList(rowUnitListNr(1, uis)).UApSpend)) & "AP"
                            End If

                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 0, 100, 0))

                        Else
                            ' While the battle runs, a unit with no other status gets a grey box
                            ' showing its AP.
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(0, 128, 128, 128), Color.FromArgb(155, 148, 148, 148))
                            ' After the battle the lowest AP is shown as is. While the battle
                            ' runs, the AP spent in it is subtracted.
                            If game.TempCombat.BattleEnded > 0 Then
                                text = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, False))) & "AP"
                            Else
                                text = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, False) - game.TempCombat.UList(rowUnitListNr(1, uis)).UApSpend)) & "AP"
                            End If

                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, 75 - msize.Width, imodx + 12 + strT, Color.FromArgb(255, 200, 200, 200))
                        End If

                        If game.Data.UncertaintyOn = True Then
                            ' Two 16 × 16 dice boxes sit at x 38 and x 58, each under a 2 px
                            ' darker top strip.
                            DrawMod.DrawBlock(b, 38, imodx + 15, 16, 2, 60, 20, 20, 255)
                            DrawMod.DrawBlock(b, 38, imodx + 17, 16, 16, 120, 50, 50, 255)


                            ' The first box is the die rolled once for the whole battle; the
                            ' second is this unit's own die.
                            text = game.TempCombat.AttackerDice.ToString
                            ' The die value is centred at x 46, the middle of the 16 px box that
                            ' starts at 38.
                            DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, 46, imodx + 16, Color.FromArgb(255, 255, 255, 255), False)
                            AddMouse(New Rectangle(38, imodx + 17, 16, 16), "Attacker's die roll", "This dice has been rolled only for this battle.", -1, -1)

                            DrawMod.DrawBlock(b, 58, imodx + 15, 16, 2, 60, 60, 30, 255)
                            DrawMod.DrawBlock(b, 58, imodx + 17, 16, 16, 120, 120, 60, 255)

                            text = game.TempCombat.UList(rowUnitListNr(1, uis)).UDice.ToString
                            DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, 66, imodx + 16, Color.FromArgb(255, 255, 255, 255), False)
                            AddMouse(New Rectangle(58, imodx + 17, 16, 16), "Unit's die roll", "This 'loaded' dice has been rolled only for this unit.", -1, -1)

                        End If

                        ' The losses panel fills from x 281 leftwards, one 23 px step per slot
                        ' with losses.
                        t1 = 281
                        ' armyloss1 holds per-slot losses (retreated + killed) from the losses
                        ' panel. The remaining-troops panel subtracts them from the estimated
                        ' size.
                        ReDim armyloss1(99)

                        ' A black panel at alpha 100 spans x 119 to 306 behind the loss symbols.
                        DrawMod.DrawBlock(b, 119, imodx, 187, 36, 0, 0, 0, 100)
                        For tt = 0 To 7

                            ' A slot holding -1 has no subformation and is skipped.
                            If sfnrs(1, uis, tt) > -1 Then
                                name = sfnrs(1, uis, tt)
                                ' In the losses panel krachtr is retreated (drawn white) and
                                ' krachtx is killed or capitulated (drawn red).
                                krachtr = CInt(stateCounts(1, uis, tt, 1))
                                krachtx = CInt(stateCounts(1, uis, tt, 2))

                                estsize = -1

                                If game.Data.Product = 6 Then

                                    estsize = game.Data.SFObj(name).Qty

                                    If strR.x < 3 AndAlso game.Data.FOWOn = True And game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr).Regime <> game.Data.Turn Then

                                        If strR.x = 2 Then

                                            game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, name)

                                            absfrom = strR.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                            absto = (1 - absfrom) * 2
                                            ipart = Rnd() * absto + absfrom

                                            estsize = Int(ipart * estsize)
                                            If estsize < 1 Then
                                                estsize = 1
                                            End If

                                            Randomize()

                                        Else
                                            estsize = 0
                                        End If

                                    End If

                                End If

                                estsize = -1

                                ' Passing 1 picks the attacker regime's symbol set in
                                ' GetSfNrBitmap.
                                sfSprite = GetSfNrBitmap(name, 1)

                                ' Only slots with losses draw a symbol, and t1 moves only after
                                ' drawing, so slots without losses leave no gap.
                                If krachtr + krachtx > 0 Then


                                    ' With RuleVar(492) > 0, symbols are drawn through
                                    ' DrawWithArtCode in a 34 × 17 box. Otherwise the stored
                                    ' sprite is drawn directly.
                                    If game.Data.RuleVar(492) > 0 Then

                                        ' NEW SYMBOL

                                        If krachtr + krachtx > 0 Then

                                            If krachtr + krachtx > 0 Then

                                                ' armyloss1 is indexed by slot, the same tt the
                                                ' remaining-troops panel reads, so each estimate
                                                ' there is reduced by this slot's own losses.
                                                armyloss1(tt) += krachtr + krachtx

                                                i7 = New Drawing2D.Matrix
                                                i7.Scale(-1, 1)
                                                ' This mirrors about x = t1 + 17. The 34 px symbol
                                                ' drawn at t1 + 4 lands on t1 - 4 to t1 + 30.
                                                i7.Translate(-(2 * t1 + 34), 0)
                                                b.Transform = i7

                                                bm = BitmapStore.GetBitmap(sfSprite, 0)
                                                ' This art-code symbol is drawn through the
                                                ' mirroring transform set just above.
                                                DrawMod.DrawWithArtCode(b, bm, 34, 17, game.Data.SFObj(name).Type, game.Data.SFObj(name).People, t1 + 4, imodx + 3, -1, -1, game.TempCombat.UList(rowUnitListNr(1, uis)).UNr)
                                                b.ResetTransform()

                                                If krachtr + krachtx > 0 Then
                                                    ' Retreated counts go in white and killed or
                                                    ' capitulated counts in red, 25 px below the row
                                                    ' top, under the symbol.
                                                    DrawBlockies(krachtr, krachtx, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), b, t1 + 2, imodx + 25, estsize)
                                                End If

                                                ' Attacker loss symbols run right to left, 23 px
                                                ' apart, from x = 281.
                                                t1 = t1 - 23

                                            End If
                                        End If

                                    Else

                                        ' OLD SYMBOL

                                        If krachtr + krachtx > 0 Then
                                            bm = BitmapStore.GetBitmap(sfSprite, 0)
                                            ' The old-style sprite is drawn unmirrored, 10 px left
                                            ' of t1.
                                            DrawMod.DrawSimple(b, bm, t1 - 10, imodx)
                                        End If

                                        If krachtr + krachtx > 0 Then
                                            DrawBlockies(krachtr, krachtx, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), b, t1 + 2, imodx + 25, estsize)
                                        End If

                                        t1 = t1 - 23

                                    End If

                                End If

                            End If
                        Next tt

                        ' The remaining-troops panel fills from x 471 leftwards, toward the unit
                        ' picture.
                        t1 = 471

                        ' This panel is lighter (alpha 50) and spans x 307 to 501.
                        DrawMod.DrawBlock(b, 307, imodx, 195, 36, 0, 0, 0, 50)
                        For tt = 0 To 7
                            If sfnrs(1, uis, tt) > -1 Then
                                name = sfnrs(1, uis, tt)
                                ' Here krachtr is the number of individuals still fighting in this
                                ' slot.
                                krachtr = CInt(stateCounts(1, uis, tt, 0))

                                ' Outside Product 6, krachtm stays -1. DrawBlockies' estQty > 0
                                ' test then fails, so only the counted individuals are shown.
                                krachtm = -1

                                If game.Data.Product = 6 Then
                                    ' The estimate is computed as in the recon pass above: exact
                                    ' for class 3, randomised for class 2, and 0 below that.
                                    krachtm = game.Data.SFObj(name).Qty

                                    If strR.x < 3 AndAlso game.Data.FOWOn = True And game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr).Regime <> game.Data.Turn Then

                                        If strR.x = 2 Then

                                            game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(rowUnitListNr(1, uis)).UNr, name)

                                            absfrom = strR.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                            absto = (1 - absfrom) * 2
                                            ipart = Rnd() * absto + absfrom

                                            krachtm = Int(ipart * krachtm)
                                            If krachtm < 1 Then
                                                krachtm = 1
                                            End If

                                            Randomize()
                                        Else
                                            krachtm = 0
                                        End If


                                    End If

                                    ' The remaining estimate excludes losses. An estimated 8 with
                                    ' 3 lost passes 5 to DrawBlockies, floored at 0.
                                    krachtm = krachtm - armyloss1(tt)
                                    If krachtm < 0 Then krachtm = 0

                                End If

                                ' The symbol is chosen per subformation for the attacker regime,
                                ' as in the losses panel.
                                sfSprite = GetSfNrBitmap(name, 1)

                                If krachtr > 0 Then

                                    If game.Data.RuleVar(492) > 0 Then

                                        If krachtr > 0 Then

                                            i7 = New Drawing2D.Matrix
                                            i7.Scale(-1, 1)
                                            i7.Translate(-(2 * t1 + 34), 0)
                                            b.Transform = i7

                                            bm = BitmapStore.GetBitmap(sfSprite, 0)
                                            DrawMod.DrawWithArtCode(b, bm, 34, 17, game.Data.SFObj(name).Type, game.Data.SFObj(name).People, t1 + 4, imodx + 3, -1, -1, game.TempCombat.UList(rowUnitListNr(1, uis)).UNr)
                                            b.ResetTransform()

                                            If krachtr > 0 Then
                                                ' The estimate is passed as estQty. In number mode
                                                ' it raises the shown count up to the estimate.
                                                DrawBlockies(krachtr, 0, Color.White, Color.White, b, t1 + 2, imodx + 25, krachtm)
                                            End If

                                            t1 = t1 - 23

                                        End If

                                    Else

                                        If krachtr > 0 Then
                                            bm = BitmapStore.GetBitmap(sfSprite, 0)
                                            DrawMod.DrawSimple(b, bm, t1 - 10, imodx)
                                        End If

                                        If krachtr > 0 Then
                                            DrawBlockies(krachtr, 0, Color.White, Color.White, b, t1 + 2, imodx + 25, krachtm)
                                        End If

                                        t1 = t1 - 23

                                    End If

                                End If
                            End If
                        Next tt


                    ElseIf uis <= krachts And uis > nAtt And attackerNoticeShown = False Then

                        ' attackerNoticeShown makes the "Unknown source" notice appear once, on the first
                        ' row after the last visible attacker. It appears only while that row is
                        ' still within krachts, i.e. hidden attackers exist.
                        attackerNoticeShown = True

                        ' The notice wording depends on the kind of combat: intercept fire first,
                        ' then ambush (type 11), then a generic line.
                        If game.TempCombat.InterceptFire = True Then
                            text = "Intercept Fire from Unknown source"
                        ElseIf game.TempCombat.CombatType = 11 Then
                            text = "Ambush from Unknown source"
                        Else
                            text = "Fire from Unknown source"
                        End If

                        ' The notice goes at x 75, 4 px below the row top. The fire-type line
                        ' below goes 24 px below it.
                        DrawMod.DrawTextColouredMarc(b, text, game.MarcFont4, 75, imodx + 4, Color.FromArgb(255, 255, 255, 255), False)

                        ' typelist collects, for the attacker side, the reinforcement types of
                        ' unseen individuals that fired.
                        typelist = New SimpleList
                        For tt = 0 To game.TempCombat.ICounter

                            nt = game.TempCombat.IList(tt).IAttacker
                            If nt = 1 Then

                                ' IvisibleFromRound above 999 marks individuals not yet seen. Only
                                ' those that fired (ILastAttackDone > 0) are weighed.
                                If game.TempCombat.IList(tt).IvisibleFromRound > 999 Then

                                    v_cur = game.TempCombat.IList(tt).ILastAttackDone
                                    If v_cur > 0 Then

                                        sft = game.TempCombat.IList(tt).ISFType
                                        reinft = game.Data.SFTypeObj(sft).ReinforcementType

                                        If reinft > -1 Then
                                            ' Each firing individual adds its reinforcement type
                                            ' with weight ILastAttackDone. Types of -1 are
                                            ' skipped.
                                            typelist.AddWeight(reinft, v_cur, 0, 0, 0, 0, 0, True, False, False)
                                        End If

                                    End If

                                End If

                            End If
                        Next tt

                        If typelist.Counter > -1 Then

                            ' Reinforcement types are weighted by ILastAttackDone, and after the
                            ' reverse sort Id(0) is the heaviest. "mostly" is added when more than
                            ' one type fired.
                            typelist.ReverseSortHighSpeed(False)
                            name = typelist.Id(0)
                            ' ReinfName turns the top type into the name shown between quotes.
                            ui = game.Data.ReinfName(name)
                            If typelist.Counter = 0 Then
                                text = "It concerns '" & ui & "' fire."
                            Else
                                text = "It concerns mostly '" & ui & "' fire."
                            End If

                            DrawMod.DrawTextColouredMarc(b, text, game.MarcFont4, 75, imodx + 24, Color.FromArgb(255, 255, 255, 255), False)

                        End If

                    End If


                    'Defender
                    If uis <= nDef Or game.TempCombat.UList(rowUnitListNr(0, uis)).UfbmRoundEnter > 0 Then

                        ' The defender half is drawn for a visible defender row, or for any row
                        ' whose unit entered in Fire Brigade Mode. Its recon class is looked up as
                        ' for attackers.
                        If game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                            strL.x = 3
                        Else
                            strL = game.HandyFunctionsObj.GetReconMinusHide(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr, game.Data.Turn, False)
                        End If

                        ' tot_a3 and tot_d3 play the roles that krachtm and krachtx play for
                        ' attackers: individuals still fighting, and individuals that capitulated.
                        tot_a3 = 0
                        tot_d3 = 0

                        For ii = 0 To game.TempCombat.ICounter
                            If game.TempCombat.IList(ii).IUlistNr = rowUnitListNr(0, uis) Then
                                If game.TempCombat.IList(ii).IKilled < 1 And game.TempCombat.IList(ii).IBroken = False Then
                                    If game.TempCombat.IList(ii).ICapitulate = False Then

                                        ' normal troop
                                        tot_a3 += 1

                                    End If
                                End If
                                If game.TempCombat.IList(ii).ICapitulate = True Then
                                    ' capitulated
                                    tot_d3 += 1
                                End If

                            End If
                        Next ii

                        ' Defender rows mirror the attacker layout: unit at x 890, status at 928,
                        ' losses from 695 rightwards, remaining troops from 510 rightwards.
                        t1 = 890

                        If game.Data.RuleVar(431) < 1 Then
                            bm = game.CustomBitmapObj.DrawUnit(rowUnitNr(0, uis), False, Nothing, 0, 0, False, -1, -1, -1, True, -1)
                            ' The defender's unit picture is drawn at x 890, mirroring the
                            ' attacker's at x 80.
                            DrawMod.DrawSimple(b, bm, t1, imodx)
                        Else
                            bm = game.CustomBitmapObj.DrawUnit(rowUnitNr(0, uis), False, Nothing, 0, 0, False, -1, -1, -1, False, -1)
                            DrawMod.DrawSimple(b, bm, t1, imodx)
                        End If


                        ' The defender status box spans x 928 to 996 and its text is left-aligned
                        ' at t1 + 5. Its gradients run from alpha 155 to 0, the reverse of the
                        ' attacker's, so on both sides the colour is strongest next to the unit
                        ' picture.
                        t1 = 928

                        ' This uses the same status order as the attacker side, plus a DESTROYED
                        ' case for dead units before HELD.
                        If game.Data.Product >= 6 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreat > 0 And tot_a3 < 1 And tot_d3 > 0 Then

                            ' gradient completely capitulated
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                            text = "CAPITUL."
                            msize = b.MeasureString(text, game.MarcFont5)
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))

                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode = 1 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreated < 1 Then
                            ' gradient retreating
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 175, 255, 0), Color.FromArgb(0, 175, 255, 0))
                            text = "RTR-ING"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 75, 75, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).URetreated > 0 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode <= 1 Then
                            ' gradient retreated
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 255, 255, 0), Color.FromArgb(0, 255, 255, 0))
                            text = "RETR-ED"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 75, 75, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode >= 2 And _
                          game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode < 5 Then
                            'vast stuck: gradient no ap
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))
                            text = "OUT OF AP"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 180, 180, 180))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).UBreaks = False And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreat > 0 And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode = 5 Then
                            'cant reach permanent retreat point: gradient panick
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 255, 128, 0), Color.FromArgb(0, 255, 128, 0))
                            text = "PANICK."
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 75, 50, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).UBreaks = True Then
                            ' gradient broken
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                            text = "BROKEN"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).UBreaks = True And game.TempCombat.UList(rowUnitListNr(0, uis)).URetreatMode = 5 Then
                            ' gradient broken panic
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                            text = "BROKEN"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.UList(rowUnitListNr(0, uis)).UDead = 1 Then
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                            text = "DESTROYED"
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.BattleEnded > 0 Then
                            text = "HELD"
                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 0, 255, 0), Color.FromArgb(0, 0, 255, 0))
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 255, 255, 255))

                        Else
                            ' While the battle runs, a defender flagged UDefIntercept reads
                            ' DEF.INTCP instead of HOLDING.
                            If game.TempCombat.UList(rowUnitListNr(0, uis)).UDefIntercept Then
                                text = "DEF.INTCP"
                            Else
                                text = "HOLDING"
                            End If

                            DrawMod.DrawBlockGradient(b, t1, imodx, 69, 37, Color.FromArgb(155, 128, 128, 128), Color.FromArgb(0, 128, 128, 128))
                            DrawMod.DrawTextColoured(b, text, game.MarcFont5, t1 + 5, imodx + 12 + strT, Color.FromArgb(255, 180, 180, 180))
                        End If

                        If game.Data.UncertaintyOn = True Then
                            ' On the defender side the unit's own die comes first at t1 + 5, and
                            ' the battle die 20 px to its right, the reverse of the attacker's
                            ' order.
                            DrawMod.DrawBlock(b, t1 + 5, imodx + 15, 16, 2, 60, 60, 30, 255)
                            DrawMod.DrawBlock(b, t1 + 5, imodx + 17, 16, 16, 120, 120, 60, 255)

                            text = game.TempCombat.UList(rowUnitListNr(0, uis)).UDice.ToString
                            DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, t1 + 5 + 8, imodx + 16, Color.FromArgb(255, 255, 255, 255), False)
                            AddMouse(New Rectangle(t1 + 5, imodx + 17, 16, 16), "Unit's die roll", "This 'loaded' dice has been rolled only for this unit.", -1, -1)

                            DrawMod.DrawBlock(b, t1 + 5 + 20, imodx + 15, 16, 2, 20, 60, 20, 255)
                            DrawMod.DrawBlock(b, t1 + 5 + 20, imodx + 17, 16, 16, 50, 120, 50, 255)

                            text = game.TempCombat.DefenderDice.ToString
                            DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, t1 + 5 + 20 + 8, imodx + 16, Color.FromArgb(255, 255, 255, 255), False)
                            AddMouse(New Rectangle(t1 + 5 + 20, imodx + 17, 16, 16), "Defender's die roll", "This dice has been rolled only for this battle.", -1, -1)

                        End If


                        t1 = 700

                        ReDim armyloss1(99)

                        ' The black losses panel spans x 698 to 887, and its symbols start at 695
                        ' and move right.
                        DrawMod.DrawBlock(b, t1 - 2, imodx, 190, 36, 0, 0, 0, 100)
                        t1 = 695
                        For tt = 0 To 7

                            If sfnrs(0, uis, tt) > -1 Then

                                name = sfnrs(0, uis, tt)
                                krachtr = CInt(stateCounts(0, uis, tt, 1))
                                krachtx = CInt(stateCounts(0, uis, tt, 2))

                                estsize = -1

                                If game.Data.Product = 6 Then
                                    estsize = game.Data.SFObj(name).Qty

                                    If strL.x < 3 AndAlso game.Data.FOWOn = True And game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr).Regime <> game.Data.Turn Then

                                        If strL.x = 2 Then

                                            game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr, name)

                                            absfrom = strL.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                            absto = (1 - absfrom) * 2
                                            ipart = Rnd() * absto + absfrom

                                            estsize = Int(ipart * estsize)
                                            If estsize < 1 Then
                                                estsize = 1
                                            End If

                                            Randomize()

                                        Else
                                            estsize = 0
                                        End If

                                    End If

                                End If


                                estsize = -1

                                ' Passing 0 picks the defender regime's symbol set.
                                sfSprite = GetSfNrBitmap(name, 0)

                                If game.Data.RuleVar(492) > 0 Then

                                    ' NEW SYMBOL

                                    If krachtr + krachtx > 0 Then

                                        armyloss1(tt) += krachtr + krachtx

                                        bm = BitmapStore.GetBitmap(sfSprite, 0)
                                        ' Defender art-code symbols are drawn unmirrored, while
                                        ' attacker ones are mirrored.
                                        DrawMod.DrawWithArtCode(b, bm, 34, 17, game.Data.SFObj(name).Type, game.Data.SFObj(name).People, t1 + 1, imodx + 3, -1, -1, game.TempCombat.UList(rowUnitListNr(0, uis)).UNr)

                                        If krachtr + krachtx > 0 Then
                                            DrawBlockies(krachtr, krachtx, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), b, t1 + 10, imodx + 25, estsize)
                                        End If

                                        t1 = t1 + 23

                                    End If

                                Else

                                    ' The mirror matrix is built for every slot, but it is applied
                                    ' only when the slot has losses.
                                    i7 = New Drawing2D.Matrix
                                    i7.Scale(-1, 1)
                                    ' This mirrors about x = t1 + 21, so the symbol is flipped in
                                    ' place around the slot.
                                    i7.Translate(-(2 * t1 + 42), 0)
                                    If krachtr + krachtx > 0 Then

                                        armyloss1(tt) += krachtr + krachtx

                                        b.Transform = i7
                                        If krachtr + krachtx > 0 Then
                                            bm = BitmapStore.GetBitmap(sfSprite, 0)
                                            DrawMod.DrawSimple(b, bm, t1, imodx)
                                        End If

                                        b.ResetTransform()
                                        If krachtr + krachtx > 0 Then
                                            DrawBlockies(krachtr, krachtx, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), b, t1 + 10, imodx + 25, estsize)
                                        End If

                                        t1 = t1 + 23

                                    End If
                                End If

                            End If

                        Next tt

                        ' The defender's remaining-troops panel starts at x 510 and moves right,
                        ' with its background from x 503 to 696.
                        t1 = 510
                        DrawMod.DrawBlock(b, t1 - 7, imodx, 194, 36, 0, 0, 0, 50)

                        For tt = 0 To 7
                            If sfnrs(0, uis, tt) > -1 Then
                                name = sfnrs(0, uis, tt)
                                krachtr = CInt(stateCounts(0, uis, tt, 0))
                                ' krachtx is cleared so the losses-only test krachtr + krachtx
                                ' reduces to krachtr here.
                                krachtx = 0

                                krachtm = -1


                                If game.Data.Product = 6 Then
                                    krachtm = game.Data.SFObj(name).Qty


                                    If strL.x < 3 AndAlso game.Data.FOWOn = True And game.Data.UnitObj(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr).Regime <> game.Data.Turn Then

                                        If strL.x = 2 Then

                                            game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(rowUnitListNr(0, uis)).UNr, name)

                                            absfrom = strL.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                            absto = (1 - absfrom) * 2
                                            ipart = Rnd() * absto + absfrom

                                            krachtm = Int(ipart * krachtm)
                                            If krachtm < 1 Then
                                                krachtm = 1
                                            End If

                                            Randomize()
                                        Else
                                            krachtm = 0
                                        End If


                                    End If


                                    ' As on the attacker side, the slot's losses are taken off the
                                    ' estimate, with a floor of 0.
                                    krachtm = krachtm - armyloss1(tt)
                                    If krachtm < 0 Then krachtm = 0

                                    ' icount sums the defender's estimated remaining troops. Zero
                                    ' here, with nothing visible, turns the hidden estimate into
                                    ' "?".
                                    icount = icount + krachtm

                                End If

                                sfSprite = GetSfNrBitmap(name, 0)

                                If game.Data.RuleVar(492) > 0 Then

                                    'NEW SYMBOL

                                    If krachtr + krachtx > 0 Then

                                        bm = BitmapStore.GetBitmap(sfSprite, 0)
                                        DrawMod.DrawWithArtCode(b, bm, 34, 17, game.Data.SFObj(name).Type, game.Data.SFObj(name).People, t1 + 1, imodx + 3, -1, -1, game.TempCombat.UList(rowUnitListNr(0, uis)).UNr)
                                        ' Both new-symbol and old-symbol paths pass the floored
                                        ' estimate as estQty.
                                        DrawBlockies(krachtr, 0, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), b, t1 + 10, imodx + 25, krachtm)
                                        t1 = t1 + 23

                                    End If

                                Else

                                    i7 = New Drawing2D.Matrix
                                    i7.Scale(-1, 1)
                                    ' This mirrors about x = t1 + 17.5.
                                    i7.Translate(-(2 * t1 + 35), 0)

                                    If krachtr + krachtx > 0 Then
                                        b.Transform = i7

                                        If krachtr > 0 Then
                                            bm = BitmapStore.GetBitmap(sfSprite, 0)
                                            DrawMod.DrawSimple(b, bm, t1, imodx)
                                        End If

                                        b.ResetTransform()
                                        If krachtr > 0 Then
                                            ' Old sprites put their counts at t1 + 2, while the
                                            ' new-symbol path uses t1 + 10.
                                            DrawBlockies(krachtr, 0, Color.White, Color.White, b, t1 + 2, imodx + 25, krachtm)
                                        End If

                                        t1 = t1 + 23

                                    End If
                                End If

                            End If
                        Next tt

                    ElseIf uis <= krachtd And uis > nDef And defenderNoticeShown = False Then

                        ' The defender notice starts at x 705, inside the defender losses panel
                        ' area.
                        t1 = 700

                        defenderNoticeShown = True

                        ' A hidden defender that gives supporting intercept fire gets its own
                        ' wording.
                        If game.TempCombat.UList(rowUnitListNr(0, uis)).USupportInterceptFire = True Then
                            text = "Supporting Intercept Fire from Unknown source"
                        Else
                            text = "Fire from Unknown source"
                        End If

                        DrawMod.DrawTextColouredMarc(b, text, game.MarcFont4, t1 + 5, imodx + 4, Color.FromArgb(255, 255, 255, 255), False)

                        typelist = New SimpleList
                        For tt = 0 To game.TempCombat.ICounter

                            nt = game.TempCombat.IList(tt).IAttacker
                            If nt = 0 Then

                                If game.TempCombat.IList(tt).IvisibleFromRound > 999 Then

                                    v_cur = game.TempCombat.IList(tt).ILastAttackDone
                                    If v_cur > 0 Then

                                        sft = game.TempCombat.IList(tt).ISFType
                                        reinft = game.Data.SFTypeObj(sft).ReinforcementType

                                        If reinft > -1 Then
                                            typelist.AddWeight(reinft, v_cur, 0, 0, 0, 0, 0, True, False, False)
                                        End If

                                    End If

                                End If

                            End If
                        Next tt

                        If typelist.Counter > -1 Then

                            typelist.ReverseSortHighSpeed(False)
                            name = typelist.Id(0)
                            ui = game.Data.ReinfName(name)
                            If typelist.Counter = 0 Then
                                text = "It concerns '" & ui & "' fire."
                            Else
                                text = "It concerns mostly '" & ui & "' fire."
                            End If

                            DrawMod.DrawTextColouredMarc(b, text, game.MarcFont4, t1 + 5, imodx + 24, Color.FromArgb(255, 255, 255, 255), False)
                        End If

                    End If
                Next uis

                ' The recon readout is shown only when RuleVar(431) is on and the combat is not
                ' intercept fire.
                If game.Data.RuleVar(431) > 0 And game.TempCombat.InterceptFire = False Then

                    t1 = 300
                    ' With t1 300 and imodx 50, the text is centred at x 210, y 61, and its
                    ' tooltip covers x 150 to 286, y 50 to 88.
                    imodx = 50
                    ' Recon on the target hex is capped at RuleVar(56), the level the tooltip
                    ' names as needed to spot every subformation.
                    imap = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)

                    If imap > CInt(game.Data.RuleVar(56)) Then imap = CInt(game.Data.RuleVar(56))

                    text = "Recon Points: " & imap.ToString

                    DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, t1 - 90, imodx + 11, Color.LightGray, False)


                    text = "Recon on target Hex"
                    AddMouse(New Rectangle(t1 - 150, imodx, 317 - 180, 39), text, "As long as you have less than " & CInt(game.Data.RuleVar(56)).ToString & " Recon Points on the Hex you are attacking you'll not be sure to spot all enemy sub formations.", -1, -1)

                End If

                If game.Data.SubProduct = 1 And game.Data.Product = 6 Then

                    ' s1 900 centres these lines at x 810. Each shown line moves s2 down 20.
                    s1 = 900
                    s2 = 30

                    imap = 0
                    imgx_w = 0
                    ' The hidden share counts defender individuals whose unit is not a defensive
                    ' interceptor; visible means IvisibleFromRound < 999. With 20 counted and 15
                    ' visible, CInt(100 * 5 / 20) gives 25%.
                    For uis = 0 To game.TempCombat.ICounter
                        If game.TempCombat.IList(uis).IAttacker = 0 Then
                            If game.TempCombat.UList(game.TempCombat.IList(uis).IUlistNr).UDefIntercept = False Then
                                imgx_w += 1
                                If game.TempCombat.IList(uis).IvisibleFromRound < 999 Then
                                    imap += 1
                                End If

                            End If
                        End If
                    Next uis

                    krachts = 0
                    If imgx_w > 0 Then
                        ' CInt rounds to the nearest integer, so 1 hidden of 3 gives 33.3, shown
                        ' as 33, and 2 of 3 gives 66.7, shown as 67.
                        krachts = CInt(100 * (imgx_w - imap) / imgx_w)
                    End If

                    ' With nothing visible, no estimated remaining troops and no visible defender
                    ' unit, the percentage is replaced by "?".
                    If imap = 0 And icount = 0 And nDef < 0 Then
                        ' nDef < 0 means no defender row was visible at all.
                        text = "Est. Troops Hidden: ?"
                    Else
                        text = "Est. Troops Hidden: " & krachts.ToString & "%"
                    End If

                    DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, s1 - 90, s2 + 11, Color.LightGray, False)

                    text = "Hidden Troops"
                    paneltext = "It is much harder for your individuals to target hidden troops, and if luckily done so, they still get big positive HP modifier." & vbCrLf _
                        & "Note this is an estimate."
                    AddMouse(New Rectangle(s1 - 150, s2, 317 - 180, 39), text, paneltext, -1, -1)
                    ' The next line starts 20 px lower, at y 50.
                    s2 = s2 + 20

                    imap = 0
                    imgx_w = 0
                    krachts = 0
                    ' imap counts defender units giving support intercept fire, krachts defensive
                    ' interceptors, and imgx_w defender units that entered in Fire Brigade Mode.
                    For uis = 0 To game.TempCombat.UCounter
                        If game.TempCombat.UList(uis).USupportInterceptFire = True And game.TempCombat.UList(uis).Uattacker = 0 Then

                            imap = imap + 1

                        End If
                        If game.TempCombat.UList(uis).UDefIntercept = True And game.TempCombat.UList(uis).Uattacker = 0 Then

                            krachts = krachts + 1

                        End If
                        If game.TempCombat.UList(uis).UfbmRoundEnter > 0 And game.TempCombat.UList(uis).Uattacker = 0 Then
                            imgx_w = imgx_w + 1
                        End If
                    Next uis
                    ' When both the support and FBM lines are shown, they start 10 px higher so
                    ' both fit.
                    If imap > 0 And imgx_w > 0 Then
                        s2 -= 10
                    End If
                    If imap > 0 Then
                        text = "Support Intercept Fire: +" & imap.ToString & " Units"
                        DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, s1 - 90, s2 + 11, Color.LightGray, False)
                        text = "Defensive Support Intercept Fire"
                        paneltext = "Defender got help from units outside hex. " & imap.ToString & " units are providing direct/indirect support intercept fire."
                        AddMouse(New Rectangle(s1 - 150, s2, 317 - 180, 39), text, paneltext, -1, -1)
                        s2 = s2 + 20
                    End If
                    If imgx_w > 0 Then
                        text = "FBM reinforcements: +" & imgx_w.ToString & " Units"
                        DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, s1 - 90, s2 + 11, Color.LightGray, False)
                        text = "Fire Brigade Mode (FBM) reinforcement units"
                        paneltext = "Defender got help from FBM units arriving from outside hex. " & imgx_w.ToString & " units has taken up positions inside the hex."
                        AddMouse(New Rectangle(s1 - 150, s2, 317 - 180, 39), text, paneltext, -1, -1)
                        s2 = s2 + 20

                    End If

                End If

                If game.Data.RuleVar(431) > 0 And game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location > -1 Then

                    s1 = 900
                    s2 = 50

                    imap = 0
                    If game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location > -1 Then

                        ' imap holds the location's current structural points, and imgx_w (set
                        ' next) holds the damage taken in this battle.
                        imap = game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).StructuralPts
                        ' Damage in this battle is the structural points at the start
                        ' (initialStrucDam) minus the current value.
                        imgx_w = game.TempCombat.initialStrucDam - imap

                        text = "Structural Points: " & imap.ToString

                        ' An invincible location type shows "(Invinc.)" instead of its damage.
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Invincible = True Then
                            text = text & " (Invinc.)"
                        Else
                            If imgx_w > 0 Then
                                text = text & " (-" & imgx_w.ToString & ")"
                            End If
                        End If

                        ' The effective recon is read again for the value text. If it is below
                        ' RuleVar(55), the whole line becomes "?".
                        krachts = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)

                        ' Below RuleVar(55) effective recon, the value is hidden. The tooltip is
                        ' replaced below for the same reason.
                        If krachts < CInt(game.Data.RuleVar(55)) Then
                            text = "Structural Points: ?"
                        End If


                        DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, s1 - 90, s2 + 11, Color.LightGray, False)

                        text = "Structural points of location in hex"
                        ' The tooltip gives current and maximum structural points and the battle
                        ' damage. It is replaced wholesale when recon is too low.
                        paneltext = "There is a location of the type '" & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Name & _
                        "' with " & imap.ToString & " structural points of " & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).StructuralPts.ToString & "." & vbCrLf & _
                        "Damage caused during combat: " & imgx_w.ToString & "."

                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Invincible = True Then
                            paneltext = paneltext & vbCrLf & "Invincible location type. Will never lose structural points"
                        End If

                        krachts = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)

                        If krachts < CInt(game.Data.RuleVar(55)) Then
                            paneltext = "Not enough recon points to observe structural damage"
                        End If

                        ' This region is 20 px wider on the left than the other info lines,
                        ' starting at x 730.
                        AddMouse(New Rectangle(s1 - 170, s2, 317 - 160, 39), text, paneltext, -1, -1)
                        s2 = s2 + 20

                    End If

                End If

                If game.TempCombat.DefenderRegime > -1 Then

                    s1 = 900
                    s2 = 50

                    ' LisPoints is recreated when it is smaller than the map in either dimension.
                    ' ReDim without Preserve discards earlier contents, and every cell is then set
                    ' to 0.
                    If game.Data.RegimeObj(game.TempCombat.DefenderRegime).LisPoints.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Or _
                        game.Data.RegimeObj(game.TempCombat.DefenderRegime).LisPoints.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then

                        ' Layer index 6 is the one read below for congestion. Dimensions are one
                        ' larger than the width and height bounds, so every hex index fits.
                        ReDim game.Data.RegimeObj(game.TempCombat.DefenderRegime).LisPoints(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6)

                        For i3 = 0 To game.Data.MapObj(0).MapWidth
                            For i4 = 0 To game.Data.MapObj(0).MapHeight

                                For i5 = 0 To 6
                                    game.Data.RegimeObj(game.TempCombat.DefenderRegime).LisPoints(i3, i4, i5) = 0
                                Next i5

                            Next i4
                        Next i3

                    End If

                    ' This is the congestion gained during the battle: layer 6 at the target hex
                    ' minus its value at the start (initialLis6). Only positive gains are shown.
                    imap = game.Data.RegimeObj(game.TempCombat.DefenderRegime).LisPoints(game.TempCombat.TargetX, game.TempCombat.TargetY, 6) - game.TempCombat.initialLis6


                    ' Zero or negative change draws nothing, so congestion only appears once it
                    ' has grown during the battle.
                    If imap > 0 Then

                        text = "Traffic Congestion Pts: +" & imap.ToString
                        ' The congestion line sits at y 81, below the structural points line.
                        DrawMod.DrawTextColouredMarcCenter(b, text, game.MarcFont4, s1 - 90, s2 + 31, Color.LightGray, False)

                    End If


                End If

                ' A separator line spans x 335 to 684, just above the button row.
                DrawMod.DrawBlock(b, 335, Me.Hn - 50, 350, 2, game.MarcCol4.R, game.MarcCol4.G, game.MarcCol4.B, game.MarcCol4.A)

            Else
                text = "ATTACKER TOTALS"

                ' "ATTACKER TOTALS" (15 chars) plus 39 spaces puts "KIA/WIA/" at column 54 = 35 +
                ' 10 + 9. That is right above the MIA/POW column, forming a two-line header.
                text = text + Space(39)

                text = text + "KIA/WIA/"

                text = text + vbCrLf

                ' Column widths are type 35, initial 10, at front 9, losses 8, retreat 9, alive 6.
                ' They line up only in the monospaced font set in the markup below.
                ui = "SUBFORMATIONTYPE"
                ' Each column is padded to its width as width minus length, floored at 0. A value
                ' wider than its column gets no padding, so the rest of that line shifts right.
                krachtx = 35 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "INITIAL"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "@FRONT"
                krachtx = 9 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "MIA/POW"
                krachtx = 8 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "RETREAT"
                krachtx = 9 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "ALIVE"
                krachtx = 6 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                text = text + vbCrLf

                cntAtt = 0
                cntDef = 0
                ' One table row is printed per subformation type that this side has, either
                ' counted or estimated.
                For tt = 0 To game.Data.SFTypeCounter
                    ' Counts are multiplied by the type's Ratio, or by 1 when Ratio is 0 or less.
                    krachtx = 1
                    ' Ratio multiplies every count. With Ratio 10 and 3 killed, the MIA/POW column
                    ' reads 30.
                    If game.Data.SFTypeObj(tt).Ratio > 0 Then
                        krachtx = game.Data.SFTypeObj(tt).Ratio
                    End If

                    ' A row appears when any count or estimate is positive. cntAtt counts printed
                    ' rows, and the stats block below shows "?" when it stays 0.
                    If newsortL(tt, 1) > 0 Or newsortR(tt, 1) > 0 Or newsortX(tt, 1) > 0 Or newsorty(tt, 1) > 0 Then

                        ui = game.Data.SFTypeObj(tt).Name
                        cntAtt = cntAtt + 1
                        ' Names are cut at 29 characters, leaving at least six spaces before the
                        ' next column.
                        If Len(ui) > 29 Then
                            ' With the 29-character cut, the type column keeps at least six
                            ' trailing spaces of its 35.
                            ui = Left(ui, 29)
                        End If

                        krachtm = 35 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)


                        ' initial
                        imod = 0
                        ' imod adds troops that recon estimates but that are missing from the
                        ' counted individuals. Estimated 12 against 5 present, 2 lost and 1
                        ' retreating gives imod 4 and an initial of 12 × Ratio.
                        If game.Data.Product = 6 AndAlso newsorty(tt, 1) > newsortL(tt, 1) + newsortR(tt, 1) + newsortX(tt, 1) Then
                            ' imod is the part of the recon estimate not yet accounted for by
                            ' counted individuals, and is never negative.
                            imod = newsorty(tt, 1) - (newsortL(tt, 1) + newsortR(tt, 1) + newsortX(tt, 1))
                        End If

                        ' Initial = extra + present + lost + retreating. Further on, at front =
                        ' extra + present, and alive = extra + present + retreating.
                        ui = Trim(Str((krachtx) * (imod + newsortL(tt, 1) + newsortR(tt, 1) + newsortX(tt, 1))))
                        ' The initial column is 10 characters wide.
                        krachtm = 10 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)


                        ' at front
                        ui = Trim(Str((krachtx) * (imod + newsortL(tt, 1))))
                        ' The at-front column is 9 wide and holds extra plus present, times Ratio.
                        krachtm = 9 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)


                        ' KIA/WIA/MIA/POW
                        ui = Trim(Str((krachtx) * (newsortR(tt, 1))))
                        ' The losses column is 8 wide and holds killed individuals only, times
                        ' Ratio.
                        krachtm = 8 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)


                        ' RETREATED
                        ui = Trim(Str((krachtx) * (newsortX(tt, 1))))
                        ' The retreat column is 9 wide and holds individuals with IRetreat > 0
                        ' that are not killed.
                        krachtm = 9 - Len(ui)
                        If 0 > krachtm Then krachtm = 0


                        text = text + ui + Space(krachtm)


                        ' alive
                        ui = Trim(Str((krachtx) * (imod + newsortX(tt, 1) + newsortL(tt, 1))))

                        ' Alive is extra plus present plus retreating, so only killed individuals
                        ' leave it.
                        krachtm = 6 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)

                        text = text + vbCrLf
                    End If

                Next tt

                text = text + vbCrLf


                ' The defender block repeats the attacker layout with side index 0.
                text = text + "DEFENDERS TOTALS"


                ' 16 chars plus 38 spaces reaches the same column 54 as the attacker header.
                text = text + Space(38)


                text = text + "KIA/WIA/"

                text = text + vbCrLf

                ui = "SUBFORMATIONTYPE"
                krachtx = 35 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "INITIAL"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "@FRONT"
                krachtx = 9 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "MIA/POW"
                krachtx = 8 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "RETREAT"
                krachtx = 9 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)


                ui = "ALIVE"
                krachtx = 6 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)

                text = text + vbCrLf

                For tt = 0 To game.Data.SFTypeCounter
                    krachtx = 1
                    If game.Data.SFTypeObj(tt).Ratio > 0 Then
                        krachtx = game.Data.SFTypeObj(tt).Ratio
                    End If

                    ' cntDef counts printed defender rows for the "?" test in the stats block.
                    If newsortL(tt, 0) > 0 Or newsortR(tt, 0) > 0 Or newsortX(tt, 0) > 0 Or newsorty(tt, 0) > 0 Then

                        ui = game.Data.SFTypeObj(tt).Name
                        If Len(ui) > 29 Then
                            ui = Left(ui, 29)
                        End If

                        krachtm = 35 - Len(ui)
                        If 0 > krachtm Then krachtm = 0

                        text = text + ui + Space(krachtm)


                        cntDef = cntDef + 1

                        ' initial
                        imod = 0

                        ' As for attackers, imod covers estimated defender troops that have not
                        ' been seen.
                        If game.Data.Product = 6 AndAlso newsorty(tt, 0) > newsortL(tt, 0) + newsortR(tt, 0) + newsortX(tt, 0) Then
                            imod = newsorty(tt, 0) - (newsortL(tt, 0) + newsortR(tt, 0) + newsortX(tt, 0))
                        End If

                        ui = Trim(Str((krachtx) * (imod + newsortL(tt, 0) + newsortR(tt, 0) + newsortX(tt, 0))))
                        krachtm = 10 - Len(ui)
                        If 0 > krachtm Then krachtm = 0
                        text = text + ui + Space(krachtm)


                        ' at front
                        ui = Trim(Str((krachtx) * (imod + newsortL(tt, 0))))
                        krachtm = 9 - Len(ui)
                        If 0 > krachtm Then krachtm = 0
                        text = text + ui + Space(krachtm)


                        ' KIA/WIA/MIA/POW
                        ui = Trim(Str((krachtx) * (newsortR(tt, 0))))
                        krachtm = 8 - Len(ui)
                        If 0 > krachtm Then krachtm = 0
                        text = text + ui + Space(krachtm)


                        ' RETREATED
                        ui = Trim(Str((krachtx) * (newsortX(tt, 0))))
                        krachtm = 9 - Len(ui)
                        If 0 > krachtm Then krachtm = 0
                        text = text + ui + Space(krachtm)


                        ' alive
                        ui = Trim(Str((krachtx) * (imod + newsortX(tt, 0) + newsortL(tt, 0))))
                        krachtm = 6 - Len(ui)
                        If 0 > krachtm Then krachtm = 0
                        text = text + ui + Space(krachtm)


                        text = text + vbCrLf
                    End If

                Next tt
                text = text + vbCrLf
                text = text + vbCrLf

                ' "ATTACKER" lands at column 20 and "DEFENDER" at column 50, over the initial
                ' columns of each side in the stats rows.
                ui = "ATTACKER"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + Space(20) + ui + Space(krachtx)

                ui = "DEFENDER"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + Space(20) + ui + Space(krachtx + 50)

                text = text + vbCrLf

                ' The stats columns are: label 20 wide, attacker initial 10, attacker current 20,
                ' defender initial 10, defender current 10.
                ui = "STAT"
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + ui + Space(krachtx)

                ui = "INITIAL"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + ui + Space(krachtx)

                ui = "CURRENT"
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + ui + Space(krachtx)

                ui = "INITIAL"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + ui + Space(krachtx)

                ui = "CURRENT"
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                text = text + ui + Space(krachtx)

                text = text + vbCrLf

                ui = "Readiness"
                If Len(ui) > 29 Then
                    ui = Left(text, 29)
                End If
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)

                ' The attacker's initial value comes from the Start fields. These hold the round-0
                ' snapshot loaded from EditObj, or the value just computed in round 0.
                ui = Trim(Str(Me.StartRdn(1)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                ' Attacker initial and current columns show "?" when no attacker type row was
                ' printed.
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ' The current value is the floored average over surviving attacker individuals. In
                ' round 0 it stays 0, because round 0 fills only the Start fields.
                ui = Trim(Str(newsortDR(1)))
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ' The defender initial value is replaced by "?" when no defender row was printed,
                ' or when the snapshot below is all zeros.
                ui = Trim(Str(Me.StartRdn(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If
                ' For the defender, a round-0 snapshot of all zeros is also treated as unknown and
                ' shown as "?".
                If Me.StartRdn(0) = 0 And Me.StartMor(0) = 0 And Me.StartEntr(0) = 0 And Me.StartXp(0) = 0 Then
                    ui = "?"
                End If
                text = text + ui + Space(krachtx)

                ' The defender's current value only turns into "?" when no defender row was
                ' printed.
                ui = Trim(Str(newsortDR(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                text = text + vbCrLf

                ' Experience follows the same column and "?" rules as readiness.
                ui = "Experience"
                If Len(ui) > 29 Then
                    ui = Left(text, 29)
                End If
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartXp(1)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDXp(1)))
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartXp(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If
                If Me.StartRdn(0) = 0 And Me.StartMor(0) = 0 And Me.StartEntr(0) = 0 And Me.StartXp(0) = 0 Then
                    ui = "?"
                End If
                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDXp(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                text = text + vbCrLf

                ' Morale uses the same layout and "?" rules.
                ui = "Morale"
                If Len(ui) > 29 Then
                    ui = Left(text, 29)
                End If
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartMor(1)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDM(1)))
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartMor(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If
                If Me.StartRdn(0) = 0 And Me.StartMor(0) = 0 And Me.StartEntr(0) = 0 And Me.StartXp(0) = 0 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDM(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                text = text + vbCrLf

                ' Entrenchment uses the same layout and "?" rules.
                ui = "Entrenchment"
                If Len(ui) > 29 Then
                    ui = Left(text, 29)
                End If
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartEntr(1)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDE(1)))
                krachtx = 20 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntAtt < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(Me.StartEntr(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If
                If Me.StartRdn(0) = 0 And Me.StartMor(0) = 0 And Me.StartEntr(0) = 0 And Me.StartXp(0) = 0 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                ui = Trim(Str(newsortDE(0)))
                krachtx = 10 - Len(ui)
                If 0 > krachtx Then krachtx = 0
                If cntDef < 1 Then
                    ui = "?"
                End If

                text = text + ui + Space(krachtx)

                text = text + vbCrLf
                text = text + vbCrLf


                ' The table is wrapped in element markup for DynamicArea: monospaced font, 14 px
                ' line height, area 800 × 500 at offset 20,0.
                text = "[element][type]text[/type][pos]20,0,800,500,1[/pos][fontname]courier.ttf[/fontname][fontsize]12[/fontsize][text]" & text & "[/text][lineheight]14[/lineheight][color]0,0,0,255][/color][/element]"

                ' In quick intercept mode (intercept fire or a delegated run, with
                ' quickInterceptCombat set) neither the table nor any button is created.
                ' handleTimer then plays and closes the battle by itself.
                If Me.resolveId = 0 And (Not ((game.TempCombat.InterceptFire Or game.delegateRunRequest) And game.EditObj.quickInterceptCombat)) Then
                    ' The table area is 850 × 540 at 85,130, covering the area where the graphic
                    ' rows are drawn.
                    Me.resolveId = Me.AddSubPart(New DynamicArea(game, 850, 540, text, OwnBitmap, 85, 130, False, False, True), 85, 130, 850, 540, 0)
                End If

            End If

            ' imap is reused here as the x shift of the bottom buttons.
            imap = 0

            ' With a battle report, the OK/DETAIL/TEXTUAL buttons move 60 px left, leaving room
            ' for BAT.REP at x 640.
            If game.TempCombat.BattleEnded > 0 AndAlso Not IsNothing(game.TempCombat.attBattleReport) AndAlso game.TempCombat.attBattleReport.battleStepCounter > -1 Then
                imap = -60
            End If

            ' In quick intercept mode no button is created, and handleTimer closes the battle by
            ' itself.
            If Not ((game.TempCombat.InterceptFire Or game.delegateRunRequest) And game.EditObj.quickInterceptCombat) Then
                If game.TempCombat.BattleEnded > 0 Then
                    ' Without a report, the buttons sit at x 340, 460 and 580. With one they move
                    ' to 280, 400 and 520, and BAT.REP goes to 640.
                    Me.okid = Me.AddSubPart(New TextButtonPartClass("OK", 100, "Click to return to main screen." & vbCrLf & "Or press SPACE/ESC instead.", OwnBitmap, 580 + imap, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 580 + imap, Me.Hn - 40, 100, 20, 1)
                    Me.detailid = Me.AddSubPart(New TextButtonPartClass("DETAIL", 100, "Click to get deepest detail level.", OwnBitmap, 460 + imap, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 460 + imap, Me.Hn - 40, 100, 20, 1)
                    ' The button is labelled with the other view, so clicking it switches to the
                    ' view the label names.
                    If Me.showdetail = 0 Then
                        Me.typeid = Me.AddSubPart(New TextButtonPartClass("TEXTUAL", 100, "Click to switch to a numerical combat overview.", OwnBitmap, 340 + imap, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 340 + imap, Me.Hn - 40, 100, 20, 1)
                    Else
                        Me.typeid = Me.AddSubPart(New TextButtonPartClass("GRAPHIC", 100, "Click to switch to a graphical combat overview.", OwnBitmap, 340 + imap, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 340 + imap, Me.Hn - 40, 100, 20, 1)
                    End If

                Else

                    ' NEXT ROUND and AUTOPLAY appear only while the player steps rounds manually.
                    ' After AUTOPLAY they are gone on the next redraw and the timer takes over.
                    If Me.playBattle = False And game.EditObj.AutoCombat = False Then

                        ' NEXT ROUND sits at x 290 and AUTOPLAY at x 510, both 200 px wide.
                        Me.roundId = Me.AddSubPart(New TextButtonPartClass("NEXT ROUND", 200, "Click to initiate next Combat Round." & vbCrLf & "Or press SPACE instead.", OwnBitmap, 290, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 290, Me.Hn - 40, 200, 20, 1)
                        Me.playId = Me.AddSubPart(New TextButtonPartClass("AUTOPLAY", 200, "Click to resolve the battle." & vbCrLf & "Or press ESC instead.", OwnBitmap, 510, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 510, Me.Hn - 40, 200, 20, 1)

                    End If

                End If
            End If


            If game.TempCombat.BattleEnded > 0 AndAlso Not IsNothing(game.TempCombat.attBattleReport) AndAlso game.TempCombat.attBattleReport.battleStepCounter > -1 Then
                ' BAT.REP does not depend on quick intercept mode, so it can appear even when no
                ' other button does.
                Me.batRepButId = Me.AddSubPart(New TextButtonPartClass("BAT.REP", 90, "Click to get the battle report.", OwnBitmap, 700 + imap, Me.Hn - 40, False, False, 20, 13, game.MarcFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 700 + imap, Me.Hn - 40, 90, 20, 1)
            End If


            ui = game.EditObj.CombatOneSentence

            ' The else branch replaces ui with the empty custom sentence. The text area is
            ' therefore created only when a custom sentence exists, and ui needs at least two
            ' characters.
            If IsNothing(game.EditObj.CombatOneSentenceCustom) Then
                ' A Nothing value becomes the empty string, so the Length test below is always
                ' reached with a string.
                game.EditObj.CombatOneSentenceCustom = ""
            End If

            If game.EditObj.CombatOneSentenceCustom.Length > 0 Then
                ui = ui + " " + game.EditObj.CombatOneSentenceCustom
            Else
                ui = game.EditObj.CombatOneSentenceCustom
            End If

            If ui.Length > 1 Then
                ' The sentence area is 290 × 60 at the top right, at x 696, beside the defender
                ' roundel.
                Me.TAid = Me.AddSubPart(New TextAreaClass2(game, 290, 3, game.MarcFont5, ui, 15, Me.OwnBitmap, 696, 0, False, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False), 696, 0, 290, 60, 0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws qty1 in col1 and qty2 in col2 at x,y, as boxed numbers when CombatNumbers is on or as
    ''' small blocks otherwise.
    ''' </summary>
    Public Sub DrawBlockies(ByVal qty1 As Integer, ByVal qty2 As Integer, ByVal col1 As Color, ByVal col2 As Color, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, Optional ByVal estQty As Integer = -1)

        Dim numberwidth, startoffset, y7 As Integer
        Dim size As SizeF
        Dim text As String

        ' snelh holds each piece's size (50, 10 or 1) and livery its colour: 1 for col1, 2 for
        ' col2, 3 for a split pair.
        Dim snelh(99) As Integer
        Dim livery(99) As Integer
        ' nr is the index of the last piece. -1 means no pieces, and then the drawing loops do
        ' nothing.
        Dim nr As Integer = -1

        numberwidth = 0
        size = New SizeF

        ' With CombatNumbers on, the counts are drawn as boxed digits. Otherwise they are drawn as
        ' block pieces.
        If game.EditObj.CombatNumbers = True Then

            startoffset = 0

            ' The slot width is measured from the counts as given, before any raise by estQty.
            If qty1 > 0 Then
                text = Trim(Str(qty1))
                size = g.MeasureString(text, game.MarcFont11)
                numberwidth = numberwidth + size.Width
            End If

            If qty2 > 0 Then
                text = Trim(Str(qty2))
                size = g.MeasureString(text, game.MarcFont11)
                numberwidth = numberwidth + size.Width
            End If

            ' Numbers are centred in a 20 px slot, so a 12 px wide number starts 4 px to the
            ' right.
            If numberwidth < 20 Then
                ' The offset is a Double result stored in an Integer, so it is rounded.
                startoffset = (20 - numberwidth) / 2
            End If

            x = x + startoffset

            ' estQty > 0 raises qty1 until qty1 + qty2 reaches the estimate. For example, qty1 3,
            ' qty2 0 and estQty 7 show 7.
            If estQty > 0 And qty1 + qty2 < estQty Then
                qty1 = qty1 + (estQty - (qty1 + qty2))
            End If

            Dim offset As Integer = 0

            If qty1 > 0 Then

                text = Trim(Str(qty1))

                size = g.MeasureString(text, game.MarcFont11)
                ' Each number is framed by a 1 px rectangle in its own colour, one pixel up and
                ' left of the text.
                DrawMod.DrawTextColouredMarc(g, text, game.MarcFont11b, x - 1, y - 1, col1, False)

                DrawMod.DrawRectangle(g, x - 1, y - 1, size.Width + 1, size.Height + 0, col1.R, col1.G, col1.B, col1.A, 1)

                ' The second number starts 2 px after the first one's measured width.
                offset = offset + (2 + size.Width)

            End If

            If qty2 > 0 Then

                text = Trim(Str(qty2))

                size = g.MeasureString(text, game.MarcFont11)
                DrawMod.DrawTextColouredMarc(g, text, game.MarcFont11b, x + offset - 1, y - 1, col2, False)
                DrawMod.DrawRectangle(g, x + offset - 1, y - 1, size.Width + 1, size.Height + 0, col2.R, col2.G, col2.B, col2.A, 1)

            End If

        Else

            ' sn walks the piece list in the drawing loops.
            Dim sn As Integer

            ' Each quantity is capped at 100, which keeps the piece count well inside the
            ' 100-entry arrays.
            If qty1 >= 100 Then qty1 = 100
            ' At 100 each side gives at most 2 fifties, so the list stays far below its 100
            ' entries.
            If qty2 >= 100 Then qty2 = 100

            ' Pieces are 50 = 5×4 block, 10 = 2×4 bar, a 5+5 pair = one bar split in both colours,
            ' and 1 = 2×2 square. Example: qty1 27 and qty2 3 give two col1 bars, seven col1
            ' squares and three col2 squares.
            Do While qty1 > 0 Or qty2 > 0

                ' The largest pieces are taken first, col1 before col2 at each size, so the piece
                ' list is built from large to small.
                If qty1 >= 50 Then
                    nr = nr + 1
                    snelh(nr) = 50
                    livery(nr) = 1
                    qty1 = qty1 - 50
                ElseIf qty2 >= 50 Then
                    nr = nr + 1
                    snelh(nr) = 50
                    livery(nr) = 2
                    qty2 = qty2 - 50
                ElseIf qty1 >= 10 Then
                    nr = nr + 1
                    snelh(nr) = 10
                    livery(nr) = 1
                    qty1 = qty1 - 10
                ElseIf qty2 >= 10 Then
                    nr = nr + 1
                    snelh(nr) = 10
                    livery(nr) = 2
                    qty2 = qty2 - 10
                ElseIf qty1 >= 5 And qty2 >= 5 Then
                    ' A split bar is used only when both sides have 5 to 9 left, and it takes 5
                    ' from each.
                    nr = nr + 1
                    snelh(nr) = 10
                    livery(nr) = 3
                    qty1 = qty1 - 5
                    qty2 = qty2 - 5
                ElseIf qty1 >= 1 Then
                    ' Single units are taken last, one per iteration, until both counts reach 0.
                    nr = nr + 1
                    snelh(nr) = 1
                    livery(nr) = 1
                    qty1 = qty1 - 1
                ElseIf qty2 >= 1 Then
                    nr = nr + 1
                    snelh(nr) = 1
                    livery(nr) = 2
                    qty2 = qty2 - 1
                End If

            Loop

            Dim offsetx As Integer = 0
            Dim offsety As Integer = 0
            ' y7 tracks the bottom of the current line plus a 1 px gap, and becomes offsety when
            ' the drawing wraps.
            y7 = 0
            ' bloc is the x where the first square was drawn, and blos counts squares drawn so
            ' far.
            Dim bloc As Integer = -1
            Dim blos As Integer = 0
            Dim n4 As Integer

            ' Pieces are drawn by size, 50s then 10s then 1s, so larger pieces lead regardless of
            ' colour.
            For n4 = 0 To 2
                ' Each size pass walks the whole list, so pieces of one size keep their list
                ' order: col1 before col2.
                For sn = 0 To nr

                    If (snelh(sn) = 50 And n4 = 0) Or (snelh(sn) = 10 And n4 = 1) Or (snelh(sn) = 1 And n4 = 2) Then

                        If snelh(sn) = 50 Then
                            If livery(sn) = 1 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 5, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If livery(sn) = 2 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 5, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            ' A 50 block is 5 px wide, and its 6 px step leaves a 1 px gap.
                            offsetx = offsetx + 6
                            y7 = offsety + 5
                        End If

                        If snelh(sn) = 10 Then
                            If livery(sn) = 1 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 2, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If livery(sn) = 2 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 2, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            If livery(sn) = 3 Then
                                ' A split bar draws a 1 px col1 strip and a 1 px col2 strip side
                                ' by side.
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 1, 4, col1.R, col1.G, col1.B, col1.A)
                                DrawMod.DrawBlock(g, x + offsetx + 1, y + offsety, 1, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            offsetx = offsetx + 3
                            y7 = offsety + 5
                        End If

                        If snelh(sn) = 1 Then
                            ' The first square drops to a new line under any bars already drawn.
                            ' bloc records the x where squares began, so wrapped square lines
                            ' start there.
                            If offsety = 0 And blos = 0 And offsetx > 0 Then
                                ' The squares move below the bars, to y7, and start again from x
                                ' 0.
                                offsety = y7
                                offsetx = 0
                            End If
                            blos = blos + 1
                            If livery(sn) = 1 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 2, 2, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If livery(sn) = 2 Then
                                DrawMod.DrawBlock(g, x + offsetx, y + offsety, 2, 2, col2.R, col2.G, col2.B, col2.A)
                            End If
                            If bloc = -1 Then
                                bloc = offsetx
                            End If
                            ' Squares are 2 × 2 with a 3 px step, so six fit on a line before the
                            ' 15 px wrap.
                            offsetx = offsetx + 3
                            y7 = offsety + 3
                        End If

                        ' A line wraps once it passes 15 px.
                        If offsetx > 15 Then
                            ' A wrapped line restarts at bloc once squares have begun, so square
                            ' lines stay aligned with the first square.
                            offsetx = 0
                            offsety = y7
                            If bloc <> -1 Then
                                offsetx = bloc
                            End If
                        End If

                    End If

                Next sn

            Next n4

        End If


    End Sub

    ''' <summary>
    ''' att 0 uses the defender's regime and att 1 the attacker's; other values keep the type's
    ''' default symbol. Regime extra graphics take precedence over the people's, and among matching
    ''' extra codes the last one wins.
    ''' </summary>
    Public Function GetSfNrBitmap(ByVal sfnr As Integer, ByVal att As Integer) As Integer

        Dim typet As Integer
        Dim imoda, t, regimex As Integer

        typet = game.Data.SFObj(sfnr).Type
        ' SymbolSprite2ID is the type's default symbol, returned unless a matching extra code is
        ' found.
        imoda = game.Data.SFTypeObj(typet).SymbolSprite2ID
        regimex = -1

        ' Any att other than 0 or 1 leaves regimex at -1, and the default symbol is kept.
        If att = 0 Then
            regimex = game.TempCombat.DefenderRegime
        End If
        If att = 1 Then
            regimex = game.TempCombat.AttackerRegime
        End If

        If regimex > -1 Then

            ' A regime ExtraGraphicUse of -1 means the regime has no extra set, and the people's
            ' set is checked instead.
            If game.Data.RegimeObj(regimex).ExtraGraphicUse > -1 Then
                ' use country bitmaps
                For t = 0 To game.Data.SFTypeObj(typet).ExtraCounter
                    ' The loop does not stop at a match, so with two matching codes the later
                    ' index is returned.
                    If game.Data.SFTypeObj(typet).ExtraCode(t) = game.Data.RegimeObj(regimex).ExtraGraphicUse Then
                        imoda = game.Data.SFTypeObj(typet).ExtraSymbolSprite2ID(t)
                    End If
                Next t
            ElseIf game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse > -1 Then

                ' use people bitmaps
                For t = 0 To game.Data.SFTypeObj(typet).ExtraCounter
                    ' The people's extra graphics are looked up the same way, and the last
                    ' matching code wins.
                    If game.Data.SFTypeObj(typet).ExtraCode(t) = game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse Then
                        imoda = game.Data.SFTypeObj(typet).ExtraSymbolSprite2ID(t)
                    End If
                Next t

            End If

        End If

        Return imoda

    End Function

    ''' <summary>
    ''' Keyboard handling for SPACE (32) and ESC (27) only. Every action is carried out by
    ''' simulating a click inside the matching button, so keys and mouse share one path through
    ''' HandleMouseClick.
    ''' </summary>
    Public Overloads Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass

        Dim uret As New WindowReturnClass

        Try

            ' ESC (27) and SPACE (32) both press OK when it exists. While the battle runs, SPACE
            ' presses NEXT ROUND and ESC presses AUTOPLAY.
            If nr = 27 Or nr = 32 Then

                ' OK exists only after the battle has ended, so while the battle runs this branch
                ' is skipped and the round buttons are tried below.
                If nr > 0 And Me.okid > 0 Then
                    Me.ForwardKey = False
                    ' Clicks one pixel inside the button, because the click hit test excludes the
                    ' edges.
                    uret = Me.HandleMouseClick(SubPartX(Me.SubpartNr(okid)) + 1, SubPartY(Me.SubpartNr(okid)) + 1, 1)
                    ' The flag is set on the click result, so the key counts as handled even if
                    ' the click produced no commands.
                    uret.SetFlag(True)
                End If


                If game.TempCombat.BattleEnded > 0 Then

                    ' ForwardKey True leaves at once and returns the OK click's result as it is.
                    If Me.ForwardKey = True Then
                        Exit Try
                    End If

                    ' An empty command list means the key press produced no close commands. The
                    ' order state is then cleared here and command 3,11 issued.
                    If uret.Counter = -1 Then

                        ' This cleanup matches the OK click's: the coordinate list, sentence,
                        ' order and target are cleared. In addition, the selected unit and bomb
                        ' mode are cleared here.
                        game.EditObj.TempCoordList.DeActivate()
                        game.EditObj.CombatOneSentence = ""
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        game.EditObj.UnitSelected = -1
                        game.EditObj.OrderBombMode = 0
                        game.EditObj.TempMovePathList = New CoordList

                        ' Command 3,11 is added only when the simulated click produced none, so
                        ' commands are not doubled.
                        uret.AddCommand(3, 11)

                    End If

                    uret.SetFlag(True)
                    Return uret

                Else

                    ' SPACE steps one round through NEXT ROUND when that button exists.
                    If nr = 32 And Me.roundId > 0 Then
                        Me.ForwardKey = False
                        uret = Me.HandleMouseClick(SubPartX(Me.SubpartNr(roundId)) + 1, SubPartY(Me.SubpartNr(roundId)) + 1, 1)
                        uret.SetFlag(True)
                        Return uret
                    End If

                    ' ESC starts autoplay through AUTOPLAY when that button exists.
                    If nr = 27 And Me.playId > 0 Then
                        Me.ForwardKey = False
                        uret = Me.HandleMouseClick(SubPartX(Me.SubpartNr(playId)) + 1, SubPartY(Me.SubpartNr(playId)) + 1, 1)
                        uret.SetFlag(True)
                        Return uret
                    End If

                End If

            End If

        Catch

        End Try

        ' Any exception inside the Try is discarded, and uret is returned as it stood at that
        ' point.
        Return uret


    End Function

    ''' <summary>
    ''' Finds the first subpart whose interior holds the point and acts on it by id. Each button
    ''' returns at once with the flag set, so at most one action runs per click.
    ''' </summary>
    Public Overloads Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i6, i7 As Integer
        Dim uret As New WindowReturnClass
        Dim uret2 As New WindowReturnClass

        ' With no subparts, the click falls straight through to the unhandled return.
        If Me.SubPartCounter > -1 Then
            For i7 = 0 To Me.SubPartCounter

                If x > Me.SubPartX(i7) And x < Me.SubPartX(i7) + Me.SubPartW(i7) Then
                    If y > Me.SubPartY(i7) And y < Me.SubPartY(i7) + Me.SubPartH(i7) Then

                        ' SubPartID maps the list position to the id that AddSubPart returned,
                        ' which is what the id fields store.
                        i6 = Me.SubPartID(i7)

                        ' The choice is also stored in EditObj.CombatTextual, which the
                        ' constructor reads. The handler then returns PopupValue 7 with command
                        ' 5,14.
                        If i6 = Me.typeid Then

                            ' The field and EditObj are flipped together, so a new window built
                            ' afterwards opens in the chosen view.
                            If Me.showdetail = 0 Then
                                Me.showdetail = 1
                                game.EditObj.CombatTextual = True
                            Else
                                Me.showdetail = 0
                                game.EditObj.CombatTextual = False
                            End If

                            ' PopupValue 7 with command 5,14 is returned instead of a redraw, so
                            ' the view switch is carried out outside this window.
                            game.EditObj.PopupValue = 7
                            uret.AddCommand(5, 14)

                            uret.SetFlag(True)
                            Return uret
                        End If

                        If i6 = Me.batRepButId Then
                            ' The attacker's report is handed over, and the defender report is
                            ' cleared so it does not show.
                            game.EditObj.HisAttBattleReport = game.TempCombat.attBattleReport
                            game.EditObj.HisDefBattleReportForHisWindow = Nothing

                            ' PopupValue 37 with command 5,14 opens the report outside this
                            ' window.
                            game.EditObj.PopupValue = 37
                            uret.AddCommand(5, 14)
                            uret.SetFlag(True)
                            Return uret
                        End If

                        If i6 = Me.playId Then
                            ' Setting playBattle before the redraw removes NEXT ROUND/AUTOPLAY.
                            ' handleTimer then runs a round every 250 ms.
                            Me.playBattle = True
                            ' The redraw runs before the timer's next tick, so the stepping
                            ' buttons vanish at once.
                            Me.dostuff()

                            uret.SetFlag(True)
                            Return uret
                        End If

                        If i6 = Me.roundId Then
                            ' DoRound runs before dostuff so the redraw shows the new round.
                            ' Resetting lasttime delays the next timer-driven round.
                            Me.game.TempCombat.DoRound()
                            Me.dostuff()
                            ' lasttime is reset after the round, so autoplay or autocombat waits a
                            ' full 250 ms before its next round.
                            Me.lasttime = Now

                            uret.SetFlag(True)
                            Return uret
                        End If

                        If i6 = Me.detailid Then
                            ' PopupValue 8 with command 5,14 requests the deepest detail level.
                            game.EditObj.PopupValue = 8
                            uret.AddCommand(5, 14)
                            uret.SetFlag(True)
                            Return uret
                        End If

                        If i6 = Me.resolveId Then

                            ' Clicks in the textual table are passed on in the part's local
                            ' coordinates, and the part is flagged.
                            Dim uret3 As Integer = Me.SubPartList(i7).Click(x - SubPartX(i7), y - SubPartY(i7), 1)

                            ' Only the table part is flagged, and the value Click returned is not
                            ' used.
                            Me.SubPartFlag(i7) = True

                            uret.SetFlag(True)
                            Return uret

                        End If

                        If i6 = Me.okid Then

                            ' EndTheBattle runs before the order state is cleared. If it returns a
                            ' result (card popup or reload), that result replaces the commands
                            ' built here.
                            uret2 = Me.EndTheBattle()

                            ' A fresh CoordList replaces the move path rather than clearing it.
                            game.EditObj.TempMovePathList = New CoordList

                            game.EditObj.TempCoordList.DeActivate()
                            game.EditObj.CombatOneSentence = ""
                            game.EditObj.OrderType = 0
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1

                            ' Any event sound still playing is stopped when the window closes.
                            SoundMod.STopEventWave()

                            ' Commands 6,0 and 3,11 are the default close. They are discarded when
                            ' EndTheBattle returned its own result.
                            uret.AddCommand(6, 0)

                            uret.AddCommand(3, 11)

                            If IsNothing(uret2) = False Then
                                uret = uret2
                            End If

                            uret.SetFlag(True)
                            Return uret
                        End If
                    End If
                End If

            Next i7

            ' A click outside every subpart is reported as not handled.
            uret.SetFlag(False)
            Return uret
        Else
            uret.SetFlag(False)
            Return uret
        End If

    End Function


    ''' <summary>
    ''' Ends the combat, then applies any pending action card. Area cards open popup 1 with the
    ''' card's area data and unit-select cards open popup 3, both with PopUpRefresh as follow-up;
    ''' other cards are played at once. Returns Nothing when no follow-up is needed.
    ''' </summary>
    Public Function EndTheBattle() As WindowReturnClass

        ' uret2 is returned only by the card and message branches. Every other path falls through
        ' and returns Nothing.
        Dim uret2 As WindowReturnClass = New WindowReturnClass

        ' The combat is ended first, so a card is played only after the battle's outcome has been
        ' applied.
        game.TempCombat.EndBattle()

        ' DoCardSlot is -1 unless something set it after the constructor cleared it.
        If game.EditObj.DoCardSlot > -1 Then

            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then

                ' The pre-event runs before the popup, for both popup kinds.
                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)

                ' The card's area data is copied to EditObj for popup 1. PopUpRefresh clears it
                ' again after the popup.
                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                game.EditObj.PopupValue = 1
                uret2.AddCommand(5, 10)
                ' PopUpRefresh is installed as the delegate, so this window redraws and the area
                ' fields are reset once the popup closes.
                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                uret2.SetFlag(True)
                Return uret2

            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True Then

                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)

                ' Unit-select cards use popup 3 and no area data.
                game.EditObj.PopupValue = 3
                uret2.AddCommand(5, 10)

                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                uret2.SetFlag(True)
                Return uret2

            Else

                'PLAY CARD
                Dim i5 As Integer

                ' The message count is taken before the card is played, to detect messages the
                ' card adds.
                i5 = game.Data.RegimeObj(game.Data.Turn).MessCounter

                ' Other cards are played at once, with no popup before them.
                game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                Dim i2, i3, i4 As Integer

                ' A card that sets LoadGame triggers the load here and returns command 3,4 at
                ' once, skipping the production checks.
                If Len(game.Data.LoadGame) > 0 Then

                    ' The wait cursor is shown while the game loads, and reset afterwards.
                    game.FormRef.Cursor = Cursors.WaitCursor

                    ' The form reference is held across LoadGameNow and written back afterwards.
                    Dim fs As Form = game.FormRef

                    game.HandyFunctionsObj.LoadGameNow()

                    ' The saved form is cast back to Form1 and reassigned after LoadGameNow.
                    game.FormRef = CType(fs, Form1)

                    game.FormRef.Cursor = Cursors.Default

                    ' Command 3,4 is returned without the production check or the message popup.
                    uret2.AddCommand(3, 4)

                    Return uret2

                End If


                ' i3 counts the production lines cancelled.
                i3 = 0

                ' After the card, production lines in own locations on the selected map that can
                ' no longer be produced are cancelled with their progress reset. The player is
                ' told how many were dropped.
                For i4 = 0 To game.Data.LocCounter
                    ' Only locations whose hex on the selected map belongs to the current regime
                    ' are checked.
                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(i4).X, game.Data.LocObj(i4).Y).Regime = game.Data.Turn Then
                        ' Each location has four production slots, 0 to 3. A value of -1 means the
                        ' slot is empty.
                        For i2 = 0 To 3
                            If game.Data.LocObj(i4).Production(i2) > -1 Then

                                ' A line that can no longer be produced is cleared together with
                                ' its point remainder and percent, so no progress carries over.
                                If game.HandyFunctionsObj.CanProduceItem(i4, game.Data.Turn, game.Data.LocObj(i4).Production(i2), -1, False, True).result = False Then
                                    i3 = i3 + 1
                                    game.Data.LocObj(i4).Production(i2) = -1
                                    game.Data.LocObj(i4).ProdPointRemainder(i2) = 0
                                    game.Data.LocObj(i4).ProdPercent(i2) = 0

                                End If

                            End If
                        Next i2

                    End If


                Next i4


                If i3 > 0 Then
                    ' Str adds a leading space before the count, so the message begins with a
                    ' space.
                    MsgBox(Str(i3) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns : East")
                End If


                ' New messages open the message popup, with FromMessage set to the new count.
                If game.Data.RegimeObj(game.Data.Turn).MessCounter > i5 Then
                    ' PopupValue 0 with FromMessage set to the new count opens the message popup,
                    ' with PopUpRefresh as follow-up.
                    game.EditObj.PopupValue = 0
                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                    uret2.AddCommand(5, 10)
                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                    uret2.SetFlag(True)
                    Return uret2
                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Drives automatic rounds when CombatSim is off and autocombat, autoplay or quick intercept
    ''' mode is active. In quick mode a finished battle is also closed here, as OK would do.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass

        Dim tempdate As Date
        Dim tempspan As TimeSpan
        Dim uret As New WindowReturnClass

        ' Without a combat there is nothing to time, so the tick is reported as not handled.
        If IsNothing(game.TempCombat) Then
            uret.SetFlag(False)
            Return uret
        End If

        ' With CombatSim on, no round is played here. A quick battle that has already ended is
        ' still closed below.
        If game.EditObj.CombatSim = False Then

            ' Rounds run only while the battle is unfinished and autocombat, autoplay or quick
            ' intercept mode is active.
            If game.TempCombat.BattleEnded = 0 And (game.EditObj.AutoCombat = True Or Me.playBattle = True Or ((game.TempCombat.InterceptFire Or game.delegateRunRequest) And game.EditObj.quickInterceptCombat)) Then

                tempdate = Now()
                tempspan = tempdate.Subtract(Me.lasttime)

                ' Rounds are paced at 250 ms, reading only the seconds and milliseconds of the
                ' span (1 s 300 ms gives 1300). Quick intercept mode skips the pacing.
                If tempspan.Milliseconds + (tempspan.Seconds * 1000) > 250 Or ((game.TempCombat.InterceptFire Or game.delegateRunRequest) And game.EditObj.quickInterceptCombat = True) Then
                    ' The round is played before the redraw, so each tick shows the new state.
                    game.TempCombat.DoRound()
                    Me.dostuff()
                    ' The pacing restarts after the redraw, so drawing time does not shorten the
                    ' next 250 ms wait.
                    Me.lasttime = Now

                    uret.SetFlag(True)
                    Return uret
                End If

            End If

        End If

        ' A finished quick intercept battle is closed here with the OK cleanup. It adds command
        ' 6,0 only, without 3,11.
        If game.TempCombat.BattleEnded > 0 AndAlso ((game.TempCombat.InterceptFire Or game.delegateRunRequest) And game.EditObj.quickInterceptCombat) Then

            ' EndTheBattle runs before the cleanup, as with OK, so a card or message popup can
            ' replace the default result.
            Dim uret2 As WindowReturnClass = Me.EndTheBattle()

            game.EditObj.TempCoordList.DeActivate()
            game.EditObj.CombatOneSentence = ""
            game.EditObj.OrderType = 0
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1

            SoundMod.STopEventWave()

            ' A fresh result is built, so only the close command is returned.
            uret = New WindowReturnClass()

            uret.AddCommand(6, 0)

            If IsNothing(uret2) = False Then
                uret = uret2
            End If

            uret.SetFlag(True)
            Return uret

        End If

        ' When no round is due and nothing needs closing, the tick is reported as not handled.
        uret.SetFlag(False)
        Return uret

    End Function

    ''' <summary>
    ''' Runs after a card popup closes. Clears the area selection so it does not carry over, then
    ''' redraws.
    ''' </summary>
    Public Sub PopUpRefresh()

        ' The area fields are reset to -1, so a later popup or click does not reuse this card's
        ' area.
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        ' The redraw shows the combat state after the card popup has closed.
        Me.dostuff()

    End Sub

End Class
