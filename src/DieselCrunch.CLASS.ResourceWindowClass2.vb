''' <summary>
''' Draws the main game screen's top bar and handles its input. The bar holds the turn regime's
''' roundel, the round or date text, the status slots, the victory gauge, the MAP/HIS mode tabs, the
''' panel tabs and the end-turn arrow. dostuff rebuilds the whole bitmap and every mouse region from
''' nothing; the constructor, DoRefresh, hover changes, tab clicks and key shortcuts all go through
''' it. Clicks and F-keys toggle game.EditObj.SetViewMode2, which dostuff reads back into
''' CurrentView, and they return command lists for the caller to act on. Ending a turn is two-phase:
''' a popup's answer reaches PopUpRefresh, which only sets flags, and the next handleTimer call acts
''' on them through DoEndTurnStuff while also stepping a delegated AI run.
''' </summary>
Public Class ResourceWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Set True by HandleMouseClick just before the end-turn confirmation or PBEM chat popup opens.
    ''' PopUpRefresh keeps it True only when answer 1 was chosen, and handleTimer then clears it and
    ''' calls DoEndTurnStuff.
    ''' </summary>
    Dim EndingTurn As Boolean
    Dim Surrendering As Boolean
    Dim RealSurrendering As Boolean
    ''' <summary>
    ''' When True, PopUpRefresh only clears it and redraws, leaving EndingTurn and
    ''' game.EditObj.AnswerChosen untouched.
    ''' </summary>
    Dim JustAMessage As Boolean
    Dim AskingAboutMetrics As Boolean
    ''' <summary>
    ''' Marks that the open popup is the PBEM chat console raised by the end-turn button, so
    ''' PopUpRefresh takes its chat branch and clears it.
    ''' </summary>
    Dim AskingAboutChat As Boolean
    Dim Info1Id As Integer
    Dim info2id As Integer
    Dim ShowString As String
    Dim ShowTime As Date
    ''' <summary>
    ''' w is the screen width taken at construction and h is the fixed bar height of 75; both size
    ''' the bitmap that dostuff recreates and place items against the right edge.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' Copy of game.EditObj.SetViewMode2 taken on each redraw after AI and history overrides; 0
    ''' means no panel is open, and any other value selects which tab DrawTabs draws as active and
    ''' where the highlight goes.
    ''' </summary>
    Dim CurrentView As Integer
    ''' <summary>
    ''' tab1 to tab7 hold the MouseCounter index of each panel tab's region from the last DrawTabs,
    ''' or -1 when that tab is the current view; HandleKeyPress clicks these rectangles for the
    ''' F-key shortcuts.
    ''' </summary>
    Dim tab1 As Integer
    Dim tab2 As Integer
    Dim tab3 As Integer
    Dim tab4 As Integer
    Dim tab5 As Integer
    Dim tab6 As Integer
    Dim tab7 As Integer
    Dim tab8 As Integer
    Dim tab9 As Integer
    ''' <summary>
    ''' Indexes of the MAP and HIS regions recorded by dostuff in the layouts where those tabs are
    ''' clickable.
    ''' </summary>
    Dim screenMap As Integer
    Dim screenHis As Integer
    Dim tab13 As Integer
    Dim tab11 As Integer
    Dim tab12 As Integer
    ''' <summary>
    ''' Tab names fetched once in the constructor from GetUDSmanagementTabName for tabs 1 to 3 and
    ''' not refreshed afterwards.
    ''' </summary>
    Dim tab13name As String
    Dim tab11name As String
    Dim tab12name As String
    ''' <summary>
    ''' Sub-part ids of the buttons; 0 means no button. dostuff removes each one and zeroes its id
    ''' on every redraw, and HandleMouseClick matches clicks against these ids.
    ''' </summary>
    Dim butNextTurnId As Integer
    Dim butNextTurnId2 As Integer
    Dim butHistoryId As Integer
    Dim butPlayId As Integer
    Dim butPollId As Integer
    Dim butChatId As Integer
    ''' <summary>
    ''' MouseData value of the clickable region under the pointer, or -1 when there is none.
    ''' DrawOneTab gets it as a per-tab hover flag, and HandleMouseMove redraws only when it
    ''' changes.
    ''' </summary>
    Dim MouseOverWhichTab As Integer
    ''' <summary>
    ''' Sub-part id of the DIARY button added by DrawResources.
    ''' </summary>
    Dim cinButId As Integer
    ''' <summary>
    ''' Kill counts and hex VP totals kept from the last full VP computation. They are valid only
    ''' while game.EditObj.resourceVpCacheSet is True; the constructor clears that flag and the VP
    ''' drawers set it after a complete draw.
    ''' </summary>
    Dim cacheKillA As Integer
    Dim cacheKillB As Integer
    Dim cacheTotalVp As Integer
    Dim cacheVpA As Integer
    ''' <summary>
    ''' Incremented on every handleTimer tick during a delegated run. The VP drawers take it Mod 97
    ''' as the width of the animated red strip, so the strip grows from 0 to 96 pixels and starts
    ''' over.
    ''' </summary>
    Dim delegateTimerTick As Long
    ''' <summary>
    ''' Time of the last DelegateStep call. It starts at the default Date value, so on the first
    ''' tick of a run the elapsed time is far above any step interval and a step fires at once.
    ''' </summary>
    Dim delegateLastTimeStamp As Date
    Dim delegateStep As Integer
    ''' <summary>
    ''' Minimum milliseconds between two delegate steps, set to 200 on the first tick of a run.
    ''' </summary>
    Dim delegateStepTimeStep As Long
    Dim delegateMemory1 As Boolean

    ''' <summary>
    ''' askAboutDelegate is True while the delegation question is open; PopUpRefresh turns the
    ''' answer into launchDelegate (Run Del.) or launchEndTurn (End Turn), and handleTimer consumes
    ''' both.
    ''' </summary>
    Dim askAboutDelegate As Boolean = False
    Dim launchDelegate As Boolean = False
    Dim launchEndTurn As Boolean = False

    Dim tempGuiDown As Boolean
    Dim tempRightDown As Boolean
    Dim tempLeftDown As Boolean

    ''' <summary>
    ''' Callback that the popup system runs after a question closes; it is registered through
    ''' game.EditObj.MyDelegate. It converts game.EditObj.AnswerChosen into flags and checks the
    ''' pending question in a fixed order: delegation question first, then a plain message, then the
    ''' chat or end-turn confirmation.
    ''' </summary>
    Overloads Sub PopUpRefresh()

        If askAboutDelegate Then
            ' Answer 1 is Run Del. and any other answer is End Turn. launchEndTurn also makes
            ' DoEndTurnStuff skip the delegation question, so the next tick ends the turn straight
            ' away instead of asking again.
            If game.EditObj.AnswerChosen = 1 Then
                launchDelegate = True
            Else
                launchEndTurn = True
            End If

            ' Cleared before the redraw, so a later end-turn request can ask the delegation
            ' question again.
            askAboutDelegate = False
            Me.DoRefresh()
            Return
        End If

        If JustAMessage = True Then
            JustAMessage = False
            Me.DoRefresh()
            Exit Sub
        End If


        ' Every other closed popup also drops any card held in hand.
        game.EditObj.HandCard = -1

        ' Chat branch, used after the end-turn button in a PBEM game. EndingTurn survives only
        ' when it was already set and the chat console returned answer 1; any other answer cancels
        ' the pending end of turn.
        If AskingAboutChat Then
            AskingAboutChat = False
            If EndingTurn And game.EditObj.AnswerChosen = 1 Then

                EndingTurn = True

            Else

                EndingTurn = False
            End If
            ' Resetting the answer stops a stale value from confirming a later question.
            game.EditObj.AnswerChosen = 0
        Else

            ' Plain confirmation branch: answer 1 is Yes. The chat button alone never sets
            ' EndingTurn, so its popup always leaves EndingTurn False here.
            If EndingTurn And game.EditObj.AnswerChosen = 1 Then

                EndingTurn = True

            Else

                EndingTurn = False
            End If
            game.EditObj.AnswerChosen = 0
        End If
        DoRefresh()
    End Sub

    ''' <summary>
    ''' A confirmed end of turn (EndingTurn, or End Turn at the delegation question) goes on to
    ''' DoEndTurnStuff. Run Del. starts the delegated run as the sidebar's RUN does; while it runs
    ''' a delegated unit moves every delegateStepTimeStep ms and the bar shows its strip.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        ' End-turn requests win over everything else on this tick, delegation steps included.
        ' EndingTurn is cleared before the call so it fires only once; launchEndTurn is cleared
        ' inside DoEndTurnStuff after its delegation check has been skipped.
        If EndingTurn Or launchEndTurn Then
            EndingTurn = False
            Return DoEndTurnStuff()
        End If
        Dim r As New WindowReturnClass
        ' Starting a run: the regime's sandAI is prepared once, the run request is raised for the
        ' ticks that follow, the right sidebar mode is reset to 0, and command (4, 68) is returned
        ' with this tick.
        If launchDelegate Then
            launchDelegate = False
            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(True)
            game.delegateRunRequest = True
            game.EditObj.rightSideBarMode = 0
            r.AddCommand(4, 68)
        End If
        ' This block runs on every tick while the run request stands. game.delegateRunning marks
        ' that the run has started, so the 200 ms interval is set only on its first tick.
        If game.delegateRunRequest Then
            If Not game.delegateRunning Then
                game.delegateRunning = True
                delegateStepTimeStep = 200
            End If
            delegateTimerTick += 1
            ' The step is throttled by wall-clock time, not by tick count. For example, if ticks
            ' arrive every 50 ms, DelegateStep is called on about every fourth tick; the ticks in
            ' between only advance delegateTimerTick.
            If (Date.Now - delegateLastTimeStamp).TotalMilliseconds >= delegateStepTimeStep Then
                delegateLastTimeStamp = Date.Now
                Dim s As WindowReturnClass = game.DC2AIObj.DelegateStep()
                ' Commands returned by DelegateStep are copied into r in order. The loop runs to
                ' s.Counter inclusive, so a Counter of -1 copies nothing.
                For i As Integer = 0 To s.Counter
                    r.AddCommand(s.CommandType(i), s.CommandData(i))
                Next
            End If
            ' Added on every tick of the run, whether or not a step was due on it.
            r.AddCommand(4, 12)
        End If
        Return r
    End Function

    ''' <summary>
    ''' The base window is given the full screen width and a 75-pixel height. The constructor then
    ''' stores the lower window and rectangle and picks the initial panel before the first draw.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, tGame.ScreenWidth, 75, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        NewGfx = True
        ' Clearing the cache flag makes the first VP draw recount kills and scan the map instead
        ' of reusing the cache fields, which start at 0.
        game.EditObj.resourceVpCacheSet = False

        w = tGame.ScreenWidth
        h = 75
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect

        CurrentView = 0

        ' The help panel (view 9) opens automatically only once: in round 1, when RuleVar(988) is
        ' above 0, outside AI activity and history mode (OrderType 26), and only while
        ' helpAlreadyOpened is False. Setting that flag stops later constructions from opening it
        ' again.
        If game.AIRunning = False And Not game.EditObj.AIMoving And game.EditObj.OrderType <> 26 Then


            If game.EditObj.helpAlreadyOpened = False Then
                If game.Data.Round = 1 Then
                    If game.Data.RuleVar(988) > 0 Then

                        game.EditObj.helpAlreadyOpened = True
                        CurrentView = 9
                        ' SetViewMode2 is set as well because dostuff overwrites CurrentView from
                        ' it on every redraw.
                        game.EditObj.SetViewMode2 = 9

                    End If
                End If
            End If
        End If


        tab11name = game.HandyFunctionsObj.GetUDSmanagementTabName(1, False)
        tab12name = game.HandyFunctionsObj.GetUDSmanagementTabName(2, False)
        tab13name = game.HandyFunctionsObj.GetUDSmanagementTabName(3, False)


        ' Drawing at once gives the bitmap and the mouse regions their content before the first
        ' mouse or key event arrives.
        dostuff()

    End Sub


    ''' <summary>
    ''' Tracks which clickable region is under the pointer and redraws only when that changes. Hover
    ''' highlights therefore update without repainting the bar on every mouse move.
    ''' </summary>
    Public Overrides Function HandleMouseMove(x As Integer, y As Integer) As WindowReturnClass
        Dim ReturnObj As WindowReturnClass = MyBase.HandleMouseMove(x, y)
        If y < 60 Then 'This prevent clicking on below windows in toolbar/title area
            ReturnObj.NoMouseClickBelow = True
        End If

        Dim newLine As Integer = -1
        ' Regions are scanned from the last added down to the first, and newLine is overwritten on
        ' each hit, so the lowest-index hit wins. Only regions with MouseData above 0 count, which
        ' leaves out the tooltip-only regions added with -1.
        For i = MouseCounter To 0 Step -1
            If MouseData(i) > 0 Then
                ' The comparisons are strict, so a point exactly on a region's left or top edge
                ' does not count as inside it.
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        newLine = MouseData(i)
                    End If
                End If
            End If
        Next
        If newLine > 0 Then
            ' For example, moving from BRIEF (1) to STATS (2) changes MouseOverWhichTab from 1 to
            ' 2, plays the hover sound when EmpireStyle is on, and redraws with STATS highlighted.
            If MouseOverWhichTab <> newLine Then
                If game.EmpireStyle = True Then
                    SoundMod.PlayAWave(game.AppPath & "sound/interface/mouseover.wav", game.EditObj, False, 0)
                End If
                MouseOverWhichTab = newLine
                dostuff()
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Else
            ' Leaving all clickable regions resets the value to -1 and redraws once; further moves
            ' over empty space return without redrawing.
            If MouseOverWhichTab > 0 Then
                MouseOverWhichTab = -1
                dostuff()
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        End If
        Return ReturnObj

    End Function

    ''' <summary>
    ''' Base-class refresh hook; it rebuilds the whole bar.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub


    ''' <summary>
    ''' Rebuilds the bar from scratch. It removes the old buttons, clears the mouse regions and the
    ''' bitmap, then draws the background rows, date, status slots, tabs, VP gauge and buttons in
    ''' that order, each step adding its own regions. Later drawing covers earlier drawing, and
    ''' later regions come after earlier ones in the mouse list.
    ''' </summary>
    Sub dostuff()


        ' The don't-show-AI-moves preference is copied into the game data on every redraw.
        game.Data.DontShowAIMove = game.EditObj.dontShowAImoves

        Dim g As Graphics
        Dim ImAIOrView1 As Boolean = False
        ' ImAIOrView1 selects the reduced layout used during AI turns, AI thread runs, AI movement
        ' and history mode (OrderType 26). That layout has no status slots, panel tabs, VP gauge
        ' or end-turn arrow, and it has a MINI button.
        If game.AIRunning = True Or game.AIThreadRunning = True Or (game.AIRunning = True And game.AIThreadRunning = False And game.EditObj.AIMoving = True) Then

            ImAIOrView1 = True

        End If


        If game.EditObj.OrderType = 26 Then
            ImAIOrView1 = True
        End If



        If game.AIRunning = True Or game.AIThreadRunning = True Or game.EditObj.AIMoving Then
            ImAIOrView1 = True
        End If

        ' Each button is removed and its id zeroed before drawing, because the steps below add a
        ' button again only when its conditions hold. A button whose conditions no longer hold
        ' therefore disappears along with its click case.
        If cinButId > 0 Then
            RemoveSubPart(cinButId)
            cinButId = 0
        End If
        If butHistoryId > 0 Then
            RemoveSubPart(butHistoryId)
            butHistoryId = 0
        End If
        If butPlayId > 0 Then
            RemoveSubPart(butPlayId)
            butPlayId = 0
        End If
        If butNextTurnId > 0 Then
            RemoveSubPart(butNextTurnId)
            butNextTurnId = 0
        End If
        If butNextTurnId2 > 0 Then
            RemoveSubPart(butNextTurnId2)
            butNextTurnId2 = 0
        End If
        If butPollId > 0 Then
            RemoveSubPart(butPollId)
            butPollId = 0
        End If
        If butChatId > 0 Then
            RemoveSubPart(butChatId)
            butChatId = 0
        End If

        ' In AI or history mode, any open panel except view 7 is forced closed. View 7 is the one
        ' the MINI button opens.
        If game.AIRunning = False And Not game.EditObj.AIMoving And game.EditObj.OrderType <> 26 Then

        Else

            If game.EditObj.SetViewMode2 <> 7 Then
                game.EditObj.SetViewMode2 = 0
            End If


        End If

        CurrentView = game.EditObj.SetViewMode2


        ' Regions are rebuilt from an empty list, so every MouseCounter index stored in tab1 to
        ' tab7, screenMap and screenHis refers to this redraw only.
        ClearMouse()
        NewBackGroundAndClearAll(w, h, -1)
        g = Graphics.FromImage(OwnBitmap)


        ' Highlight behind the selected tab. It has an 8-pixel left cap, a 16-pixel right cap, and
        ' the middle filled with slices of up to 160 pixels, the last one clipped. Example: an
        ' 80-pixel tab at x 500 gets caps at 500 and 564 and one middle slice at 508 that is 56
        ' pixels wide (580 - 16 - 508).
        If CurrentView > 0 Then
            Dim selectedRect As Rectangle = DrawMod.GetRectForTab(CurrentView, False)

            Dim b As Bitmap = BitmapStore.GetBitmap(game.MARCTAB, 0)
            DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 20, 8, 75), New Rectangle(selectedRect.X, 0, 8, 75))

            b = BitmapStore.GetBitmap(game.MARCTAB, 0)
            DrawMod.DrawSimplePart2(g, b, New Rectangle(170, 20, 16, 75), New Rectangle(selectedRect.X + selectedRect.Width - 16, 0, 16, 75))

            Dim x1 As Integer = selectedRect.X + 8
            Dim width As Integer = 160
            While x1 < selectedRect.X + selectedRect.Width

                If x1 + width > selectedRect.X + selectedRect.Width - 16 Then width = selectedRect.X + selectedRect.Width - 16 - x1
                b = BitmapStore.GetBitmap(game.MARCTAB, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(10, 20, width, 75), New Rectangle(x1, 0, width, 75))

                x1 += 160
            End While
        End If


        ' Dark 5-pixel strips along the bottom corners in the normal layout; each is skipped while
        ' EditObj.RightDown or LeftDown is set.
        If ImAIOrView1 = False Then
            If Not game.EditObj.RightDown Then
                DrawMod.DrawBlock(g, w - 320, 70, 320, 5, 0, 0, 0, 200)
            End If
            If Not game.EditObj.LeftDown Then
                DrawMod.DrawBlock(g, 0, 70, 250, 5, 0, 0, 0, 200)
            End If
        End If

        Dim xx2 As Integer = 0
        Dim yy2 As Integer = 35

        ' Seven 42-pixel grid tiles at y 35 from x 0 to 294; the seventh uses the cap cell at
        ' source x 87.
        Dim t As Integer = 0
        While t <= 6
            If t = 6 Then
                Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(87, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
            Else
                Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(44, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
            End If
            xx2 += 42

            t += 1
        End While

        ' In the normal layout two rows are laid from the screen width leftwards: 10 tiles at y 35
        ' and 23 tiles at y 5, each row ending with the cap cell at source x 1. With a width of
        ' 1920, the y-35 row's last tile lands at 1542 (1920 - 9 × 42).
        If ImAIOrView1 = False Then
            xx2 = game.ScreenWidth
            yy2 = 35
            t = 0
            While t <= 9
                If t = 9 Then
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(1, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                Else
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(44, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                End If
                xx2 -= 42

                t += 1
            End While

            xx2 = game.ScreenWidth
            yy2 = 5
            t = 0
            While t <= 22
                If t = 22 Then
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(1, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                Else
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(44, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                End If
                xx2 -= 42

                t += 1
            End While
        Else
            ' In the AI or history layout there is one row of 11 tiles at y -3, starting 30 pixels
            ' past the right edge.
            xx2 = game.ScreenWidth + 30
            yy2 = -3
            t = 0
            While t <= 10
                If t = 10 Then
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(1, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                Else
                    Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(44, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
                End If
                xx2 -= 42

                t += 1
            End While
        End If


        ' The horizontal strip bitmap is repeated every 256 pixels along the top edge.
        xx2 = 0
        yy2 = 0
        While xx2 < game.ScreenWidth
            Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_SMALLBARHORIZ, 0)
            DrawMod.DrawSimple(g, b, xx2, yy2)
            xx2 += 256
        End While

        xx2 = 0
        yy2 = 5
        ' The left row at y 5 has 8 tiles, or 10 when RuleVar(708) is above 0. The same rule
        ' decides below whether a VP gauge is drawn, and 10 tiles reach x 420, past the gauge
        ' frame's end at 383.
        Dim totSlots As Integer = 7
        If game.Data.RuleVar(708) > 0 Then
            totSlots = 9
        End If

        Dim t2 As Integer = 0

        While t2 <= totSlots
            If t2 = totSlots Then
                Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(87, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
            Else
                Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(44, 87, 42, 42), New Rectangle(xx2, yy2, 42, 42))
            End If

            xx2 += 42
            t2 += 1
        End While


        ' The date is drawn in every layout.
        DrawDate(g)

        ' Normal layout: status slots, panel tabs and, under RuleVar(708), the compact gauge when
        ' RuleVar(717) is above 0, otherwise the bar gauge.
        If ImAIOrView1 = False Then
            DrawPP(g)


            DrawTabs(g)


            If game.Data.RuleVar(708) > 0 Then
                If game.Data.RuleVar(717) > 0 Then
                    DrawVP_Dc5(g)
                Else
                    DrawVP(g)
                End If
            End If


        ElseIf ImAIOrView1 = True And (game.EditObj.SetViewMode2 <> 7) Then


            ' MINI button in the AI or history layout, except while view 7 is open. It sits at the
            ' larger of centre + 458 and the right edge minus the minimap width. At widths up to
            ' 1040 it is squeezed from 78 to 50 pixels wide. Example: width 1024 with a 300-pixel
            ' minimap gives max(970, 724) = 970.
            If game.ScreenWidth <= 1040 Then

                xx2 = CInt(Math.Max(game.ScreenWidth / 2 + 158 + 300, game.ScreenWidth - DrawMod.GetWidthForMiniMap()))
                Dim b As Bitmap = Nothing
                b = BitmapStore.GetBitmap(game.MARCTABBUTTON, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 78, 33), New Rectangle(xx2, 32, 50, 33))

                Dim s2 As SizeF = g.MeasureString("MINI", DrawMod.TGame.BradatroFont4)
                DrawMod.DrawTextColouredBradatro(g, "MINI", game.BradatroFont4, xx2 + CInt((53 - s2.Width) / 2), 33, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(xx2, 32, 50, 27), "MINIMAP", "View the mini-map. [F8]", 7, -1)

            Else

                xx2 = CInt(Math.Max(game.ScreenWidth / 2 + 158 + 300, game.ScreenWidth - DrawMod.GetWidthForMiniMap()))
                Dim b As Bitmap = Nothing
                b = BitmapStore.GetBitmap(game.MARCTABBUTTON, 0)
                DrawMod.DrawSimple(g, b, xx2, 32)
                Dim s2 As SizeF = g.MeasureString("MINI", DrawMod.TGame.BradatroFont4)
                DrawMod.DrawTextColouredBradatro(g, "MINI", game.BradatroFont4, xx2 + CInt((78 - s2.Width) / 2), 33, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(xx2, 32, 75, 27), "MINIMAP", "View the mini-map. [F8]", 7, -1)
            End If

        End If

        ' End-turn arrow, normal layout only; its button sits at w - 64 (w - 190 + 126), y 19.
        If ImAIOrView1 = False Then
            Dim b As Bitmap = BitmapStore.GetBitmap(game.DC4_TOPRIGHT, 0)
            DrawMod.DrawSimple(g, b, w - 72, 10)
            butNextTurnId = AddSubPart(New ImageButtonPartClass(game.DC4_ARROW1, "End your turn. Let the other players make their moves.", 54, 39, -1, False), w - 190 + 126, 19, 54, 39, 1)
        End If

        ' The roundel of the regime whose turn it is, drawn at 0,0 over the grid rows.
        Dim b4 As Bitmap = BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite, 0)
        DrawMod.DrawSimple(g, b4, 0, 0)

        ' Only when SubProduct is 1. A Chat button appears when this is a PBEM game or chat
        ' messages exist; otherwise a User Poll button appears unless blockTesterPoll is set. Both
        ' occupy 75x24 at 2,3 over the roundel.
        If game.Data.SubProduct = 1 Then
            If game.Data.PbemGameID > 0 Or game.Data.chatMesCounter > -1 Then
                butChatId = AddSubPart(New TextButtonPartClass("Chat", 75, "Talk to your opponent! Click here to go to the PBEM chat console.", OwnBitmap, 2, 3, False, False, 24, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 2, 3, 75, 24, 1)
            Else
                If game.blockTesterPoll = False Then
                    butPollId = AddSubPart(New TextButtonPartClass("User Poll", 75, "Click here to give feedback on this scenario to the Developer!" & vbCrLf & "You can do this at any time. But always do it after you finish the scenario or abandon your game.", OwnBitmap, 2, 3, False, False, 24, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 2, 3, 75, 24, 1)
                End If
            End If
        End If

        ' The MAP and HIS tabs start at x 80 and step by yy (78). DrawOneTab lifts both by 30
        ' pixels because of their labels.
        Dim xx As Integer = 80
        Dim yy As Integer = 78
        Dim xx3 As Rectangle


        ' During AI activity MAP is greyed out and HIS is shown active. Both regions carry -1, so
        ' they give tooltips but cannot be clicked.
        If game.AIRunning Or game.AIThreadRunning Or game.EditObj.AIMoving Then
            xx3 = DrawOneTab(g, False, xx, "MAP", -1, -1, True, False)
            AddMouse(xx3, "", "Inaccesible during the AIs turn.", -1, -1)
            xx += yy
            xx3 = DrawOneTab(g, True, xx, "HIS", -1, -1, False, False)
            AddMouse(xx3, "", "You are currently in HISTORY mode. While the AI is playing.", -1, -1)
            xx += yy
        ElseIf game.EditObj.OrderType = 26 Then


            ' History mode: MAP is clickable (2001, back to map), and HIS is drawn active with its
            ' hover flag forced on. screenMap records MAP's region index.
            xx3 = DrawOneTab(g, False, xx, "MAP", -1, -1, False, MouseOverWhichTab = 2001)
            AddMouse(xx3, "", "Click to got to MAP mode [Shortkey Escape]", 2001, -1)
            screenMap = MouseCounter
            xx += yy
            xx3 = DrawOneTab(g, True, xx, "HIS", -1, -1, False, True)
            AddMouse(xx3, "", "You are currently in HISTORY mode", 2002, -1)
            xx += yy


        Else

            ' Normal play: MAP is active and not clickable, and HIS carries 2002. HandleKeyPress
            ' also looks up 2002 for the H key.
            xx3 = DrawOneTab(g, True, xx, "MAP", -1, -1, False, False)
            AddMouse(xx3, "", "You are currently in MAP mode", -1, -1)
            xx += yy

            xx3 = DrawOneTab(g, False, xx, "HIS", -1, -1, False, MouseOverWhichTab = 2002)


            AddMouse(xx3, "", "Click to go to HISTORY mode [Shortkey H]", 2002, -1)
            screenHis = MouseCounter
            xx += yy

        End If

        ' Only the Graphics object is released; the drawing stays in OwnBitmap.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Draws one 80x75 tab at x tx and returns its rectangle for AddMouse. MAP and HIS are raised
    ''' 30 pixels and inactive tabs another 12, so the active tab hangs lower. Example: inactive HIS
    ''' at tx 158 is drawn at y -42, and only rows 0 to 33 of it fall inside the bar.
    ''' </summary>
    Function DrawOneTab(ByVal g As Graphics, ByVal active As Boolean, ByVal tx As Integer, ByVal s As String, ByVal iconSlot As Integer, Optional ByVal smallNumber As Integer = -1, Optional ByVal grayedOut As Boolean = False, Optional ByVal MousingOverNow As Boolean = False) As Rectangle
        Dim ty As Integer = 0

        If s = "MAP" Or s = "HIS" Then
            ty -= 30
        End If

        If active = False Then
            ty -= 12
        End If

        Dim b As Bitmap
        ' Hovered tabs draw their background through DrawMod.Draw with colour factors of 0.05
        ' instead of a plain copy.
        If MousingOverNow Then
            b = BitmapStore.GetBitmap(game.DC4_TOPTAB, 0)
            DrawMod.Draw(g, b, tx, ty, 0.05F, 0.05F, 0.05F, 1.0F)
        Else
            b = BitmapStore.GetBitmap(game.DC4_TOPTAB, 0)
            DrawMod.DrawSimple(g, b, tx, ty)
        End If
        ' Icon cell iconSlot × 42 from DC4_ICONS, skipped when iconSlot is -1 (MAP and HIS). Row 0
        ' is the normal look and row 32 the lit look, used for an active tab or a hovered inactive
        ' one. Greyed tabs use row 0 at half intensity.
        If iconSlot > -1 Then
            If grayedOut = True Then
                b = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                DrawMod.DrawSimplePart2Coloured(g, b, New Rectangle(iconSlot * 42, 0, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32), 0.5F, 0.5F, 0.5F, 1.0F)
            ElseIf MousingOverNow = True And active = False Then
                b = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(iconSlot * 42, 32, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32))
            Else
                If active = False Then
                    b = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(iconSlot * 42, 0, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32))
                End If
                If active = True Then
                    b = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                    DrawMod.DrawSimplePart2(g, b, New Rectangle(iconSlot * 42, 32, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32))
                End If
            End If
        End If

        ' Number badge for counts above 0; values above 9 show "X". For example, REPS with 12
        ' visible reports shows X, with the brighter text when hovered.
        If smallNumber > 0 Then
            Dim col As System.Drawing.Color
            If MousingOverNow = False Then
                b = BitmapStore.GetBitmap(game.DC4_ICONHIGHLIGHT, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32))
                col = Drawing.Color.FromArgb(255, 225, 215, 215)
            End If
            If MousingOverNow = True Then
                b = BitmapStore.GetBitmap(game.DC4_ICONHIGHLIGHT, 0)
                DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 32, 42, 32), New Rectangle(tx + 18, ty + 20, 42, 32))
                col = Drawing.Color.FromArgb(255, 255, 245, 245)
            End If
            Dim s0 As String = smallNumber.ToString
            If smallNumber > 9 Then s0 = "X"
            Dim s2 As SizeF = g.MeasureString(s0, DrawMod.TGame.BradatroFont5)
            DrawMod.DrawTextColouredConsole(g, s0, game.BradatroFont5, tx + CInt((80 - s2.Width) / 2) + 12, ty + 22, col)
        End If

        ' Label colour is white when active and light grey when inactive, with greyed-out
        ' overriding both. The label is centred in 80 pixels at ty + 48; a 30-pixel-wide label
        ' starts at tx + 25.
        Dim size As SizeF = g.MeasureString(s, DrawMod.TGame.BradatroFont16)


        Dim cl2 As System.Drawing.Color
        If active = True Then
            cl2 = Drawing.Color.FromArgb(255, 255, 255, 255)
        End If
        If active = False Then
            cl2 = Drawing.Color.FromArgb(255, 192, 192, 192)
        End If
        If grayedOut = True Then
            cl2 = Drawing.Color.FromArgb(255, 128, 128, 128)
        End If


        Dim xx0 As Integer
        xx0 = CInt((80 - size.Width) / 2)
        DrawMod.DrawTextColouredConsole(g, s, game.BradatroFont16, tx + xx0, ty + 48, cl2)


        Dim r As Rectangle
        r = New Rectangle(tx, ty, 80, 75)
        Return r
    End Function

    ''' <summary>
    ''' Lays out seven panel tabs from ScreenWidth - 882 in 78-pixel steps: PREFS 8, BRIEF 1, STATS
    ''' 2, OOB 3, REPS 4, CARDS 5, S.MAP 6. Each number is both the tab's MouseData and the
    ''' SetViewMode2 value it opens. At width 1920 the tabs run from 1038 to 1506.
    ''' </summary>
    Sub DrawTabs(ByVal g As Object)
        Dim r As New Rectangle(0, 0, 0, 0)
        Dim xx As Integer

        ' All tab indexes are reset first. tab8, tab9 and tab11 to tab13 are not set below and
        ' stay -1, so F8 can only close an open panel.
        tab1 = -1
        tab2 = -1
        tab3 = -1
        tab4 = -1
        tab5 = -1
        tab6 = -1
        tab7 = -1
        tab8 = -1
        tab9 = -1
        tab13 = -1
        tab11 = -1
        tab12 = -1

        xx = game.ScreenWidth - 882

        r = DrawOneTab(g, CurrentView = 8, xx, "PREFS", 0, -1, False, MouseOverWhichTab = 8)
        AddMouse(r, "PREFERENCES", "Change your preferences. [F1]", 8, -1)
        tab1 = MouseCounter
        ' Storing -1 for the current view makes the matching F-key take HandleKeyPress's close
        ' branch instead of clicking the tab again.
        If CurrentView = 8 Then
            tab1 = -1
        End If
        xx += 78

        r = DrawOneTab(g, CurrentView = 1, xx, "BRIEF", 6, -1, False, MouseOverWhichTab = 1)
        AddMouse(r, "BRIEF", "Read up on the scenario context and your objectives. [F2]", 1, -1)
        tab2 = MouseCounter
        If CurrentView = 1 Then
            tab2 = -1
        End If
        xx += 78

        r = DrawOneTab(g, CurrentView = 2, xx, "STATS", 2, -1, False, MouseOverWhichTab = 2)
        AddMouse(r, "STATISTICS", "Review kills, losses and Regime information [F3]", 2, -1)
        tab3 = MouseCounter
        If CurrentView = 2 Then
            tab3 = -1
        End If
        xx += 78


        r = DrawOneTab(g, CurrentView = 3, xx, "OOB", 1, -1, False, MouseOverWhichTab = 3)
        AddMouse(r, "OOB", "Review all your units. [F4]", 3, -1)
        tab4 = MouseCounter
        If CurrentView = 3 Then
            tab4 = -1
        End If
        xx += 78

        ' MessCounter -1 means no messages. REPS is then greyed without a hover highlight, yet its
        ' region still carries 4, so it stays clickable.
        If game.Data.RegimeObj(game.Data.Turn).MessCounter = -1 Then
            r = DrawOneTab(g, CurrentView = 4, xx, "REPS", 5, -1, True, False) 'disabled because no reports yet
            AddMouse(r, "REPORTS", "No messages available", 4, -1)
            tab5 = MouseCounter
            If CurrentView = 4 Then
                tab5 = -1
            End If
            xx += 78
        Else

            ' The badge counts only messages not hidden from the tab. For example, 5 messages with
            ' 2 hidden show 3.
            Dim count2 As Integer = 0
            For t2 As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).MessCounter
                If game.Data.RegimeObj(game.Data.Turn).MesHideFromTab(t2) = False Then
                    count2 += 1
                End If
            Next

            r = DrawOneTab(g, CurrentView = 4, xx, "REPS", 5, count2, False, MouseOverWhichTab = 4)
            AddMouse(r, "REPORTS", "Review all messages and reports. [F5]", 4, -1)
            tab5 = MouseCounter
            If CurrentView = 4 Then
                tab5 = -1
            End If
            xx += 78

        End If

        ' With no action cards, CARDS is greyed and its region carries -1, so clicking it does not
        ' open the panel.
        If game.Data.RegimeObj(game.Data.Turn).ActionCardCounter = -1 Then
            r = DrawOneTab(g, CurrentView = 5, xx, "CARDS", 4, -1, True, False)
            AddMouse(r, "CARDS", "No regime cards available", -1, -1)
            tab6 = MouseCounter
            If CurrentView = 5 Then
                tab6 = -1
            End If
            xx += 78
        Else
            r = DrawOneTab(g, CurrentView = 5, xx, "CARDS", 4, -1, False, MouseOverWhichTab = 5)
            AddMouse(r, "CARDS", "View your regime cards and play them. [F6]", 5, -1)
            tab6 = MouseCounter
            If CurrentView = 5 Then
                tab6 = -1
            End If
            xx += 78
        End If


        r = DrawOneTab(g, CurrentView = 6, xx, "S.MAP", 7, -1, False, MouseOverWhichTab = 6)
        AddMouse(r, "STRATEGIC MAP", "View the strategic situation and send messages. [F7]", 6, -1)
        tab7 = MouseCounter
        If CurrentView = 6 Then
            tab7 = -1
        End If
        xx += 78


    End Sub


    ''' <summary>
    ''' Draws 30-pixel columns for the selected hex starting at centre + 152: REC, ZOC, AP, STK, VP,
    ''' and under RuleVar(419) also LVL, LOS and HID. Each column has a label at y 2, a value at y
    ''' 15, a gradient divider and a tooltip region. Nothing is drawn before round 1 or without a
    ''' selected hex.
    ''' </summary>
    Sub DrawHexStats(ByRef g As Graphics)
        Dim xx As Integer
        Dim xx2 As Integer = CInt((game.ScreenWidth / 2) + 152)
        Dim s As String
        Dim cl As Color


        If game.Data.Round > 0 And game.SelectX > -1 Then


            Dim size As New SizeF(0, 0)
            s = "REC"
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            ' Centring: half the text width is subtracted from the column's middle (xx2 + 15). A
            ' 20-pixel label at xx2 1112 starts at 1117.
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


            ' The raw MaxRecon is shown, or under RuleVar(419) its effective value ("0" when
            ' MaxRecon is 0 or less). The colour always compares raw MaxRecon with RuleVar(55) and
            ' RuleVar(56): with 20 and 50, a recon of 35 is yellow, 10 is red and 60 is green.
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon))
            If game.Data.RuleVar(419) > 0 Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon > 0 Then
                    Dim c As Integer = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon)
                    s = c.ToString
                Else
                    s = "0"
                End If
            End If
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon < game.Data.RuleVar(55) Then
                cl = Drawing.Color.FromArgb(255, 255, 0, 0)
            ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon < game.Data.RuleVar(56) Then
                cl = Drawing.Color.FromArgb(255, 255, 255, 0)
            Else
                cl = Drawing.Color.FromArgb(255, 0, 255, 0)
            End If
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, cl, False)


            If game.Data.RuleVar(419) > 0 Then
                AddMouse(New Rectangle(xx2, 2, 30, 28), "EFFECTIVE RECON POINTS", "How much effective recon points you have on hex." & vbCrLf & Trim(Str(game.Data.RuleVar(55))) & " points needed to spot a unit." & vbCrLf & Trim(Str(game.Data.RuleVar(56))) & " points needed for full info on unit.", -1, -1)
            Else
                AddMouse(New Rectangle(xx2, 2, 30, 28), "RECON POINTS", "How much recon points you have on hex." & vbCrLf & Trim(Str(game.Data.RuleVar(55))) & " points needed to spot a unit." & vbCrLf & Trim(Str(game.Data.RuleVar(56))) & " points needed for full info on unit.", -1, -1)
            End If

            xx2 += 30
            DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
            s = "ZOC"
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


            ' ZOC points that the regime whose turn it is exerts on the hex.
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).ZocPts(game.Data.Turn)))
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
            AddMouse(New Rectangle(xx2, 2, 30, 28), "ZONE OF CONTROL POINTS", "Shows how many ZOC points you are exerting on the hex." & vbCrLf & Trim(Str(game.Data.RuleVar(40))) & "x more ZOC needed then enemy to capture unoccupied hex.", -1, -1)


            xx2 += 30
            DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
            s = "AP"
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


            ' Shows the enemy-hex penalty and the battle penalty added together, for example 2 + 3
            ' = 5; the tooltip lists both parts.
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn) + game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)

            s = "How much extra AP it costs to move into hex." & vbCrLf & Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn)))
            s += " points for enemy owned hex rule."
            s += vbCrLf & Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))
            s += " points for previous battles fought in hex."
            AddMouse(New Rectangle(xx2, 2, 30, 28), "ACTION POINT PENALTIES", s, -1, -1)

            xx2 += 30

            DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
            s = "STK"
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


            ' Under fog of war the stack is replaced by "?" when the hex owner or the selected
            ' unit is not allied. The value is then rebuilt as the sum of GetStackWithFOW for the
            ' units in the hex on map 0, and it stays "?" when that sum is 0.
            s = Trim(Str(game.HandyFunctionsObj.GetHexStackPts(game.SelectX, game.SelectY, game.EditObj.MapSelected)))
            If game.Data.FOWOn = True Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime, game.Data.Turn, False) = False Then
                        s = "?"
                    End If
                End If
                If game.EditObj.UnitSelected > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = False Then
                        s = "?"
                    End If
                End If
                If s = "?" Then

                    Dim stack As Integer = 0
                    For t As Integer = 0 To game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter
                        Dim UnitId As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(t)
                        stack += game.HandyFunctionsObj.GetStackWithFOW(UnitId, game.Data.Turn, False)
                    Next
                    If stack > 0 Then
                        s = stack.ToString
                    End If



                End If

            End If
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
            AddMouse(New Rectangle(xx2, 2, 30, 28), "STACK POINTS", "How much stack points are in this hex." & vbCrLf & "Above " & Trim(Str(game.Data.RuleVar(30))) & " points the hex becomes overstacked.", -1, -1)

            xx2 += 30
            DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
            s = "VP"
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).VP))
            size = New SizeF(0, 0)
            size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
            xx = CInt(xx2 + ((15 - size.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
            AddMouse(New Rectangle(xx2, 2, 30, 28), "VICTORY POINTS", "How much VP does hex have.", -1, -1)

            If DrawMod.TGame.Data.RuleVar(419) > 0 Then
                xx2 += 30
                DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
                s = "LVL"
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


                s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel))
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
                AddMouse(New Rectangle(xx2, 2, 30, 28), "HEIGHT LEVEL", "Height Level of the Hex.", -1, -1)

            End If

            If DrawMod.TGame.Data.RuleVar(419) > 0 Then
                xx2 += 30
                DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
                s = "LOS"
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


                s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxLos))
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
                AddMouse(New Rectangle(xx2, 2, 30, 28), "BEST LOS ON HEX", "The best Line of Sight (LOS) % any Unit has on the Hex.", -1, -1)

            End If

            If DrawMod.TGame.Data.RuleVar(419) > 0 Then
                xx2 += 30
                DrawMod.DrawBlockGradient2(g, xx2 - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))
                s = "HID"
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 2, Color.White, False)


                s = Trim(Str(game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).HidePts))
                size = New SizeF(0, 0)
                size = g.MeasureString(s, DrawMod.TGame.BradatroFont5)
                xx = CInt(xx2 + ((15 - size.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g, s, DrawMod.TGame.BradatroFont5, xx, 15, Color.White, False)
                AddMouse(New Rectangle(xx2, 2, 30, 28), "HIDE VALUE", "Keep in mind any Landscape hide value is subtracted from effective Recon.", -1, -1)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Draws the centre hex scope: a 230x60 landscape picture, a structure bar, the frame, the hex
    ''' name at y 47, and one large tooltip holding terrain, combat and movement tables. It needs a
    ''' selected hex and draws nothing when its landscape type or sprite is -1.
    ''' </summary>
    Sub DrawScope(ByRef g As Graphics)


        Dim xx2 As Integer
        Dim lt, lt2, sp As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim b As Bitmap
        xx2 = CInt((game.ScreenWidth / 2) - 158)

        Dim traffic As Integer

        Dim st As String
        Dim st2 As String
        Dim autoCol As Boolean
        Dim hexY As Integer
        Dim Str2 As String
        If game.SelectX > -1 And game.SelectY > -1 Then

            lt = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
            sp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
            If lt > -1 And sp > -1 Then
                Dim sizeX As Integer = 230
                Dim sizeY As Integer = 60

                ' Blacked-out landscapes get a solid black block instead of a picture.
                If DrawMod.TGame.Data.LandscapeTypeObj(lt).BlackedOut = True Then
                    DrawMod.DrawBlock(g, xx2 + 44, 0 + 0, sizeX, sizeY, 0, 0, 0, 255)
                Else
                    ' A picture is drawn only when the sprite index is within range. When
                    ' RuleVar(491) is below 1, the basic picture is used, replaced by the location
                    ' type's picture landscape and sprite when both are set; lt then holds a
                    ' bitmap id. Otherwise the landscape's event-picture layers are drawn, each a
                    ' 420x132 cell at (posX × 420, posY × 240 + 74) scaled down to 230x60.
                    If game.Data.LandscapeTypeObj(lt).BasicSpriteCounter >= sp Then
                        If game.Data.RuleVar(491) < 1 Then
                            lt = game.Data.LandscapeTypeObj(lt).BasicPicID(sp)
                            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureSprite > -1 Then
                                        lt = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT).BasicPicID(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureSprite)
                                    End If
                                End If
                            End If
                            xx = BitmapStore.GetWidth(lt, 0)
                            yy = BitmapStore.Getheight(lt, 0)
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(lt, 0), New Rectangle(0, 0, BitmapStore.GetWidth(lt, 0), BitmapStore.Getheight(lt, 0)), New Rectangle(xx2 + 44, 0 + 0, sizeX, sizeY))
                        Else

                            Dim newGfx As Integer
                            Dim posX As Integer
                            Dim posY As Integer
                            newGfx = game.Data.LandscapeTypeObj(lt).NewGfxSkyEventPic
                            posX = game.Data.LandscapeTypeObj(lt).NewGfxSkyX
                            posY = game.Data.LandscapeTypeObj(lt).NewGfxSkyY
                            If newGfx > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(newGfx), 0), New Rectangle((posX * 420), (posY * 240) + 74, 420, 132), New Rectangle(xx2 + 44, 0 + 0, sizeX, sizeY))
                            End If

                            newGfx = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundEventPic
                            posX = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundX
                            posY = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundY
                            If newGfx > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(newGfx), 0), New Rectangle((posX * 420), (posY * 240) + 74, 420, 132), New Rectangle(xx2 + 44, 0 + 0, sizeX, sizeY))
                            End If

                            newGfx = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundEventPic
                            posX = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundX
                            posY = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundY

                            newGfx = game.Data.LandscapeTypeObj(lt).NewGfxForegroundEventPic
                            posX = game.Data.LandscapeTypeObj(lt).NewGfxForegroundX
                            posY = game.Data.LandscapeTypeObj(lt).NewGfxForegroundY
                            If newGfx > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(newGfx), 0), New Rectangle((posX * 420), (posY * 240) + 74, 420, 132), New Rectangle(xx2 + 44, 0 + 0, sizeX, sizeY))
                            End If


                        End If

                    End If
                End If


                ' Structure bar for locations that are destructible or have an OnDestructLT. Its
                ' fill is 110 × current / maximum structural points, so 60 of 120 gives 55 pixels.
                Dim loc As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                Dim nowType As Integer
                Dim maxStru As Integer
                Dim nowSTru As Integer
                If loc > -1 Then
                    nowType = game.Data.LocObj(loc).Type
                    maxStru = game.Data.LocTypeObj(nowType).StructuralPts
                    nowSTru = game.Data.LocObj(loc).StructuralPts

                    If game.Data.LocTypeObj(nowType).OnDestructLT > -1 Or game.Data.LocTypeObj(nowType).Invincible = False Then
                        DrawMod.DrawRectangle(g, xx2 + 107, 1, 111, 6, 0, 0, 0, 128, 1)
                        DrawMod.DrawBlock(g, xx2 + 107, 2, 110, 4, 90, 50, 50, 125)
                        DrawMod.DrawBlock(g, xx2 + 107, 2, CInt(110 * (nowSTru / maxStru)), 4, 50, 250, 50, 175)
                    End If
                End If

                b = BitmapStore.GetBitmap(DrawMod.TGame.MARCSCOPE, 0)
                DrawMod.DrawSimple(g, b, xx2, 0)
                ' When the location type has a picture landscape, that landscape's name replaces
                ' the hex name, without "(System)". The width used for the coordinate check below
                ' is measured before that replacement.
                st = game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, False)


                Dim textSize As SizeF = New SizeF()
                Dim onlyBasicName As String
                textSize = g.MeasureString(st, DrawMod.TGame.BradatroFont5)
                If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                    lt = DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                    If lt > -1 Then
                        st = DrawMod.TGame.Data.LandscapeTypeObj(lt).Name
                        st = st.Replace("(System)", "")
                    End If
                End If
                onlyBasicName = st

                ' Coordinates go into the shown name only when the original name was under 135
                ' pixels wide.
                If textSize.Width < 135 Then st &= " (" & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ") "
                onlyBasicName = onlyBasicName & " (" & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ") "
                textSize = g.MeasureString(st, DrawMod.TGame.BradatroFont5)

                ' autoCol decides whether the owner's name is shown. Without RuleVar(455) it
                ' always is. With it, only for hexes that have VP, a FuzzyOwnerAssured landscape,
                ' a supply base or source in Location2, an allied first unit, or visible enemy
                ' units.
                autoCol = True
                If game.Data.RuleVar(455) > 0 Then
                    autoCol = False

                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).VP > 0 Then
                        autoCol = True
                    End If
                    If game.Data.LandscapeTypeObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType).FuzzyOwnerAssured = True Then
                        autoCol = True
                    End If
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2 > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplyBase = True Then
                            autoCol = True
                        End If
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplySource = True Then
                            autoCol = True
                        End If
                    End If
                    If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(0)).Regime, False) = True Then
                            autoCol = True
                        ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, 0, game.Data.Turn, False, False, False) = True Then

                            autoCol = True

                        End If
                    End If

                End If


                ' The owner is appended only to names under 110 pixels wide. History mode takes
                ' the owner from HisOwner for the selected map; otherwise it comes from the hex's
                ' regime.
                If textSize.Width < 110 And autoCol = True Then
                    If DrawMod.TGame.EditObj.OrderType = 26 Then
                        If DrawMod.TGame.EditObj.HisOwner(DrawMod.TGame.EditObj.MapSelected).Value(game.SelectX, game.SelectY) > -1 Then
                            st &= DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.EditObj.HisOwner(DrawMod.TGame.EditObj.MapSelected).Value(game.SelectX, game.SelectY)).Name
                        End If
                    ElseIf DrawMod.TGame.Data.MapObj(DrawMod.TGame.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                        st &= DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.MapObj(DrawMod.TGame.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime).Name
                    End If
                End If

                If autoCol = True Then
                    If DrawMod.TGame.EditObj.OrderType = 26 Then
                        If DrawMod.TGame.EditObj.HisOwner(DrawMod.TGame.EditObj.MapSelected).Value(game.SelectX, game.SelectY) > -1 Then
                            onlyBasicName += DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.EditObj.HisOwner(DrawMod.TGame.EditObj.MapSelected).Value(game.SelectX, game.SelectY)).Name
                        End If
                    ElseIf DrawMod.TGame.Data.MapObj(DrawMod.TGame.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                        onlyBasicName += DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.MapObj(DrawMod.TGame.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime).Name
                    End If
                End If

                ' From here onlyBasicName is rebuilt as the tooltip text. scopeName keeps the
                ' display name because st is reused as scratch, and lt2 is the landscape used by
                ' every table.
                onlyBasicName = ""

                Dim scopeName As String = st
                lt2 = DrawMod.TGame.Data.MapObj(DrawMod.TGame.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                onlyBasicName = ""

                Dim st3 As String
                Dim st4 As String
                Dim roadTypes As SimpleList
                Dim riverTypes As SimpleList
                Dim t As Integer
                Dim t2 As Integer
                Dim t3 As Integer
                Dim t4 As Integer
                st3 = ""
                st4 = ""
                roadTypes = New SimpleList
                riverTypes = New SimpleList
                ' Roads: for each road type, collect the hex sides carrying it (0 to 5 are N, NE,
                ' SE, S, SW, NW), then list its name once. Setting t2 to 999 ends the inner loop
                ' after the first match. roadTypes records each road type present for the
                ' movement table.
                For t = 0 To game.Data.RoadTypeCounter
                    st = ""
                    t2 = 0
                    While t2 <= 5
                        If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RoadType(t2) = t Then
                            If st.Length > 0 Then st &= ","
                            If t2 = 0 Then st &= "N"
                            If t2 = 1 Then st &= "NE"
                            If t2 = 2 Then st &= "SE"
                            If t2 = 3 Then st &= "S"
                            If t2 = 4 Then st &= "SW"
                            If t2 = 5 Then st &= "NW"
                        End If
                        t2 += 1
                    End While
                    t2 = 0
                    While t2 <= 5
                        If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RoadType(t2) = t Then
                            If st3.Length > 0 Then st3 &= ", "
                            If st3 = "" Then st3 = "Roads present: "
                            st3 &= DrawMod.TGame.Data.RoadTypeObj(t).Name
                            If st.Length > 0 Then
                                st3 = st3 & "(" & st & ")"
                            End If
                            roadTypes.Add(t, 0, t, 0, 0, 0, 0, True, False)
                            t2 = 999
                        End If
                        t2 += 1
                    End While
                Next
                For t = 0 To game.Data.RiverTypeCounter
                    st = ""
                    t2 = 0
                    While t2 <= 5
                        If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RiverType(t2) = t Then
                            If st.Length > 0 Then st &= ","
                            If t2 = 0 Then st &= "N"
                            If t2 = 1 Then st &= "NE"
                            If t2 = 2 Then st &= "SE"
                            If t2 = 3 Then st &= "S"
                            If t2 = 4 Then st &= "SW"
                            If t2 = 5 Then st &= "NW"
                        End If
                        t2 += 1
                    End While
                    ' Only river types with a bridge cost modifier of 0 or more are listed and
                    ' recorded in riverTypes.
                    If DrawMod.TGame.Data.RiverTypeObj(t).BridgeCostModifier >= 0 Then
                        t2 = 0
                        While t2 <= 5
                            If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RiverType(t2) = t Then
                                If st4.Length > 0 Then st4 &= ", "
                                If st4 = "" Then st4 = "Rivers present: "
                                st4 &= DrawMod.TGame.Data.RiverTypeObj(t).Name
                                If st.Length > 0 Then
                                    st4 = st4 & "(" & st & ")"
                                End If
                                riverTypes.Add(t, 0, t, 0, 0, 0, 0, True, False)
                                t2 = 999
                            End If
                            t2 += 1
                        End While
                    End If

                Next

                ' Bridges are listed by hex side and attached to the river text on a new line,
                ' even when no river line exists.
                st = ""
                t2 = 0
                While t2 <= 5
                    If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Bridge(t2) = True Then
                        If st.Length > 0 Then st &= ","
                        If t2 = 0 Then st &= "N"
                        If t2 = 1 Then st &= "NE"
                        If t2 = 2 Then st &= "SE"
                        If t2 = 3 Then st &= "S"
                        If t2 = 4 Then st &= "SW"
                        If t2 = 5 Then st &= "NW"


                    End If
                    t2 += 1
                End While
                If st.Length > 0 Then
                    st4 &= vbCrLf & "BRIDGES PRESENT: " & st
                End If

                ' Roads, then rivers and bridges, then the location line. The location line is
                ' added only when some road, river or bridge text exists.
                If st4.Length > 0 Then
                    If st3.Length > 0 Then
                        st3 &= vbCrLf
                    End If
                    st3 = st3 & st4
                End If

                If st3.Length > 0 And DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                    st3 &= vbCrLf
                    st3 &= "Location present: " & DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).Name
                End If


                If st3.Length > 0 Then
                    onlyBasicName += st3
                    onlyBasicName += (vbCrLf)
                End If

                onlyBasicName = onlyBasicName & "Landscape: " & DrawMod.TGame.Data.LandscapeTypeObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType).Name
                onlyBasicName += vbCrLf
                onlyBasicName += vbCrLf
                ' The tables are column-aligned with Space padding. HandleToolTip recognises the
                ' MX-ENTR header and marks the title for a fixed-width font.
                onlyBasicName += "TROOPTYPE" & Space(14) & "ATT-MOD" & Space(3) & "DEF-MOD" & Space(3) & "A-ENTR" & Space(4) & "MX-ENTR" & Space(3) & "CROSS-RIV" & vbCrLf

                ' One row for each of unit groups 0 to 99 whose name in TempString(400 + t) has
                ' more than one character. A row appears only if some SF type belongs to the
                ' group, and Exit For makes the first such type supply all its modifiers. Null
                ' names are set to "" first.
                For t = 0 To 99
                    If IsNothing(DrawMod.TGame.Data.TempString(t + 400)) = True Then
                        DrawMod.TGame.Data.TempString(t + 400) = ""
                    End If
                    If DrawMod.TGame.Data.TempString(t + 400).Length > 1 Then
                        For t2 = 0 To game.Data.SFTypeCounter
                            If DrawMod.TGame.Data.SFTypeObj(t2).UnitGroup = t Then

                                st = DrawMod.TGame.Data.TempString(t + 400)
                                If st.Length > 21 Then st = Left(st, 21)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 23 - st.Length))

                                ' Attack and defence modifiers are percentages of the landscape's
                                ' factor, multiplied by the location picture landscape's factor
                                ' when there is one. For example, 1.2 and 0.5 give "60%".
                                hexY = CInt(DrawMod.TGame.Data.SFTypeObj(t2).CombatModAtt(lt2) * 100)
                                If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    lt = DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If lt > -1 Then
                                        hexY = CInt(hexY * DrawMod.TGame.Data.SFTypeObj(t2).CombatModAtt(lt))
                                    End If
                                End If
                                st = Trim(Str(hexY)) & "%"
                                If st.Length > 6 Then st = Left(st, 6)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 10 - st.Length))

                                hexY = CInt(DrawMod.TGame.Data.SFTypeObj(t2).CombatModDef(lt2) * 100)
                                If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    lt = DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If lt > -1 Then
                                        hexY = CInt(hexY * DrawMod.TGame.Data.SFTypeObj(t2).CombatModDef(lt))
                                    End If
                                End If
                                st = Trim(Str(hexY)) & "%"
                                If st.Length > 6 Then st = Left(st, 6)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 10 - st.Length))

                                ' Entrenchment columns add rather than multiply: the landscape's
                                ' DefBonus plus the location picture landscape's, for example 20 +
                                ' 10 = 30. The same holds for DefBonusMax.
                                hexY = CInt(DrawMod.TGame.Data.LandscapeTypeObj(lt2).DefBonus(t))
                                If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    lt = DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If lt > -1 Then
                                        hexY = CInt(hexY + DrawMod.TGame.Data.LandscapeTypeObj(lt).DefBonus(t))
                                    End If
                                End If
                                st = Trim(Str(hexY))
                                If st.Length > 6 Then st = Left(st, 6)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 10 - st.Length))

                                hexY = CInt(DrawMod.TGame.Data.LandscapeTypeObj(lt2).DefBonusMax(t))
                                If DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    lt = DrawMod.TGame.Data.LocTypeObj(DrawMod.TGame.Data.LocObj(DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If lt > -1 Then
                                        hexY = CInt(hexY + DrawMod.TGame.Data.LandscapeTypeObj(lt).DefBonusMax(t))
                                    End If
                                End If
                                st = Trim(Str(hexY))
                                If st.Length > 6 Then st = Left(st, 6)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 10 - st.Length))

                                ' The river attack penalty of each listed river type for this
                                ' group is joined with "/", or "-" when there is none. Factors
                                ' 0.25 and 0.5 give "-25%/-50%".
                                st = ""
                                For t3 = 0 To riverTypes.Counter
                                    t4 = riverTypes.Data1(t3)
                                    Str2 = "-" & Trim(Str(CInt(DrawMod.TGame.Data.RiverTypeObj(t4).AttackPenalty(t) * 100))) & "%"
                                    If st <> "" Then
                                        st = st & "/"
                                    End If
                                    st = st & Str2
                                Next
                                If riverTypes.Counter = -1 Then
                                    st &= "-"
                                End If
                                If st.Length > 22 Then st = Left(st, 22)
                                onlyBasicName += st
                                onlyBasicName += (vbCrLf)
                                Exit For
                            End If
                        Next
                    End If
                Next

                'SECOND LIST
                onlyBasicName += vbCrLf
                ' Movement rows come from move types 0 to 99 named in TempString(t). A row is
                ' printed when some SF type uses that move type or when t equals RuleVar(99).
                ' Costs of 999 or more show "NA", and each road or river type contributes one
                ' "/"-separated value.
                onlyBasicName += "MOVETYPE" & Space(15) & "AP COST" & Space(3) & "ROAD" & Space(16) & "RIVER" & Space(15) & "BRIDGE EP" & vbCrLf
                For t = 0 To 99

                    If DrawMod.TGame.Data.TempString(t).Length > 1 Then

                        For t2 = 0 To DrawMod.TGame.Data.SFTypeCounter
                            If DrawMod.TGame.Data.SFTypeObj(t2).MoveType = t Or t = DrawMod.TGame.Data.RuleVar(99) Then

                                st = DrawMod.TGame.Data.TempString(t)
                                If st.Length > 21 Then st = Left(st, 21)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 23 - st.Length))

                                st = Trim(Str(DrawMod.TGame.Data.LandscapeTypeObj(lt2).MoveCost(t)))
                                If DrawMod.TGame.Data.LandscapeTypeObj(lt2).MoveCost(t) >= 999 Then
                                    st = "NA"
                                End If
                                If st.Length > 6 Then st = Left(st, 6)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 10 - st.Length))

                                st = ""
                                For t3 = 0 To roadTypes.Counter
                                    t4 = roadTypes.Data1(t3)

                                    st2 = Trim(Str(DrawMod.TGame.Data.RoadTypeObj(t4).MoveCostOverrule(t)))
                                    If DrawMod.TGame.Data.RoadTypeObj(t4).MoveCostOverrule(t) >= 999 Then
                                        st2 = "NA"
                                    End If

                                    If st <> "" Then
                                        st = st & "/"
                                    End If
                                    st = st & st2
                                Next
                                If roadTypes.Counter = -1 Then
                                    st &= "-"
                                End If
                                If st.Length > 19 Then st = Left(st, 18)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, 20 - st.Length))

                                st = ""
                                st2 = ""
                                For t3 = 0 To riverTypes.Counter
                                    t4 = riverTypes.Data1(t3)
                                    Str2 = "+" & Trim(Str(DrawMod.TGame.Data.RiverTypeObj(t4).MovePenalty(t)))
                                    If DrawMod.TGame.Data.RiverTypeObj(t4).MovePenalty(t) >= 999 Then
                                        Str2 = "NA"
                                    End If
                                    If st <> "" Then
                                        st = st & "/"
                                    End If
                                    st = st & Str2

                                    ' Bridge engineering cost is the river's BridgeCostModifier
                                    ' times the first bridge type's EPCost; a modifier of 2 with
                                    ' an EPCost of 5 gives 10. It shows "NA" when EPCost is below
                                    ' 1.
                                    Dim st_ep As String = CInt(DrawMod.TGame.Data.RiverTypeObj(t4).BridgeCostModifier * DrawMod.TGame.Data.BridgeObj(0).EPCost).ToString
                                    If DrawMod.TGame.Data.BridgeObj(0).EPCost < 1 Then
                                        st_ep = "NA"

                                    End If

                                    If st2 <> "" Then
                                        st2 = st2 & "/"
                                    End If
                                    st2 = st2 & st_ep
                                Next
                                If riverTypes.Counter = -1 Then
                                    st &= "-"
                                End If
                                If st.Length > 22 Then st = Left(st, 22)
                                onlyBasicName += st
                                onlyBasicName += Space(Math.Max(1, Math.Max(0, 20 - st.Length)))
                                onlyBasicName += st2
                                onlyBasicName += vbCrLf

                                Exit For
                            End If
                        Next

                    End If
                Next

                onlyBasicName += vbCrLf & "HIDE PTS: " & Trim(Str(DrawMod.TGame.Data.LandscapeTypeObj(lt2).HidePts))


                ' The structural line appears only for a location. The tail lines that follow
                ' (battle stacks, penalties, losses) are each added only when their value is above
                ' 0.
                If nowSTru >= 0 And loc > -1 Then
                    onlyBasicName &= vbCrLf & "STRUCTURAL POINTS: " & Trim(Str(nowSTru)) & " OF " & Trim(Str(maxStru))
                    If DrawMod.TGame.Data.LocTypeObj(nowType).AutoRecoverPts > 0 Then
                        onlyBasicName &= ", AUTO RECOVER POINTS: " & Trim(Str(DrawMod.TGame.Data.LocTypeObj(nowType).AutoRecoverPts))
                    End If
                    If game.Data.LocTypeObj(nowType).Invincible = True Then onlyBasicName &= ", LOC CANNOT BE DESTROYED."
                End If

                onlyBasicName &= vbCrLf

                ' Six traffic point values, one per hex side index 0 to 5, only under RuleVar(459)
                ' and Product 6 or above.
                If DrawMod.TGame.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
                    onlyBasicName &= "Traffic Points: "
                    For t = 0 To 5
                        If t > 0 Then onlyBasicName &= (", ")
                        onlyBasicName &= DrawMod.TGame.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LISpoints(t).ToString
                    Next
                    onlyBasicName &= vbCrLf
                End If

                If loc > -1 Then
                    traffic = DrawMod.TGame.Data.LocObj(loc).Type
                    If traffic > -1 Then
                        If game.Data.LocTypeObj(traffic).Logistical > 0 Then
                            onlyBasicName = onlyBasicName & "LOGISITICAL POINTS: " & game.Data.LocTypeObj(traffic).Logistical.ToString
                        End If
                    End If
                End If

                traffic = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)
                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "regular battlestack = " & Trim(Str(traffic))
                End If
                traffic = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)
                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "artillery battlestack = " & Trim(Str(traffic))
                End If
                traffic = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackAir(game.Data.Turn)
                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "air battlestack = " & Trim(Str(traffic))
                End If

                traffic = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)
                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "battle penalty in AP = " & Trim(Str(traffic))
                End If

                ' For each hostile regime with ZOC on the hex, RuleVar(323) counts when visible
                ' enemy units are in or around the hex. The shown penalty is therefore either
                ' RuleVar(323) or 0, not a sum.
                Dim maxZOC As Integer = 0
                For t = 0 To game.Data.RegimeCounter
                    Dim ZOC As Integer = 0
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, t) Then
                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).ZocPts(t) > 0 Then
                            If game.HandyFunctionsObj.VisibleEnemyUnitsInOrAroundHEx(game.SelectX, game.SelectY, 0, game.Data.Turn, False, False, False) Then
                                ZOC += CInt(game.Data.RuleVar(323))

                            End If
                        End If
                        If ZOC > maxZOC Then maxZOC = ZOC
                    End If
                Next
                traffic = maxZOC


                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "ZOC penalty in AP = " & Trim(Str(traffic))
                End If

                traffic = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn)
                If traffic > 0 Then
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "enemy terrain penalty in AP = " & Trim(Str(traffic))
                End If


                ' Supply and power points lost or destroyed in this hex, as recorded for the
                ' regime whose turn it is.
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyLost(game.Data.Turn) > 0 Then
                    traffic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyLost(game.Data.Turn)
                    If onlyBasicName <> "" Then onlyBasicName &= (vbCrLf)
                    onlyBasicName = onlyBasicName & "Supply lost in hex = " & Trim(Str(traffic))
                End If
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsLost(game.Data.Turn) > 0 Then
                    traffic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsLost(game.Data.Turn)
                    If onlyBasicName <> "" Then onlyBasicName &= (vbCrLf)
                    onlyBasicName = onlyBasicName & "Power points lost in hex = " & Trim(Str(traffic))
                End If

                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyKilled(game.Data.Turn) > 0 Then
                    traffic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyKilled(game.Data.Turn)
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "Supply points destroyed by you = " & Trim(Str(traffic))
                End If
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsKilled(game.Data.Turn) > 0 Then
                    traffic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsKilled(game.Data.Turn)
                    If onlyBasicName <> "" Then onlyBasicName &= vbCrLf
                    onlyBasicName = onlyBasicName & "Power points destroyed by you = " & Trim(Str(traffic))
                End If

                ' Name and tooltip are upper-cased. The name is centred on the screen at y 47, and
                ' the tooltip covers a 260x62 area around the centre.
                st = UCase(scopeName)
                onlyBasicName = UCase(onlyBasicName)

                textSize = g.MeasureString(st, DrawMod.TGame.BradatroFont5)
                xx2 = CInt((game.ScreenWidth / 2) - (textSize.Width / 2))

                DrawMod.DrawTextColouredBradatro(g, st, DrawMod.TGame.BradatroFont5, xx2, 47, Color.White, False)


                AddMouse(New Rectangle(CInt((game.ScreenWidth / 2) - 130), 0, 260, 62), st, onlyBasicName, -1, -1)
            End If


        End If


    End Sub


    ''' <summary>
    ''' Writes the round or date text at 83,45 and adds its tooltip regions. There are three cases:
    ''' a special TurnString, round-based turns (AlternateRound -1, hourly dates when
    ''' AlternateRound2 is above -1), and day- or month-based turns.
    ''' </summary>
    Sub DrawDate(ByRef g As Graphics)
        If game.Data.Turn > -1 Then

            ' A null TurnString becomes "" so that Length can be read.
            If IsNothing(game.Data.TurnString) Then
                game.Data.TurnString = ""
            End If
            Dim s As String
            Dim lt As Integer
            Dim roundDate As Date
            Dim timeSp As TimeSpan
            Dim xx As Integer
            Dim s1 As SizeF = New SizeF()
            s1 = New SizeF()
            If game.Data.TurnString.Length > 0 Then
                s = game.Data.TurnString
                s1 = g.MeasureString(s, game.BradatroFont4)
                xx = 83
                AddMouse(New Rectangle(xx, 45, CInt(s1.Width), CInt(s1.Height)), "", "This is a non-regular and special round.", -1, -1)

            Else


                ' With both AlternateRound and AlternateRound2 at -1 the text is just "Round" plus
                ' the number, with no regime name and no tooltip.
                If game.Data.AlternateRound = -1 Then
                    s = "Round " & Str(game.Data.Round)
                    If game.Data.AlternateRound2 > -1 Then

                        ' Hourly date: starting from year 1, the StartData year, month, day and
                        ' hour are added, then (Round - 1) × AlternateRound2 hours. Starting at
                        ' hour 6 with 4-hour rounds, round 3 lands at hour 14 of the start day.
                        roundDate = New Date()
                        roundDate = roundDate.AddYears(game.Data.StartData.Year - 1)
                        roundDate = roundDate.AddMonths(game.Data.StartData.Month - 1)
                        roundDate = roundDate.AddDays(game.Data.StartData.Day - 1)
                        roundDate = roundDate.AddHours(game.Data.StartData.Hour)
                        timeSp = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                        roundDate = roundDate.Add(timeSp)
                        s = Trim(Str(roundDate.Day)) + "." + Left(game.HandyFunctionsObj.GetMonth(roundDate.Month), 3) + " " + Trim(Str(roundDate.Year)) + " - " + Trim(Str(roundDate.Hour)) + ":00"

                        s1 = New SizeF()
                        s1 = g.MeasureString(s, game.BradatroFont4)
                        xx = 83

                        Dim lastRound As Integer = 0
                        ' Under RuleVar(717) the text starts with "round/last round", taken from
                        ' VictoryLastRound or 0 when missing, and the roundel area gets a turn
                        ' tooltip. Otherwise the regime name comes first.
                        If game.Data.RuleVar(717) > 0 Then

                            lt = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
                            If lt > -1 Then lastRound = game.Data.LibVarObj(lt).value

                            s = game.Data.Round.ToString & "/" & lastRound.ToString & " - " & s
                        Else
                            s = game.Data.RegimeObj(game.Data.Turn).Name & " " & s
                        End If

                        If game.Data.RuleVar(717) > 0 Then
                            AddMouse(New Rectangle(xx - 20, 45, CInt(s1.Width + 50), 20), "", "This is round " & Trim(Str(game.Data.Round)) & " of " & lastRound.ToString & "." & vbCrLf & "Currently: " & game.Data.RegimeObj(game.Data.Turn).Name & " turn.", -1, -1)
                            AddMouse(New Rectangle(0, 0, 80, 75), "", game.Data.RegimeObj(game.Data.Turn).Name & " turn.", -1, -1)
                        Else
                            AddMouse(New Rectangle(xx - 20, 45, CInt(s1.Width + 50), 20), "", "This is round " & Trim(Str(game.Data.Round)) & ".", -1, -1)
                        End If


                    End If
                Else


                    ' Here AlternateRound 31 means calendar months per round, and any other value
                    ' means that many days. With 7-day rounds, round 4 is 21 days after the start.
                    roundDate = New Date()
                    roundDate = roundDate.AddYears(game.Data.StartData.Year - 1)
                    roundDate = roundDate.AddMonths(game.Data.StartData.Month - 1)
                    roundDate = roundDate.AddDays(game.Data.StartData.Day - 1)

                    If game.Data.AlternateRound = 31 Then
                        roundDate = roundDate.AddMonths((game.Data.Round - 1) * 1)
                    Else
                        timeSp = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                        roundDate = roundDate.Add(timeSp)
                    End If

                    s = Trim(Str(roundDate.Day)) + "." + Left(game.HandyFunctionsObj.GetMonth(roundDate.Month), 3) + "." + Trim(Str(roundDate.Year))

                    s1 = New SizeF()
                    s1 = g.MeasureString(s, game.BradatroFont4)
                    xx = 83


                    If game.Data.RuleVar(717) > 0 Then
                        lt = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
                        Dim lastRound As Integer = 0
                        If lt > -1 Then lastRound = game.Data.LibVarObj(lt).value
                        s = game.Data.Round.ToString & "/" & lastRound.ToString & " " & s
                        AddMouse(New Rectangle(xx - 20, 45, CInt(s1.Width + 50), 20), "", "This is round " & Trim(Str(game.Data.Round)) & " of " & lastRound.ToString & "." & vbCrLf & "Currently: " & game.Data.RegimeObj(game.Data.Turn).Name & " turn.", -1, -1)
                        AddMouse(New Rectangle(0, 0, 80, 75), "", game.Data.RegimeObj(game.Data.Turn).Name & " turn.", -1, -1)
                    Else

                        AddMouse(New Rectangle(xx - 20, 45, CInt(s1.Width + 50), 20), "", "This is round " & Trim(Str(game.Data.Round)) & ".", -1, -1)
                        s = game.Data.RegimeObj(game.Data.Turn).Name & " " & s

                    End If

                End If
            End If


            s1 = New SizeF()
            s1 = g.MeasureString(s, game.BradatroFont4)
            xx = 83


            ' s is drawn once, in light grey; the earlier per-case measurements are used only for
            ' tooltip widths.
            DrawMod.DrawTextColouredNicely(g, s, game.BradatroFont4, xx, 45, Color.LightGray, 1)

        End If


    End Sub


    ''' <summary>
    ''' Compact victory indicator: a 135x25 frame at 248,8, the flag of the favoured side, and a
    ''' short result with its margin, such as "Major Victory(+12)", with the full breakdown in the
    ''' tooltip. It uses the same thresholds and classification as DrawVP but draws no bar.
    ''' </summary>
    Sub DrawVP_Dc5(ByRef g As Graphics)

        Dim hexX As Integer
        Dim hexY As Integer
        Dim cl3 As Color
        Dim regimeA, regimeB As Integer

        Dim libVarNr As Integer

        Dim scoreText5 As String

        Dim majorA, minorA, majorB, minorB, casDiv1, finalTurn, casDiv2 As Integer

        Dim killed1, killed2, plus1 As Integer

        Dim winStr As String
        Dim infoStr As String
        Dim winStrShort As String

        Dim ScreenX As Integer = 248
        Dim ScreenY As Integer = 8
        Dim width As Integer
        Dim height As Integer

        Dim b As Bitmap

        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(ScreenX, ScreenY, 25, 25), 0.75F, 0.75F, 0.75F, 1.0F)
        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(ScreenX + 25, ScreenY, 85, 25), 0.75F, 0.75F, 0.75F, 1.0F)
        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(ScreenX + 110, ScreenY, 25, 25), 0.75F, 0.75F, 0.75F, 1.0F)


        ' While delegation runs, the frame shows only the red strip and its label, and it returns
        ' before any VP work or cache update. Tick 250 gives a 56-pixel strip (250 Mod 97).
        If game.delegateRunning = True Then

            Dim xx1 As Integer = CInt(delegateTimerTick Mod 97)
            ScreenX = 258
            ScreenY = 16
            width = 100
            height = 7
            Dim cl44 As System.Drawing.Color = Drawing.Color.FromArgb(255, 100, 100, 100)
            Dim cl55 As System.Drawing.Color = Drawing.Color.FromArgb(255, 140, 140, 140)

            DrawMod.DrawBlock(g, ScreenX, ScreenY, width, height, cl44.R, cl44.G, cl44.B, cl44.A)
            DrawMod.DrawRectangle(g, ScreenX, ScreenY, width, height, cl55.R, cl55.G, cl55.B, cl55.A, 1)

            Dim clRed As System.Drawing.Color = Drawing.Color.FromArgb(200, 255, 0, 0)
            DrawMod.DrawBlock(g, ScreenX + 2, ScreenY + 2, xx1, height - 4, clRed.R, clRed.G, clRed.B, clRed.A)


            Dim str2 As String = "Delegation"
            Dim lengthRelative As SizeF = g.MeasureString(str2, game.BradatroFont4)
            DrawMod.DrawTextColouredNicely(g, str2, game.BradatroFont8, ScreenX + CInt(width / 2) - CInt(lengthRelative.Width / 2) + 1, ScreenY - 8, Drawing.Color.White, 1)
            Exit Sub
        End If

        ' Victory settings come from VR Basic Lib library variables. Missing ones fall back to -1
        ' for libVarNr and thresholds, and to 0 for the divider and the last round.
        libVarNr = game.Data.FindLibVar("VictoryRegimeA", "VR Basic Lib")

        regimeA = -1
        If libVarNr > -1 Then regimeA = game.Data.LibVarObj(libVarNr).value


        libVarNr = game.Data.FindLibVar("VictoryRegimeB", "VR Basic Lib")

        regimeB = -1
        If libVarNr > -1 Then regimeB = game.Data.LibVarObj(libVarNr).value

        'invisible
        If regimeA <= 0 And regimeB <= 0 Then

            Exit Sub
        End If

        libVarNr = game.Data.FindLibVar("VictoryMajorA", "VR Basic Lib")
        majorA = -1
        If libVarNr > -1 Then majorA = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMinorA", "VR Basic Lib")
        minorA = -1
        If libVarNr > -1 Then minorA = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMajorB", "VR Basic Lib")
        majorB = -1
        If libVarNr > -1 Then majorB = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMinorB", "VR Basic Lib")
        minorB = -1
        If libVarNr > -1 Then minorB = game.Data.LibVarObj(libVarNr).value

        libVarNr = game.Data.FindLibVar("VictoryCasualtyDivider", "VR Basic Lib")
        casDiv1 = 0
        If libVarNr > -1 Then casDiv1 = game.Data.LibVarObj(libVarNr).value

        libVarNr = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
        finalTurn = 0
        If libVarNr > -1 Then finalTurn = game.Data.LibVarObj(libVarNr).value

        ' Kills are counted only when the cache is invalid. Here killed1, regime A's count, is
        ' scaled by regime B's casualtyModifier percent, and killed2 by regime A's; modifiers of 0
        ' or less leave a count as it is. For example, 400 with 150 gives 600.
        If game.EditObj.resourceVpCacheSet = False Then

            killed1 = game.EventRelatedObj.CheckRegimeKills(regimeA, -1, -1, 1)
            Dim mod1 As Integer = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(regimeB, "VR Basic Lib", "casualtyModifier", 0)))
            If mod1 > 0 Then killed1 = CInt(killed1 * (mod1 / 100))

            killed2 = game.EventRelatedObj.CheckRegimeKills(regimeB, -1, -1, 1)
            Dim mod2 As Integer = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(regimeA, "VR Basic Lib", "casualtyModifier", 0)))
            If mod2 > 0 Then killed2 = CInt(killed2 * (mod2 / 100))

            cacheKillA = killed1
            cacheKillB = killed2
        Else
            killed1 = cacheKillA
            killed2 = cacheKillB
        End If


        ' The casualty adjustment is the kill difference divided by the divider and rounded down
        ' by Int: 600 - 250 = 350 with a divider of 100 gives +3, and -350 gives -4. With no
        ' positive divider, casDiv2 stays 0 while plus1 keeps the raw difference that the final
        ' tooltips report.
        plus1 = killed1 - killed2

        casDiv2 = 0

        If casDiv1 > 0 Then
            plus1 = CInt(Int(plus1 / casDiv1))
            casDiv2 = plus1
        End If

        Dim totalVp As Integer

        Dim vp3 As Integer
        Dim vp5 As Integer

        ' A full map scan sums all hex VP and the VP in hexes owned by regime A, and the results
        ' are cached for later redraws.
        If game.EditObj.resourceVpCacheSet = False Then

            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight

                    totalVp += game.Data.MapObj(0).HexObj(hexX, hexY).VP

                    If regimeA = game.Data.MapObj(0).HexObj(hexX, hexY).Regime Then

                        vp3 += game.Data.MapObj(0).HexObj(hexX, hexY).VP
                    End If

                Next
            Next
            cacheTotalVp = totalVp
            cacheVpA = vp3
        Else
            totalVp = cacheTotalVp
            vp3 = cacheVpA
        End If


        ' With no VP on the map nothing more is drawn and the cache flag stays unset, so the next
        ' redraw scans again.
        If totalVp < 1 Then

            Exit Sub
        End If

        vp5 = vp3 'backup cause using vp3


        vp3 += casDiv2

        Dim masterResult As Integer = 0
        Dim masterDev As Integer = 0


        ' Result bands for regime A's adjusted VP: at least majorA is 1, at least minorA is 2,
        ' above minorB is 3 (draw), above majorB is 4, anything else is 5. masterDev is the
        ' distance to the band's own threshold. With thresholds 80, 60, 40 and 20, a vp3 of 50 is
        ' band 3 with masterDev 10.
        If game.Data.Turn = regimeA Then

            If vp3 >= majorA Then
                cl3 = System.Drawing.Color.GreenYellow
                masterResult = 1
                masterDev = vp3 - majorA

            ElseIf vp3 >= minorA Then
                cl3 = System.Drawing.Color.Yellow
                masterResult = 2
                masterDev = vp3 - minorA


            ElseIf vp3 > minorB Then
                cl3 = System.Drawing.Color.LightBlue
                masterResult = 3
                masterDev = minorA - vp3
            ElseIf vp3 > majorB Then
                cl3 = System.Drawing.Color.Orange
                masterResult = 4
                masterDev = minorB - vp3

            Else
                cl3 = System.Drawing.Color.Red
                masterResult = 5
                masterDev = majorB - vp3
            End If
        Else


            ' For any viewer other than regime A the same bands get mirrored colours, so good news
            ' for the viewer stays green.
            If vp3 >= majorA Then
                cl3 = System.Drawing.Color.Red
                masterResult = 1
                masterDev = vp3 - majorA
            ElseIf vp3 >= minorA Then
                cl3 = System.Drawing.Color.Orange
                masterResult = 2
                masterDev = vp3 - minorA


            ElseIf vp3 > minorB Then
                cl3 = System.Drawing.Color.LightBlue
                masterResult = 3
                masterDev = minorA - vp3
            ElseIf vp3 > majorB Then
                cl3 = System.Drawing.Color.Yellow
                masterResult = 4
                masterDev = minorB - vp3

            Else
                cl3 = System.Drawing.Color.GreenYellow
                masterResult = 5
                masterDev = majorB - vp3
            End If
        End If


        ScreenX = 248
        ScreenY = 8
        width = 135
        height = 25
        winStr = ""
        winStrShort = ""
        ' The tooltip starts with A's adjusted VP, then the adjustment and raw hex VP when the
        ' adjustment is nonzero, then the result's wording.
        scoreText5 = game.Data.RegimeObj(regimeA).Name & " has " & vp3.ToString & " VP. "
        If casDiv2 < 0 Then

            scoreText5 &= "Was modified with " & casDiv2.ToString & " VP for excess losses. (hex VP=" & vp5.ToString & ")"
        ElseIf casDiv2 > 0 Then
            scoreText5 &= "Was modified with +" & casDiv2.ToString & " VP for good loss ratio. (hex VP=" & vp5.ToString & ")"
        End If
        scoreText5 &= vbCrLf & vbCrLf
        If masterResult = 1 Then

            scoreText5 &= "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Major Victory' "
            winStr = game.Data.RegimeObj(regimeA).Name & " Major Victory"
            winStrShort = "Major Victory"
        ElseIf masterResult = 2 Then
            scoreText5 &= "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Minor Victory' "

            winStr = game.Data.RegimeObj(regimeA).Name & " Minor Victory"
            winStrShort = "Minor Victory"
        ElseIf masterResult = 3 Then
            scoreText5 &= "That means current VP results in 'Draw' "
            winStr = "Draw"
            winStrShort = "Draw"
        ElseIf masterResult = 4 Then
            scoreText5 &= "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Minor Victory' "

            winStr = game.Data.RegimeObj(regimeB).Name & " Minor Victory"
            winStrShort = "Minor Victory"
        ElseIf masterResult = 5 Then
            scoreText5 &= "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Major Victory' "
            winStr = game.Data.RegimeObj(regimeB).Name & " Major Victory"
            winStrShort = "Major Victory"
        End If

        Dim endDateText As String = ""

        ' End date of the last round, only for scenarios with hourly rounds. Otherwise endDateText stays
        ' empty in the tooltip text.
        If game.Data.AlternateRound2 > -1 Then

            Dim endDate As Date
            Dim timeSp As TimeSpan
            endDate = New Date()
            endDate = endDate.AddYears(game.Data.StartData.Year - 1)
            endDate = endDate.AddMonths(game.Data.StartData.Month - 1)
            endDate = endDate.AddDays(game.Data.StartData.Day - 1)
            endDate = endDate.AddHours(game.Data.StartData.Hour)
            timeSp = New TimeSpan(0, (finalTurn - 1) * game.Data.AlternateRound2, 0, 0)
            endDate = endDate.Add(timeSp)
            endDateText = Trim(Str(endDate.Day)) + "." + Left(game.HandyFunctionsObj.GetMonth(endDate.Month), 3) + " " + Trim(Str(endDate.Year)) + " " + Trim(Str(endDate.Hour)) + ":00"
        End If


        ' A decided game, or a PBEM draw, replaces the explanation with the final state. Otherwise
        ' the rounds left are added: last round 20 at round 17 gives "in 4 rounds".
        If game.Data.Winner > -1 Then


            winStr = "Game won by " & game.Data.RegimeObj(game.Data.Winner).Name
            scoreText5 = game.Data.RegimeObj(regimeA).Name & " currently has " & vp3.ToString & " VP. "
            If plus1 > 0 Then
                scoreText5 &= vbCrLf & "Which includes +" & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
            If plus1 < 0 Then
                scoreText5 &= vbCrLf & "Which includes " & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
        ElseIf game.Data.PbemDrawGame > 0 Then

            winStr = "Game was a draw"
            scoreText5 = game.Data.RegimeObj(regimeA).Name & " currently has " & vp3.ToString & " VP. "
            If plus1 > 0 Then
                scoreText5 &= vbCrLf & "Which includes +" & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
            If plus1 < 0 Then
                scoreText5 &= vbCrLf & "Which includes " & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
        Else
            Dim i As Integer

            i = finalTurn - game.Data.Round + 1

            If i > 0 Then
                winStr += " in " & i.ToString & " rounds"

            End If
            scoreText5 &= vbCrLf & "when game ends after the last round on " & endDateText & "." & vbCrLf & "(round " & finalTurn.ToString & ")."

            scoreText5 &= vbCrLf
            scoreText5 &= vbCrLf


            If regimeA = game.Data.Turn Then
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (GREEN)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (YELLOW)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (ORANGE)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (RED)" & vbCrLf
            Else
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (RED)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (ORANGE)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (YELLOW)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (GREEN)" & vbCrLf
            End If
        End If

        ' Bands 1 and 2 show regime A's flag and bands 4 and 5 show regime B's; a draw shows none.
        If masterResult = 1 Or masterResult = 2 Then
            b = BitmapStore.GetBitmap(game.Data.RegimeObj(regimeA).NationalIconSprite, 1)
            DrawMod.DrawSimple(g, b, ScreenX + 3, ScreenY + 5)
        ElseIf masterResult = 4 Or masterResult = 5 Then
            b = BitmapStore.GetBitmap(game.Data.RegimeObj(regimeB).NationalIconSprite, 1)
            DrawMod.DrawSimple(g, b, ScreenX + 3, ScreenY + 5)
        End If

        Dim numberSize As SizeF

        infoStr = winStrShort
        infoStr &= "("
        If masterDev > 0 Then
            infoStr &= "+"
        End If
        infoStr &= masterDev.ToString & ")"
        numberSize = g.MeasureString(infoStr, game.bradatroFont17)

        DrawMod.DrawTextColouredNicely(g, infoStr, game.bradatroFont17, ScreenX + 17, ScreenY + 4, Color.LightGray, 1)

        ' The <GFX,1> prefix goes in front of the tooltip body.
        scoreText5 = "<GFX,1>" & scoreText5

        AddMouse(New Rectangle(ScreenX, ScreenY, width, height), winStr, scoreText5, -1, -1)
        ' Set only after a complete draw, so later redraws reuse the cached kills and VP until the
        ' flag is cleared again.
        game.EditObj.resourceVpCacheSet = True
    End Sub
    ''' <summary>
    ''' Bar-style victory gauge. It uses the same library inputs, cache and bands as DrawVP_Dc5, but
    ''' shows a 100-pixel bar filled by regime A's share of all VP, four threshold markers, both
    ''' flags and A's adjusted VP with a shadow.
    ''' </summary>
    Sub DrawVP(ByRef g As Graphics)


        Dim hexY As Integer
        Dim hexX1, hexX2, hexX3, hexX4, hexX5 As Integer
        Dim cl0, cl2, cl3 As Color
        Dim regimeA, regimeB As Integer

        Dim libVarNr As Integer

        Dim scoreText5 As String

        Dim majorA, minorA, majorB, minorB, casDiv1, finalTurn, casDiv2 As Integer

        Dim killed1, killed2, plus1 As Integer

        Dim winStr As String
        Dim drawStr As String
        Dim numberSize As SizeF

        Dim ScreenX As Integer = 248
        Dim ScreenY As Integer = 8
        Dim width As Integer
        Dim height As Integer

        Dim cl As System.Drawing.Color

        Dim b As Bitmap

        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(ScreenX, ScreenY, 25, 25), 0.75F, 0.75F, 0.75F, 1.0F)
        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(ScreenX + 25, ScreenY, 85, 25), 0.75F, 0.75F, 0.75F, 1.0F)
        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        DrawMod.DrawSimplePart2ColouredNew(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(ScreenX + 110, ScreenY, 25, 25), 0.75F, 0.75F, 0.75F, 1.0F)


        If game.delegateRunning = True Then

            Dim xx1 As Integer = CInt(delegateTimerTick Mod 97)
            ScreenX = 258
            ScreenY = 16
            width = 100
            height = 7
            Dim cl44 As System.Drawing.Color = Drawing.Color.FromArgb(255, 100, 100, 100)
            Dim cl55 As System.Drawing.Color = Drawing.Color.FromArgb(255, 140, 140, 140)


            DrawMod.DrawBlock(g, ScreenX, ScreenY, width, height, cl44.R, cl44.G, cl44.B, cl44.A)

            DrawMod.DrawRectangle(g, ScreenX, ScreenY, width, height, cl55.R, cl55.G, cl55.B, cl55.A, 1)

            Dim clRed As System.Drawing.Color = Drawing.Color.FromArgb(200, 255, 0, 0)
            DrawMod.DrawBlock(g, ScreenX + 2, ScreenY + 2, xx1, height - 4, clRed.R, clRed.G, clRed.B, clRed.A)

            Dim str2 As String = "Delegation"
            Dim lengthRelative As SizeF = g.MeasureString(str2, game.BradatroFont4)
            DrawMod.DrawTextColouredNicely(g, str2, game.BradatroFont8, ScreenX + CInt(width / 2) - CInt(lengthRelative.Width / 2) + 1, ScreenY - 8, Drawing.Color.White, 1)
            Exit Sub
        End If

        libVarNr = game.Data.FindLibVar("VictoryRegimeA", "VR Basic Lib")

        regimeA = -1
        If libVarNr > -1 Then
            regimeA = game.Data.LibVarObj(libVarNr).value
        End If

        libVarNr = game.Data.FindLibVar("VictoryRegimeB", "VR Basic Lib")

        regimeB = -1
        If libVarNr > -1 Then regimeB = game.Data.LibVarObj(libVarNr).value

        'invisible
        If regimeA <= 0 And regimeB <= 0 Then

            Exit Sub
        End If

        'regime A

        libVarNr = game.Data.FindLibVar("VictoryMajorA", "VR Basic Lib")
        majorA = -1
        If libVarNr > -1 Then majorA = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMinorA", "VR Basic Lib")
        minorA = -1
        If libVarNr > -1 Then minorA = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMajorB", "VR Basic Lib")
        majorB = -1
        If libVarNr > -1 Then majorB = game.Data.LibVarObj(libVarNr).value
        libVarNr = game.Data.FindLibVar("VictoryMinorB", "VR Basic Lib")
        minorB = -1
        If libVarNr > -1 Then minorB = game.Data.LibVarObj(libVarNr).value

        libVarNr = game.Data.FindLibVar("VictoryCasualtyDivider", "VR Basic Lib")
        casDiv1 = 0
        If libVarNr > -1 Then casDiv1 = game.Data.LibVarObj(libVarNr).value

        libVarNr = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
        finalTurn = 0
        If libVarNr > -1 Then finalTurn = game.Data.LibVarObj(libVarNr).value

        If game.EditObj.resourceVpCacheSet = False Then

            ' In this gauge each regime's kills are scaled by its own casualtyModifier.
            killed1 = game.EventRelatedObj.CheckRegimeKills(regimeA, -1, -1, 1)
            Dim mod1 As Integer = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(regimeA, "VR Basic Lib", "casualtyModifier", 0)))
            If mod1 > 0 Then killed1 = CInt(killed1 * (mod1 / 100))

            killed2 = game.EventRelatedObj.CheckRegimeKills(regimeB, -1, -1, 1)
            Dim mod2 As Integer = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(regimeB, "VR Basic Lib", "casualtyModifier", 0)))
            If mod2 > 0 Then killed2 = CInt(killed2 * (mod2 / 100))

            cacheKillA = killed1
            cacheKillB = killed2
        Else
            killed1 = cacheKillA
            killed2 = cacheKillB
        End If


        plus1 = killed1 - killed2

        casDiv2 = 0

        If casDiv1 > 0 Then
            plus1 = CInt(Int(plus1 / casDiv1))
            casDiv2 = plus1
        End If

        Dim totalVp As Integer

        Dim vp3 As Integer
        Dim vp5 As Integer
        Dim hexX As Integer


        If game.EditObj.resourceVpCacheSet = False Then

            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight

                    totalVp += game.Data.MapObj(0).HexObj(hexX, hexY).VP

                    If regimeA = game.Data.MapObj(0).HexObj(hexX, hexY).Regime Then

                        vp3 += game.Data.MapObj(0).HexObj(hexX, hexY).VP
                    End If

                Next
            Next
            cacheTotalVp = totalVp
            cacheVpA = vp3
        Else
            totalVp = cacheTotalVp
            vp3 = cacheVpA
        End If


        If totalVp < 1 Then

            Exit Sub
        End If


        vp5 = vp3 'backup cause using vp3


        vp3 += casDiv2

        ScreenX = 258
        ScreenY = 16
        width = 100
        height = 7
        Dim cl4 As System.Drawing.Color = Drawing.Color.FromArgb(255, 100, 100, 100)
        Dim cl5 As System.Drawing.Color = Drawing.Color.FromArgb(255, 140, 140, 140)
        DrawMod.DrawBlock(g, ScreenX, ScreenY, width, height, cl4.R, cl4.G, cl4.B, cl4.A)
        DrawMod.DrawRectangle(g, ScreenX, ScreenY, width, height, cl5.R, cl5.G, cl5.B, cl5.A, 1)

        ' The fill width is floor(98 × adjusted VP / total VP): 45 of 150 gives 29 pixels. It is a
        ' gradient from half brightness up to the darkened band colour.
        hexX1 = ScreenX + 1
        hexX2 = ScreenY + 1
        hexX3 = CInt(Math.Floor((98 * vp3) / totalVp))
        hexX4 = 5
        cl0 = System.Drawing.Color.FromArgb(255, 140, 140, 140)


        Dim masterResult As Integer = 0


        If game.Data.Turn = regimeA Then

            If vp3 >= majorA Then
                cl3 = System.Drawing.Color.GreenYellow
                masterResult = 1

            ElseIf vp3 >= minorA Then
                cl3 = System.Drawing.Color.Yellow
                masterResult = 2


            ElseIf vp3 > minorB Then
                cl3 = System.Drawing.Color.LightBlue
                masterResult = 3
            ElseIf vp3 > majorB Then
                cl3 = System.Drawing.Color.Orange
                masterResult = 4

            Else
                cl3 = System.Drawing.Color.Red
                masterResult = 5
            End If
        Else


            If vp3 >= majorA Then
                cl3 = System.Drawing.Color.Red
                masterResult = 1


            ElseIf vp3 >= minorA Then
                cl3 = System.Drawing.Color.Orange
                masterResult = 2


            ElseIf vp3 > minorB Then
                cl3 = System.Drawing.Color.LightBlue
                masterResult = 3
            ElseIf vp3 > majorB Then
                cl3 = System.Drawing.Color.Yellow
                masterResult = 4

            Else
                cl3 = System.Drawing.Color.GreenYellow
                masterResult = 5
            End If
        End If

        cl3 = DrawMod.LightenColor(cl3, -35)
        cl = cl3
        cl = System.Drawing.Color.FromArgb(255, CInt(cl3.R * 0.5), CInt(cl3.G * 0.5), CInt(cl3.B * 0.5))
        DrawMod.DrawBlockGradient(g, hexX1, hexX2, hexX3, hexX4, cl, cl3)

        cl0 = System.Drawing.Color.FromArgb(255, 140, 140, 140)
        ' Each marker is 4x11 at ScreenX + floor(100 × threshold / total) - 2; majorA 120 of 150
        ' lands at 336. Only the marker of the current band is drawn in its colour, and the others
        ' are grey.
        If majorA > 0 Then
            If masterResult = 1 Then

                cl2 = System.Drawing.Color.GreenYellow
                If game.Data.Turn = regimeB Then cl2 = System.Drawing.Color.Red
                cl0 = cl2
                cl2 = DrawMod.LightenColor(cl2, -40)
            Else

                If majorA < vp3 Then
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                Else
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                End If
            End If
        End If
        hexX1 = ScreenX + CInt(Math.Floor(100 * majorA / totalVp)) - 2

        hexX2 = ScreenY - 2
        hexX3 = 4
        hexX4 = 11
        cl3 = cl2
        DrawMod.DrawBlock(g, hexX1, hexX2, hexX3, hexX4, cl3.R, cl3.G, cl3.B, cl3.A)
        DrawMod.DrawRectangle(g, hexX1, hexX2, hexX3, hexX4, cl0.R, cl0.G, cl0.B, cl0.A, 1)

        hexX5 = hexX1


        cl0 = System.Drawing.Color.FromArgb(255, 140, 140, 140)
        If minorA > 0 Then
            If masterResult = 2 Then

                cl2 = System.Drawing.Color.Yellow
                If game.Data.Turn = regimeB Then cl2 = System.Drawing.Color.Orange
                cl0 = cl2
                cl2 = DrawMod.LightenColor(cl2, -40)
            Else

                If minorA < vp3 Then
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                Else
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                End If
            End If
        End If
        hexX1 = ScreenX + CInt(Math.Floor(100 * minorA / totalVp)) - 2
        ' Each following marker is kept at least 4 pixels left of the previous one so they never
        ' overlap. If minorA computes to 334 while majorA sits at 336, it moves to 332.
        If hexX1 > hexX5 - 4 Then hexX1 = hexX5 - 4
        hexX2 = ScreenY - 2
        hexX3 = 4
        hexX4 = 11
        cl3 = cl2
        DrawMod.DrawBlock(g, hexX1, hexX2, hexX3, hexX4, cl3.R, cl3.G, cl3.B, cl3.A)
        DrawMod.DrawRectangle(g, hexX1, hexX2, hexX3, hexX4, cl0.R, cl0.G, cl0.B, cl0.A, 1)
        hexX5 = hexX1

        cl0 = System.Drawing.Color.FromArgb(255, 140, 140, 140)
        If minorB > 0 Then
            If masterResult = 4 Then

                cl2 = System.Drawing.Color.Orange
                If game.Data.Turn = regimeB Then cl2 = System.Drawing.Color.Yellow
                cl0 = cl2
                cl2 = DrawMod.LightenColor(cl2, -40)
            Else

                If minorB < vp3 Then
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                Else
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                End If
            End If
        End If
        hexX1 = ScreenX + CInt(Math.Floor(100 * minorB / totalVp)) - 2
        If hexX1 > hexX5 - 4 Then hexX1 = hexX5 - 4
        hexX2 = ScreenY - 2
        hexX3 = 4
        hexX4 = 11
        cl3 = cl2
        DrawMod.DrawBlock(g, hexX1, hexX2, hexX3, hexX4, cl3.R, cl3.G, cl3.B, cl3.A)
        DrawMod.DrawRectangle(g, hexX1, hexX2, hexX3, hexX4, cl0.R, cl0.G, cl0.B, cl0.A, 1)
        hexX5 = hexX1


        cl0 = System.Drawing.Color.FromArgb(255, 140, 140, 140)
        If majorB > 0 Then
            If masterResult = 5 Then

                cl2 = System.Drawing.Color.Red
                If game.Data.Turn = regimeB Then cl2 = System.Drawing.Color.GreenYellow
                cl0 = cl2
                cl2 = DrawMod.LightenColor(cl2, -40)
            Else

                If minorB < vp3 Then
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                Else
                    cl2 = System.Drawing.Color.FromArgb(120, 120, 120, 120)
                End If
            End If
        End If
        hexX1 = ScreenX + CInt(Math.Floor(100 * majorB / totalVp)) - 2
        If hexX1 > hexX5 - 4 Then hexX1 = hexX5 - 4
        hexX2 = ScreenY - 2
        hexX3 = 4
        hexX4 = 11
        cl3 = cl2
        DrawMod.DrawBlock(g, hexX1, hexX2, hexX3, hexX4, cl3.R, cl3.G, cl3.B, cl3.A)
        DrawMod.DrawRectangle(g, hexX1, hexX2, hexX3, hexX4, cl0.R, cl0.G, cl0.B, cl0.A, 1)
        hexX5 = hexX1


        ScreenX = 248
        ScreenY = 8
        width = 135
        height = 25
        winStr = ""
        scoreText5 = game.Data.RegimeObj(regimeA).Name & " has " & vp3.ToString & " VP. "
        If casDiv2 < 0 Then

            scoreText5 &= "Was modified with " & casDiv2.ToString & " VP for excess losses. (hex VP=" & vp5.ToString & ")"
        ElseIf casDiv2 > 0 Then
            scoreText5 &= "Was modified with +" & casDiv2.ToString & " VP for good loss ratio. (hex VP=" & vp5.ToString & ")"
        End If
        scoreText5 &= vbCrLf & vbCrLf
        If masterResult = 1 Then

            scoreText5 = scoreText5 & "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Major Victory' "
            winStr = game.Data.RegimeObj(regimeA).Name & " Major Victory"
        ElseIf masterResult = 2 Then
            scoreText5 = scoreText5 & "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Minor Victory' "

            winStr = game.Data.RegimeObj(regimeA).Name & " Minor Victory"
        ElseIf masterResult = 3 Then
            scoreText5 = scoreText5 & "That means current VP results in 'Draw' "
            winStr = "Draw"

        ElseIf masterResult = 4 Then
            scoreText5 = scoreText5 & "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Minor Victory' "

            winStr = game.Data.RegimeObj(regimeB).Name & " Minor Victory"
        ElseIf masterResult = 5 Then
            scoreText5 = scoreText5 & "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Major Victory' "
            winStr = game.Data.RegimeObj(regimeB).Name & " Major Victory"

        End If

        Dim endDateText As String = ""

        If game.Data.AlternateRound2 > -1 Then

            Dim endDate As Date
            Dim timeSp2 As TimeSpan
            endDate = New Date()
            endDate = endDate.AddYears(game.Data.StartData.Year - 1)
            endDate = endDate.AddMonths(game.Data.StartData.Month - 1)
            endDate = endDate.AddDays(game.Data.StartData.Day - 1)
            endDate = endDate.AddHours(game.Data.StartData.Hour)
            timeSp2 = New TimeSpan(0, (finalTurn - 1) * game.Data.AlternateRound2, 0, 0)
            endDate = endDate.Add(timeSp2)
            endDateText = Trim(Str(endDate.Day)) + "." + Left(game.HandyFunctionsObj.GetMonth(endDate.Month), 3) + " " + Trim(Str(endDate.Year)) + " " + Trim(Str(endDate.Hour)) + ":00"
        End If


        If game.Data.Winner > -1 Then


            winStr = "Game won by " & game.Data.RegimeObj(game.Data.Winner).Name
            scoreText5 = game.Data.RegimeObj(regimeA).Name & " currently has " & vp3.ToString & " VP. "
            If plus1 > 0 Then
                scoreText5 &= vbCrLf & "Which includes +" & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
            If plus1 < 0 Then
                scoreText5 &= vbCrLf & "Which includes " & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
        ElseIf game.Data.PbemDrawGame > 0 Then

            winStr = "Game was a draw"
            scoreText5 = game.Data.RegimeObj(regimeA).Name & " currently has " & vp3.ToString & " VP. "
            If plus1 > 0 Then
                scoreText5 &= vbCrLf & "Which includes +" & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
            If plus1 < 0 Then
                scoreText5 &= vbCrLf & "Which includes " & plus1.ToString & " VP for casualty ratio. (hex VP=" & vp5.ToString & ")"

            End If
        Else

            Dim i As Integer

            i = finalTurn - game.Data.Round + 1

            If i > 0 Then
                winStr += " in " & i.ToString & " rounds"

            End If

            scoreText5 &= vbCrLf & "when game ends after the last round on " & endDateText & "." & vbCrLf & "(round " & finalTurn.ToString & ")."

            scoreText5 &= vbCrLf
            scoreText5 &= vbCrLf


            If regimeA = game.Data.Turn Then
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (GREEN)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (YELLOW)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (ORANGE)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (RED)" & vbCrLf
            Else
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (RED)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (ORANGE)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (YELLOW)" & vbCrLf
                scoreText5 &= "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (GREEN)" & vbCrLf
            End If
        End If

        ' Regime B's flag sits at the left end and regime A's at the right, with A's VP drawn just
        ' left of A's flag.
        b = BitmapStore.GetBitmap(game.Data.RegimeObj(regimeB).NationalIconSprite, 1)
        DrawMod.DrawSimple(g, b, ScreenX - 2, ScreenY + 4)
        b = BitmapStore.GetBitmap(game.Data.RegimeObj(regimeA).NationalIconSprite, 1)
        DrawMod.DrawSimple(g, b, ScreenX + width - 24, ScreenY + 5)

        drawStr = vp3.ToString
        numberSize = g.MeasureString(drawStr, game.BradatroFont4)

        DrawMod.DrawTextColouredNicely(g, drawStr, game.BradatroFont4, CInt(ScreenX + width - 24 - numberSize.Width + 1), ScreenY + 2 + 1, Color.Black, 1)
        DrawMod.DrawTextColouredNicely(g, drawStr, game.BradatroFont4, CInt(ScreenX + width - 24 - numberSize.Width), ScreenY + 2, Color.White, 1)


        AddMouse(New Rectangle(ScreenX, ScreenY, width, height), winStr, scoreText5, -1, -1)
        game.EditObj.resourceVpCacheSet = True
    End Sub


    ''' <summary>
    ''' Draws status slots near the right edge. Nothing is drawn when RuleVar(814) is 1 or more, or
    ''' for an AI regime when RuleVar(976) is 1. Product 6 and up uses data-driven slots plus a pp
    ''' slot outside history mode; older products draw one pp slot at 75,2.
    ''' </summary>
    Sub DrawPP(ByRef g As Graphics)


        If game.Data.Turn > -1 And game.Data.RuleVar(814) < 1 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(976) = 1 Then
                Exit Sub
            End If

            Dim ss As String
            Dim efx As Integer
            Dim picFrame As Integer
            Dim slotLabel As String
            Dim slotTip As String
            Dim xx2 As Integer
            Dim yy2 As Integer = 0
            Dim b As Bitmap

            If game.Data.Product >= 6 Then

                If game.EditObj.OrderType <> 26 Then

                    xx2 = game.ScreenWidth - 330
                    yy2 += 10
                    If game.Data.RuleVar(717) > 0 Then

                        Dim i As Integer

                        For i = 0 To 2

                            ' Each of the three top slots reads four TempString entries from 750:
                            ' icon event picture, frame, label and tooltip; slot 2 uses 758 to
                            ' 761. An empty first entry skips the slot without advancing x.
                            If game.Data.TempString(750 + (i * 4)).Length > 0 Then
                                efx = CInt(Val(game.Data.TempString(750 + (i * 4))))
                                picFrame = CInt(Val(game.Data.TempString(751 + (i * 4))))
                                slotLabel = game.Data.TempString(752 + (i * 4))
                                slotTip = game.Data.TempString(753 + (i * 4))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(xx2, yy2, 25, 25))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(xx2 + 25, yy2, 40, 25))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(xx2 + 65, yy2, 25, 25))

                                b = BitmapStore.GetBitmap(game.Data.EventPicNr(efx), 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(picFrame * 24, 0, 24, 16), New Rectangle(xx2 + 3, yy2 + 5, 24, 16))

                                ' Labels over 6 characters are cut to 6 plus a dot, and slots 0
                                ' and 2 cut further to 5 plus a dot. "Infantry" becomes "Infant."
                                ' in slot 1 and "Infan." in slots 0 and 2.
                                If slotLabel.Length > 6 Then slotLabel = Left(slotLabel, 6) & "."
                                If i <> 1 And slotLabel.Length > 5 Then slotLabel = Left(slotLabel, 5) & "."
                                DrawMod.DrawTextColouredNicely(g, slotLabel, game.BradatroFont8, xx2 + 27, yy2 + 5, Color.LightGray, 1)

                                AddMouse(New Rectangle(xx2, yy2, 90, 20), slotLabel, slotTip, -1, -1)
                                xx2 += 85

                            End If
                        Next


                        yy2 = 43
                        xx2 = game.ScreenWidth - 330

                        ' Second row at y 43: fuel delivery from TempString 773 and 774, supply
                        ' from 771 and 772. The icon column falls by percentage band (75 or more,
                        ' 50, 25, above 0, else 5), so 60% uses column 2 at source x 187.
                        For i = 0 To 1

                            If i = 0 Then
                                efx = CInt(Val(game.Data.TempString(773)))
                                slotTip = game.Data.TempString(774)
                            End If
                            If i = 1 Then
                                efx = CInt(Val(game.Data.TempString(771)))
                                slotTip = game.Data.TempString(772)
                            End If


                            ss = efx.ToString & "%"
                            Dim iconColumn As Integer = 0
                            If efx >= 75 Then
                                iconColumn = 1
                            ElseIf efx >= 50 Then
                                iconColumn = 2
                            ElseIf efx >= 25 Then
                                iconColumn = 3
                            ElseIf efx > 0 Then
                                iconColumn = 4
                            Else
                                iconColumn = 5
                            End If

                            b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(xx2, yy2, 25, 25))
                            b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            DrawMod.DrawSimplePart2(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(xx2 + 25, yy2, 40, 25))
                            b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            DrawMod.DrawSimplePart2(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(xx2 + 65, yy2, 25, 25))

                            If i = 0 Then
                                b = BitmapStore.GetBitmap(game.DC4COUNTER, 1)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(153 + (iconColumn * 17), 0, 17, 17), New Rectangle(xx2 + 5, yy2 + 6, 17, 17))
                                b = BitmapStore.GetBitmap(game.DC4COUNTER, 1)
                                ' A second cell from source x 153 is always drawn over the band
                                ' icon.
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(153 + (iconColumn * 0), 0, 17, 17), New Rectangle(xx2 + 5, yy2 + 6, 17, 17))
                            End If
                            If i = 1 Then
                                b = BitmapStore.GetBitmap(game.DC4COUNTER, 1)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(153 + (iconColumn * 17), 17, 17, 17), New Rectangle(xx2 + 5, yy2 + 6, 17, 17))
                                b = BitmapStore.GetBitmap(game.DC4COUNTER, 1)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(153 + (iconColumn * 0), 17, 17, 17), New Rectangle(xx2 + 5, yy2 + 6, 17, 17))
                            End If


                            DrawMod.DrawTextColouredNicely(g, ss, game.BradatroFont8, xx2 + 27, yy2 + 3, Color.LightGray, 1)

                            If i = 0 Then
                                AddMouse(New Rectangle(xx2, yy2, 90, 20), "Fuel requests delivered: " & efx.ToString & "%", slotTip, -1, -1)
                            End If
                            If i = 1 Then
                                AddMouse(New Rectangle(xx2, yy2, 90, 20), "Supply requests delivered: " & efx.ToString & "%", slotTip, -1, -1)
                            End If

                            xx2 += 85
                        Next

                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(xx2, yy2, 25, 25))
                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(xx2 + 25, yy2, 40, 25))
                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(xx2 + 65, yy2, 25, 25))


                        DrawMod.DrawTextColouredBradatro(g, "pp", game.BradatroFont8, xx2 + 5, yy2 + 3, Color.LightGray, False)
                        Dim size As New SizeF(0, 0)
                        ' pp shortening: above 9999 it is rounded to thousands ("13k" for 12600),
                        ' above 999 it shows one decimal ("2.3k" for 2300). The text is
                        ' right-aligned to x + 60.
                        Dim ppText As String = game.Data.RegimeObj(game.Data.Turn).ResPts.ToString
                        If game.Data.RegimeObj(game.Data.Turn).ResPts > 9999 Then
                            ppText = CInt(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000).ToString & "k"
                        ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts > 999 Then
                            ppText = Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000, 1).ToString & "k"
                        End If

                        size = g.MeasureString(ppText, game.BradatroFont6)

                        DrawMod.DrawTextColouredNicely(g, ppText, game.BradatroFont8, CInt(xx2 + 60 - size.Width), yy2 + 3, Color.White, 1)
                        AddMouse(New Rectangle(xx2, yy2, 90, 20), "Political Points", "You need PP’s to play Regime Action Cards or make Decisions", -1, -1)
                    Else


                        ' In this layout the slots are 135 pixels wide. After slot 1 the position
                        ' wraps to the second row, so slot 2 and then the pp slot, 130 pixels
                        ' further right, share y 43.
                        Dim i As Integer
                        For i = 0 To 2

                            If game.Data.TempString(750 + (i * 4)).Length > 0 Then
                                efx = CInt(Val(game.Data.TempString(750 + (i * 4))))
                                picFrame = CInt(Val(game.Data.TempString(751 + (i * 4))))
                                slotLabel = game.Data.TempString(752 + (i * 4))
                                slotTip = game.Data.TempString(753 + (i * 4))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(xx2, yy2, 25, 25))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(xx2 + 25, yy2, 85, 25))
                                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(xx2 + 110, yy2, 25, 25))

                                b = BitmapStore.GetBitmap(game.Data.EventPicNr(efx), 0)
                                DrawMod.DrawSimplePart2(g, b, New Rectangle(picFrame * 24, 0, 24, 16), New Rectangle(xx2 + 3, yy2 + 5, 24, 16))

                                DrawMod.DrawTextColouredNicely(g, slotLabel, game.BradatroFont8, xx2 + 27, yy2 + 5, Color.LightGray, 1)
                                AddMouse(New Rectangle(xx2, yy2, 135, 20), slotLabel, slotTip, -1, -1)
                                xx2 += 130

                                If i = 1 Then
                                    xx2 = game.ScreenWidth - 330
                                    yy2 = 43
                                End If

                            End If
                        Next

                        xx2 = game.ScreenWidth - 330 + 130
                        yy2 = 43
                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(0, 0, 25, 25), New Rectangle(xx2, yy2, 25, 25))
                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(25, 0, 25, 25), New Rectangle(xx2 + 25, yy2, 85, 25))
                        b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                        DrawMod.DrawSimplePart2(g, b, New Rectangle(50, 0, 25, 25), New Rectangle(xx2 + 110, yy2, 25, 25))

                        DrawMod.DrawTextColouredBradatro(g, "pp", game.BradatroFont8, xx2 + 5, yy2 + 3, Color.LightGray, False)
                        Dim size As New SizeF(0, 0)
                        Dim ppText As String = game.Data.RegimeObj(game.Data.Turn).ResPts.ToString
                        If game.Data.RegimeObj(game.Data.Turn).ResPts > 9999 Then
                            ppText = CInt(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000).ToString & "k"
                        ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts > 999 Then
                            ppText = Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000, 1).ToString & "k"
                        End If

                        size = g.MeasureString(ppText, game.BradatroFont6)

                        DrawMod.DrawTextColouredNicely(g, ppText, game.BradatroFont8, CInt(xx2 + 60 - size.Width), yy2 + 3, Color.White, 1)
                        AddMouse(New Rectangle(xx2, yy2, 135, 20), "Political Points", "You need PP’s to play Regime Action Cards or make Decisions", -1, -1)
                    End If

                End If

            Else

                xx2 = 75
                yy2 = 2
                b = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                DrawMod.DrawSimple(g, b, xx2, yy2)
                DrawMod.DrawTextColouredBradatro(g, "pp", game.BradatroFont8, xx2 + 5, yy2 + 3, Color.White, False)
                Dim size As New SizeF(0, 0)
                Dim ppText As String = game.Data.RegimeObj(game.Data.Turn).ResPts.ToString
                If game.Data.RegimeObj(game.Data.Turn).ResPts > 9999 Then
                    ppText = CInt(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000).ToString & "k"
                ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts > 999 Then
                    ppText = Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000, 1).ToString & "k"
                End If

                size = g.MeasureString(ppText, game.BradatroFont6)

                DrawMod.DrawTextColouredBradatro(g, ppText, game.BradatroFont8, CInt(xx2 + 60 - size.Width), yy2 + 3, Color.White, False)
                AddMouse(New Rectangle(xx2, yy2, 75, 20), "Political Points", "You need PP’s to play Regime Action Cards or make Decisions", -1, -1)

                xx2 += 75


            End If
        End If
    End Sub

    ''' <summary>
    ''' Places up to xx3 (3) resource slots at the positions in slide, counting every placed slot in
    ''' xx2 and skipping any beyond the third. A DIARY button then goes 80 pixels after the last
    ''' used position. The string-list slot at 165 counts as the first.
    ''' </summary>
    Sub DrawResources(ByRef g As Graphics)

        Dim slotText As String
        Dim str2 As String

        Dim traffic As Integer

        Dim slide(9) As Integer
        Dim xx2 As Integer = 0
        Dim xx3 As Integer
        Dim xx As Integer
        Dim b As Bitmap
        xx3 = 3


        ' At width 1920, slide(1) is 1280 and slide(2) is 1360, and RuleVar(419) moves both 50
        ' pixels right. slide(3) is the fixed x 165.
        slide(1) = CInt((game.ScreenWidth / 2) + 158 + 162)
        slide(2) = CInt((game.ScreenWidth / 2) + 158 + 162 + 75 + 5)
        slide(3) = 165

        If game.Data.RuleVar(419) > 0 Then
            slide(1) += 50
            slide(2) += 50
        End If

        xx2 = 0
        Dim lt As Integer
        str2 = "oil" & DrawMod.TGame.Data.RuleVar(949).ToString
        If DrawMod.TGame.Data.RuleVar(949) < 1 Then str2 = "1!impossible!!x423121"
        ' The string-list slot: TempString(731) is the key and TempString(732) the prefix. Its
        ' value is looked up for the current regime's id; above 9999 it shows as thousands, so
        ' 12500 gives "12k".
        If DrawMod.TGame.Data.RuleVar(411) > 0 Then


            If game.Data.TempString(731).Length > 1 Then
                xx2 += 1

                lt = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(411)))
                Dim lt2 As Integer = CInt(Val(game.Data.StringListObj(lt).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, game.Data.TempString(731), 2)))

                If lt2 > 9999 Then
                    slotText = (Int(lt2 / 1000)).ToString & "k"
                    slotText = game.Data.TempString(732) & " " & slotText
                Else
                    slotText = game.Data.TempString(732) & " " & lt2.ToString
                End If

                Dim xx33 As Integer = 165
                b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                DrawMod.DrawSimple(g, b, xx33, 2)
                DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx33 + 2, 5, Color.White, False)
                AddMouse(New Rectangle(xx33, 2, 75, 20), "", game.Data.TempString(733), -1, -1)


            End If
        End If

        ' Only products below 7 draw game and regime slots. Game slots count when shown and
        ' holding a value of 0 or more. A slot with a NATO id but no NATO symbol still uses up a
        ' position while drawing nothing.
        If DrawMod.TGame.Data.Product < 7 Then
            For traffic = 0 To 499

                If game.Data.GameSlotShow2(traffic) = True And game.Data.GameSlot(traffic) > -1 Then
                    xx2 += 1
                    If xx2 <= xx3 Then
                        slotText = Trim(Str(game.Data.GameSlot(traffic)))
                        If game.Data.GameSlot(traffic) > 9999 Then
                            slotText = (Int(game.Data.GameSlot(traffic) / 1000)).ToString & "k"
                        End If

                        If game.Data.GameSlotSmallGfx(traffic) > -1 Then
                            b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                            DrawMod.DrawSimple(g, b, slide(xx2), 2)
                            b = BitmapStore.GetBitmap(DrawMod.TGame.Data.SmallPicNr(game.Data.GameSlotSmallGfx(traffic)), 0)
                            DrawMod.DrawSimple(g, b, slide(xx2), 2)
                            xx = slide(xx2) + 24
                            DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                            AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.GameSlotName(traffic), -1, -1)
                        Else
                            If game.Data.GameSlotNato(traffic) > 0 Then
                                If game.NATO(game.Data.GameSlotNato(traffic)) > 0 Then
                                    b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                                    DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                    b = BitmapStore.GetBitmap(DrawMod.TGame.NATO(game.Data.GameSlotNato(traffic)), 0)
                                    DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                    xx = slide(xx2) + 24
                                    DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                                    AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.GameSlotName(traffic), -1, -1)

                                End If

                            Else
                                b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                xx = slide(xx2) + 24
                                DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                                AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.GameSlotName(traffic), -1, -1)
                            End If
                        End If
                    End If

                End If

            Next traffic
            For traffic = 0 To 499
                If game.Data.RegimeSlotShow(traffic) = True And DrawMod.TGame.Data.RuleVar(814) < 1 Then

                    Dim t3 As Integer = traffic
                    Dim slotValue As Integer


                    ' The slot named "oil" plus RuleVar(949) shows the fuel slot serving the
                    ' selected hex instead of its own value, or "N/A" without a hex or fuel slot.
                    ' In the latter case t3 is -1 and no position is used.
                    If game.Data.RegimeSlotName(traffic) = str2 Then
                        If game.SelectX > -1 And game.SelectY > -1 Then

                            slotValue = game.HandyFunctionsObj.GetFuelSlot949(-1, game.SelectX, game.SelectY)
                            t3 = slotValue
                            If slotValue > -1 Then
                                slotValue = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(slotValue)
                                slotText = slotValue.ToString
                                If slotValue > 9999 Then
                                    slotText = (Int(slotValue / 1000)).ToString & "k"
                                End If
                            Else
                                slotText = "N/A"
                            End If

                        Else
                            slotText = "N/A"
                        End If
                    Else

                        slotText = Trim(Str(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(traffic)))
                        If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(traffic) > 9999 Then
                            slotText = (Int(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(traffic) / 1000)).ToString & "k"
                        End If

                    End If
                    If t3 > -1 Then
                        ' Regime slots take a position only when the current regime's value there
                        ' is 0 or more.
                        If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(t3) > -1 Then


                            xx2 += 1
                            If xx2 <= xx3 Then


                                If game.Data.RegimeSlotSmallGfx(t3) > 0 Then
                                    b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                                    DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                    b = BitmapStore.GetBitmap(DrawMod.TGame.Data.SmallPicNr(game.Data.RegimeSlotSmallGfx(t3)), 0)
                                    DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                    xx = slide(xx2) + 24
                                    DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                                    AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.RegimeSlotName(t3), -1, -1)

                                Else
                                    If game.Data.RegimeSlotNato(t3) > 0 Then
                                        b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                                        DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                        b = BitmapStore.GetBitmap(DrawMod.TGame.NATO(game.Data.RegimeSlotNato(t3)), 0)
                                        DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                        xx = slide(xx2) + 24
                                        DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                                        AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.RegimeSlotName(t3), -1, -1)

                                    Else
                                        b = BitmapStore.GetBitmap(DrawMod.TGame.MARCOPTSLOTS, 0)
                                        DrawMod.DrawSimple(g, b, slide(xx2), 2)
                                        xx = slide(xx2) + 24
                                        DrawMod.DrawTextColouredBradatro(g, slotText, DrawMod.TGame.BradatroFont8, xx, 5, Color.White, False)
                                        AddMouse(New Rectangle(slide(xx2), 2, 75, 20), "", game.Data.RegimeSlotName(t3), -1, -1)
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If

            Next traffic

        End If
        Dim autoCol As Boolean
        autoCol = False

        ' The DIARY button appears when RuleVar(971) names an existing string list. It goes 80
        ' pixels past the last used position (slide(2) + 80 when xx2 is 2), and only if it fits
        ' within the bar width.
        If DrawMod.TGame.Data.RuleVar(971) > 0 Then
            Dim reso As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(DrawMod.TGame.Data.RuleVar(971)))
            If reso > -1 Then
                If DrawMod.TGame.Data.StringListObj(reso).Length > -1 Then

                    autoCol = True
                End If
            End If
        End If

        If autoCol = True Then
            If xx2 <= 1 Then xx = slide(1) + 80
            If xx2 = 2 Then xx = slide(2) + 80
            If xx2 = 3 Then xx = slide(3) + 80

            If xx + 80 <= w Then

                cinButId = AddSubPart(New TextButtonPartClass("DIARY", 75, "Click here to re-read the diary of private Hugo Lerche shown at the start of turn. ", OwnBitmap, xx, 3, False, False, 24, 13, DrawMod.TGame.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), xx, 3, 75, 24, 1)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Sub-part buttons come first: one may set TipButton itself, or else its Descript becomes the
    ''' tip. Otherwise the lowest-index region under the pointer supplies title and text, and
    ''' TipButton is set only for clickable regions.
    ''' </summary>
    Overrides Sub HandleToolTip(x As Integer, y As Integer)

        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then

                        game.EditObj.TipButton = False
                        SubPartList(t).HandleToolTip(x - SubPartX(t), y - SubPartY(t))
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        ElseIf SubPartList(t).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(t).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next t
        End If

        For t2 = 0 To MouseCounter
            If x > MouseRect(t2).X And x < MouseRect(t2).X + MouseRect(t2).Width Then
                If y > MouseRect(t2).Y And y < MouseRect(t2).Y + MouseRect(t2).Height Then
                    If MouseData(t2) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(t2)
                    game.EditObj.TipText = MouseText(t2)

                    ' The hex scope's table tooltip is recognised by its MX-ENTR header, and the
                    ' <FIXEDSYS> tag is appended to its title.
                    If InStr(game.EditObj.TipText, "MX-ENTR") > 0 Then
                        game.EditObj.TipTitle &= "<FIXEDSYS>"
                    End If
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ends the human turn once handleTimer calls it after confirmation. It may first divert into
    ''' the delegation question. Otherwise it resets per-turn edit state, autosaves, runs events of
    ''' check type 5 and returns command (3, 13).
    ''' </summary>
    Function DoEndTurnStuff() As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass
        Dim autoSavePath As String

        ' The delegation question is asked only under RuleVar(709), when it is not already open
        ' and End Turn was not just chosen, and when the regime has an active sandAI that has not
        ' run and has at least one sand area. autoSavePath temporarily holds the question text.
        If game.Data.RuleVar(709) > 0 AndAlso askAboutDelegate = False AndAlso launchEndTurn = False AndAlso game.Data.RegimeObj(game.Data.Turn).sandAI IsNot Nothing AndAlso game.Data.RegimeObj(game.Data.Turn).sandAI.didRun = False AndAlso game.Data.RegimeObj(game.Data.Turn).sandAI.active AndAlso game.Data.RegimeObj(game.Data.Turn).sandAI.sandState IsNot Nothing AndAlso game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.sandAreaCounter > -1 Then
            autoSavePath = "Ending Turn. Don't you want to let the Delegation system move your troops first?"

            game.EditObj.PopupValue = 10
            game.EditObj.QuestionText = autoSavePath
            game.EditObj.AnswerCount = 2
            game.EditObj.AnswerText(1) = "Run Del."
            game.EditObj.AnswerText(2) = "End Turn"
            game.EditObj.AnswerTextMouseOver(1) = "This means we'll not end your turn and run delegation first. "
            game.EditObj.AnswerTextMouseOver(2) = "This means you have alreayd run delegation or are happy as it is and your turn will be ended."

            askAboutDelegate = True
            ' The turn is not ended here. PopUpRefresh turns the answer into launchDelegate or
            ' launchEndTurn, and a later handleTimer tick acts on it.
            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
            ReturnObj.AddCommand(5, 10)
            ReturnObj.SetFlag(True)
            Return ReturnObj
        End If
        ' Cleared so the next end of turn can ask the delegation question again.
        launchEndTurn = False

        Dim humanPl As Integer = game.HandyFunctionsObj.GetHumanPlayers
        game.EditObj.dc4_temp_warning1done = False
        game.EditObj.dc4_temp_warning2done = False
        game.EditObj.DoCardSlot = -1
        game.EditObj.HandCard = -1

        If IsNothing(game.NewAIObj) = True Then
            game.NewAIObj = New NewAIClass(game)
        End If

        ' With no human players and no admin rights, the game data and edit state are replaced by
        ' fresh objects and command (3, 12) is returned, skipping the autosave and events. UseAI
        ' is read from the fresh DataClass.
        If humanPl < 1 And game.SuperAdminRights = False Then
            game.Data = New DataClass(25, 25, False)
            game.EditObj = New EditClass(game.AppPath & "editobj.txt")
            If game.Data.UseAI = 1 Then
                game.NewAIObj.LastRegime = -1
            End If
            game.EditObj.ShowInitialMenu = True

            ReturnObj.AddCommand(3, 12)

            ReturnObj.SetFlag(True)
            Return ReturnObj
        End If

        ' The AIlist of every historical unit is reset to 0 before the turn passes.
        For t = 0 To game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(t).AIlist = 0
        Next
        game.FormRef.Cursor = Cursors.WaitCursor

        If game.EditObj.Screenshoton = True Then
            game.HandyFunctionsObj.doscreenshot("b", 0)
        End If


        ' Autosave happens only outside PBEM. The file is the game name plus "_autosave_" and the
        ' round, then ".dc5", in the save folder (round 7 gives name_autosave_7.dc5). It is
        ' serialized first and then zipped.
        If Not (game.EditObj.AutoSave = False) Then
            If game.Data.PBEM = False Then
                autoSavePath = game.AppPath_SAVEGAMES & game.Data.Name & "_autosave_" & game.Data.Round.ToString & ".dc5"
                game.Data.serialize(autoSavePath)
                game.HandyFunctionsObj.ZipFile(autoSavePath)
            End If
        End If

        ' Events with check type 5 run only when the regime ending its turn is not AI.
        If game.Data.Turn <> -1 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                game.EventRelatedObj.DoCheckEvents(5)
            End If
        End If

        game.EditObj.dc4_last_supply_x = -1
        game.EditObj.MapPopupMode = False
        ReturnObj.AddCommand(3, 13)
        ReturnObj.SetFlag(True)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Clicks are ignored while a tutorial order is active. Button sub-parts are checked first,
    ''' then clickable regions by MouseData. Leftover clicks in the top 32 pixels close any open
    ''' panel, and leftovers in that strip or over the central scope area are kept from reaching
    ''' windows below.
    ''' </summary>
    Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass


        If game.EditObj.TutOrder > -1 Then
            Return ReturnObj
        End If

        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then
                        Select Case SubPartID(t)

                            ' DIARY marks its sub-part flag and returns command (3, 22).
                            Case Is = cinButId

                                ReturnObj.AddCommand(3, 22)
                                SubPartFlag(t) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            ' The poll button opens a web page through the shell and returns
                            ' without requesting a redraw.
                            Case Is = butPollId

                                Dim sInfo As New ProcessStartInfo()
                                sInfo.FileName = "https://poll.example/scenario-feedback"
                                sInfo.UseShellExecute = True
                                Process.Start(sInfo)

                                Return ReturnObj
                            ' The chat button opens popup 41 without setting AskingAboutChat or
                            ' EndingTurn, so PopUpRefresh's plain branch leaves no turn end
                            ' pending.
                            Case butChatId

                                game.EditObj.PopupValue = 41
                                ReturnObj.AddCommand(5, 14)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case butNextTurnId

                                ' End turn is refused in round 0.
                                If game.Data.Round = 0 Then
                                    Exit Function
                                End If

                                ' In PBEM games the end-turn button opens the chat console with
                                ' QuestionText "ENDTURN". EndingTurn is confirmed or cancelled by
                                ' PopUpRefresh's chat branch.
                                If game.Data.PbemGameID > 0 Then
                                    AskingAboutChat = True
                                    game.EditObj.QuestionText = "ENDTURN"
                                    game.EditObj.OrderType = 0
                                    DrawMod.TGame.EditObj.PopupValue = 41
                                    ReturnObj.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                    EndingTurn = True
                                    ReturnObj.SetFlag(True)

                                    Return ReturnObj
                                End If

                                game.EditObj.OrderType = 0
                                Dim aiDelegated As Boolean = False
                                Dim aiDelegated2 As Boolean = False
                                Dim TempCounter2 As Integer = 0

                                Dim t3 As Integer
                                ' Counts undecided delegated decisions: messages of style 3 whose
                                ' DynamicData has an OptionField element and whose MesChosen is 0.
                                ' Two such messages give "You have delegated 2 decisions. Are you
                                ' sure you want to end your turn?".
                                For t3 = 0 To game.Data.RegimeObj(game.Data.Turn).MessCounter


                                    aiDelegated = False
                                    If game.Data.RegimeObj(game.Data.Turn).MesStyle(t3) = 3 Then
                                        Dim dd2 As New DynamicData(game.Data.RegimeObj(game.Data.Turn).MessString(t3))
                                        Dim s As Integer
                                        For s = 0 To dd2.elementCounter
                                            If dd2.element(s).type = DynamicType.OptionField Then
                                                aiDelegated = True
                                            End If
                                        Next
                                    End If

                                    If aiDelegated Then
                                        If game.Data.RegimeObj(game.Data.Turn).MesChosen(t3) = 0 Then
                                            aiDelegated2 = True
                                            TempCounter2 += 1
                                        End If
                                    End If

                                Next

                                game.EditObj.QuestionText = "Are you sure you want to end your turn?"
                                If aiDelegated2 = True Then
                                    game.EditObj.QuestionText = "You have delegated " & TempCounter2.ToString & " decisions. " & game.EditObj.QuestionText
                                End If
                                game.EditObj.AnswerCount = 2
                                game.EditObj.AnswerText(1) = "Yes"
                                game.EditObj.AnswerText(2) = "No"
                                game.EditObj.AnswerTextMouseOver(1) = "End your turn."
                                game.EditObj.AnswerTextMouseOver(2) = "Continue your turn."
                                DrawMod.TGame.EditObj.PopupValue = 10
                                ReturnObj.AddCommand(5, 14)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                ' EndingTurn is set before the popup's answer is known.
                                ' PopUpRefresh keeps it only for Yes, and the next handleTimer
                                ' tick then runs DoEndTurnStuff.
                                EndingTurn = True
                                ReturnObj.SetFlag(True)

                                Return ReturnObj

                            ' Enters history mode with command (3, 16), like the HIS tab, but
                            ' resets only the supply layer.
                            Case butHistoryId
                                game.EditObj.LayerSupplyOn = False
                                game.EditObj.OrderType = 26
                                ReturnObj.AddCommand(3, 16)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                            Case butPlayId
                                game.EditObj.TempCoordList = New CoordList
                                ReturnObj.AddCommand(3, 11)
                                game.EditObj.OrderType = 0
                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                        End Select

                    End If
                End If

            Next
        End If


        For t = 0 To MouseCounter
            If MouseData(t) > 0 Then
                If x > MouseRect(t).X And x < MouseRect(t).X + MouseRect(t).Width Then
                    If y > MouseRect(t).Y And y < MouseRect(t).Y + MouseRect(t).Height Then

                        Select Case MouseData(t)


                            ' Cases 1 to 8 are the panel tabs and each toggles. Clicking the open
                            ' tab sets SetViewMode2 to 0 and blocks the click below; another tab
                            ' opens its view with command (2, 69 + n), so STATS (2) sends (2, 71).
                            ' dostuff runs before returning so the tab row shows the new state.
                            Case Is = 1
                                If game.EditObj.SetViewMode2 = 1 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 1
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 70)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If


                            Case Is = 2
                                If game.EditObj.SetViewMode2 = 2 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 2
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 71)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If
                            Case Is = 3
                                If game.EditObj.SetViewMode2 = 3 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 3
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 72)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If
                            Case Is = 4
                                If game.EditObj.SetViewMode2 = 4 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 4
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 73)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If

                            Case Is = 5
                                If game.EditObj.SetViewMode2 = 5 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 5
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 74)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If
                            Case Is = 6
                                If game.EditObj.SetViewMode2 = 6 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 6
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 75)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                End If
                            Case Is = 7
                                If game.EditObj.SetViewMode2 = 7 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 7
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 76)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If

                            Case Is = 8
                                If game.EditObj.SetViewMode2 = 8 Then
                                    game.EditObj.SetViewMode2 = 0
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.SetFlag(True)
                                    ReturnObj.NoMouseClickBelow = True
                                    Return ReturnObj
                                Else
                                    game.EditObj.SetViewMode2 = 8
                                    dostuff()
                                    ReturnObj.AddCommand(1, 9)
                                    ReturnObj.AddCommand(7, 12)
                                    ReturnObj.AddCommand(2, 77)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If

                            ' Views 9 and 11 to 13 only open, never toggle, and 11 to 13 share
                            ' command (2, 113).
                            Case Is = 9
                                game.EditObj.SetViewMode2 = 9
                                dostuff()
                                ReturnObj.AddCommand(1, 9)
                                ReturnObj.AddCommand(7, 12)
                                ReturnObj.AddCommand(2, 110)
                                ReturnObj.SetFlag(True)

                                Return ReturnObj


                            Case Is = 11
                                game.EditObj.SetViewMode2 = 11
                                dostuff()
                                ReturnObj.AddCommand(1, 9)
                                ReturnObj.AddCommand(7, 12)
                                ReturnObj.AddCommand(2, 113)
                                ReturnObj.SetFlag(True)

                                Return ReturnObj

                            Case Is = 12
                                game.EditObj.SetViewMode2 = 12
                                dostuff()
                                ReturnObj.AddCommand(1, 9)
                                ReturnObj.AddCommand(7, 12)
                                ReturnObj.AddCommand(2, 113)
                                ReturnObj.SetFlag(True)

                                Return ReturnObj
                            Case Is = 13
                                game.EditObj.SetViewMode2 = 13
                                dostuff()
                                ReturnObj.AddCommand(1, 9)
                                ReturnObj.AddCommand(7, 12)
                                ReturnObj.AddCommand(2, 113)
                                ReturnObj.SetFlag(True)

                                Return ReturnObj

                            ' 2001 leaves history mode: the temporary coordinate list is reset,
                            ' OrderType goes to 0 and command (3, 11) is returned.
                            Case Is = 2001
                                game.EditObj.TempCoordList = New CoordList
                                game.EditObj.OrderType = 0
                                ReturnObj.AddCommand(3, 11)
                                game.EditObj.OrderType = 0
                                ReturnObj.SetFlag(True)
                                Return ReturnObj


                            ' 2002 enters history mode after clearing the supply layer, unit order
                            ' mode, last supply x and map popup mode.
                            Case Is = 2002
                                game.EditObj.LayerSupplyOn = False
                                game.EditObj.udsUnitOrderMode = 0
                                game.EditObj.dc4_last_supply_x = -1
                                game.EditObj.MapPopupMode = False
                                game.EditObj.OrderType = 26
                                ReturnObj.AddCommand(3, 16)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj


                        End Select
                    End If
                End If
            End If
        Next

        ' Any other click above y 32 closes an open panel and is always kept from the windows
        ' below, even with no panel open.
        If y < 32 Then
            If game.EditObj.SetViewMode2 > 0 Then
                game.EditObj.SetViewMode2 = 0
                dostuff()
                ReturnObj.AddCommand(1, 9)
                ReturnObj.AddCommand(7, 12)
                ReturnObj.SetFlag(True)
            End If
            ReturnObj.NoMouseClickBelow = True
            Return ReturnObj
        End If

        ' Between y 32 and 63 only the central scope area, within 158 pixels of the middle, blocks
        ' clicks; at width 1920 that is x 802 to 1118. Other clicks pass through unflagged.
        If y < 64 Then
            If x > w / 2 - 158 And x < w / 2 + 158 Then
                ReturnObj.NoMouseClickBelow = True
            End If
        End If

        ReturnObj.SetFlag(False)
        Return ReturnObj

    End Function


    ''' <summary>
    ''' Keys become synthetic clicks on the regions that the last dostuff recorded, so keyboard and
    ''' mouse share HandleMouseClick's logic. H clicks the HIS region when one with data 2002
    ''' exists.
    ''' </summary>
    Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass

        Dim ReturnObj As New WindowReturnClass

        If nr = Keys.H Then
            For t = 0 To MouseCounter
                If MouseData(t) = 2002 Then
                    ReturnObj = HandleMouseClick(MouseRect(t).X + 1, MouseRect(t).Y + 1, 1)
                    ReturnObj.SetFlag(True)
                    Return ReturnObj
                End If
            Next
        End If

        ' Escape on the plain map (no unit order mode, supply layer or open panel, outside history
        ' mode) clicks the PREFS tab.
        If nr = Keys.Escape And game.EditObj.udsUnitOrderMode < 1 And game.EditObj.LayerSupplyOn = False And game.EditObj.SetViewMode2 = 0 Then
            If game.EditObj.OrderType <> 26 Then
                ReturnObj = HandleMouseClick(MouseRect(tab1).X + 10, MouseRect(tab1).Y + 1, 1)
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        End If
        ' F1 to F8 click their tab at X + 10 and just below its top (F2 at Y + 20) when the tab
        ' index is valid. Otherwise they close any open panel. Since a tab's index is -1 exactly
        ' while its own panel is open, pressing its key again closes it.
        If nr = Keys.F1 And tab1 > -1 Then

            ReturnObj = HandleMouseClick(MouseRect(tab1).X + 10, MouseRect(tab1).Y + 1, 1)
            ReturnObj.SetFlag(True)

        ElseIf nr = Keys.F1 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F2 And tab2 > -1 Then
            ReturnObj = HandleMouseClick(MouseRect(tab2).X + 10, MouseRect(tab2).Y + 20, 1)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F2 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F3 And tab3 > -1 Then
            ReturnObj = HandleMouseClick(MouseRect(tab3).X + 10, MouseRect(tab3).Y + 1, 1)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F3 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F4 And tab4 > -1 Then
            ReturnObj = HandleMouseClick(MouseRect(tab4).X + 10, MouseRect(tab4).Y + 1, 1)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F4 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F5 And tab5 > -1 Then
            ReturnObj = HandleMouseClick(MouseRect(tab5).X + 10, MouseRect(tab5).Y + 1, 1)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F5 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F6 And tab6 > -1 Then
            ReturnObj = HandleMouseClick(MouseRect(tab6).X + 10, MouseRect(tab6).Y + 1, 1)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F6 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F7 And tab7 > -1 Then

            ReturnObj = HandleMouseClick(MouseRect(tab7).X + 10, MouseRect(tab7).Y + 1, 1)
            ReturnObj.SetFlag(True)

        ElseIf nr = Keys.F7 And game.EditObj.SetViewMode2 > 0 Then

            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.F8 And tab8 > -1 Then

            ReturnObj = HandleMouseClick(MouseRect(tab8).X + 10, MouseRect(tab8).Y + 1, 1)
            ReturnObj.SetFlag(True)

        ElseIf nr = Keys.F8 And game.EditObj.SetViewMode2 > 0 Then

            game.EditObj.SetViewMode2 = 0
            dostuff()
            ReturnObj.AddCommand(1, 9)
            ReturnObj.AddCommand(7, 12)
            ReturnObj.SetFlag(True)
        ElseIf nr = Keys.Escape And game.EditObj.SetViewMode2 > 0 Then
            If game.EditObj.OrderType <> 26 Then
                game.EditObj.SetViewMode2 = 0
                dostuff()
                ReturnObj.AddCommand(1, 9)
                ReturnObj.AddCommand(7, 12)
                ReturnObj.SetFlag(True)
            End If
        End If


        Return ReturnObj
    End Function
End Class
