''' <summary>
''' Turns mouse, keyboard and timer input on the map into changes of selection, orders and editor
''' data, and answers each event with a WindowReturnClass whose flag and commands tell the caller
''' what to redraw. In the left/right click mode, UdsClickUnit builds an order preview on a left
''' click and HandleMouseClick carries it out on a right click, while CheckMovePath draws the hover
''' path. Shared state lives in game.EditObj: TempCoordList names the hexes the next paint redraws,
''' and TempValue, TempLos and TempAttack hold per-hex reach and targets. Battles are armed by
''' PopUpRefresh or the intercept code and resolved by handleTimer.
''' </summary>
Public Class MapWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Handle returned by AddSubPart for the map part. SubpartNr(MapId) turns it into the index
    ''' used with SubPartList, and the mouse handlers compare SubPartID(t) against it to recognise a
    ''' hit on the map. Some paths index SubPartList(0) directly instead of going through SubpartNr.
    ''' </summary>
    Dim MapId As Integer
    ''' <summary>
    ''' Pixels taken off the screen width (minwidth) and height (minheight) when the window and its
    ''' map part are sized, kept from the constructor arguments.
    ''' </summary>
    Dim minheight, minwidth As Integer
    ''' <summary>
    ''' Gate for handleTimer at Zoom 1. The first tick raises it from 0 to 1 and returns at once.
    ''' The next tick raises it to 2, which resets it to 0 and lets that tick do its work. At other
    ''' zoom levels it is left alone, so a return to Zoom 1 with a stored 1 lets the first tick run.
    ''' </summary>
    Dim ZoomTimer As Integer
    Dim LastZoom As Single
    ''' <summary>
    ''' Set to Date.Now whenever HandleMouseClick handles a click and whenever UdsClickUnit builds a
    ''' preview.
    ''' </summary>
    Dim lastclickleft As Date

    ''' <summary>
    ''' Builds the window at screen size minus the two margins and adds the map part at the same
    ''' size. When the window opens in click-order mode with a hex selected, it rebuilds the order
    ''' preview before the first paint. The order matters. The map part has to exist before
    ''' UdsClickUnit and Paint reach it through SubpartNr(MapId). The hover-path fields are reset
    ''' only after the preview, because the preview's own CheckMovePath call may set them, and the
    ''' first mouse move must start a fresh path.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, Optional ByVal tZoomLevel As Integer = -2)
        ' The window covers the screen less minwidth in width and minheight in height. A 1920x1080
        ' screen with the defaults (minwidth 200, minheight 0) gives a 1720x1080 map.
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0)

        minheight = tminheight
        minwidth = tminwidth

        ' The map part sits at offset 0,0 with the window's full width and height. A window pixel
        ' minus SubPartX and SubPartY is therefore a map-part pixel, which is what ClickMap
        ' receives in the mouse handlers. tZoomLevel, -2 unless given, goes only to MapPartClass.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel, False), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight)

        ' The order preview for the selected hex is rebuilt when the window opens in click-order
        ' mode (Product 6 or later, RuleVar(701) > 0). This is skipped for OrderType 26 and while
        ' the AI moves.
        If (game.Data.Product >= 6 And game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode And game.EditObj.udsUnitOrderMode > 0 And game.EditObj.OrderType <> 26 And game.EditObj.AIMoving = False) Then
            ' SelectX -1 means no hex is selected. Then no preview is built, and the window opens
            ' with the plain paint below.
            If (game.SelectX > -1) Then
                ' The overlays are brought up to date first. DrawLayersAndSuch can reset TempValue
                ' to 9999 in several of its branches, and the preview built next leaves the unit's
                ' reach in TempValue for the hover text and right clicks. Run the other way round,
                ' the reset could wipe that reach.
                DrawLayersAndSuch()
                ' The selected hex is passed as the hex to repaint, and outOfWindowCall False lets
                ' UdsClickUnit paint and add its commands itself. Its returned WindowReturnClass
                ' is discarded, because a constructor has nothing to return it to.
                UdsClickUnit(game.SelectX, game.SelectY, 0, False)
            End If
        End If
        ' The preview's repaint list is replaced by an empty CoordList, so the full Paint below
        ' does not inherit the hexes UdsClickUnit listed.
        game.EditObj.TempCoordList = New CoordList
        ' No hover path is drawn yet, so CheckMovePath will not try to erase an old one.
        game.EditObj.mouseOverActive = False


        ' The whole map part is painted once, found through SubpartNr(MapId), after all preview
        ' state is in place.
        SubPartList(SubpartNr(MapId)).Paint()

        mapframe = True

        ' -1 never matches a real hex or unit, so the first hover always builds a path.
        lastMouseOverX = -1
        lastUnitSelected = -1

        game.HandyFunctionsObj.RedimTempValue2(0)
    End Sub

    ''' <summary>
    ''' Left empty. Hover text comes from HandleMouseMove through CurrentDescript.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
    End Sub

    ''' <summary>
    ''' Called on every timer tick. Each call does at most one thing. It either consumes a queued
    ''' edge scroll through HandleKeyPress, or it advances or resolves a pending battle that was
    ''' armed elsewhere by setting BattleTimerActive, BattleTimer and the target fields. Early
    ''' returns hand back a new WindowReturnClass without calling SetFlag. A battle step always sets
    ''' the flag, and a scroll passes on whatever HandleKeyPress returned.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim r As New WindowReturnClass

        ' At Zoom 1 every other tick is skipped. ZoomTimer alternates 1, 0, so edge scrolling and
        ' battle animation run at half the tick rate.
        If (game.EditObj.Zoom = 1) Then
            ZoomTimer += 1
            If (ZoomTimer = 1) Then
                Return r
            Else
                ZoomTimer = 0
            End If

        End If


        ' Nothing happens while the form is minimised, unless a battle is pending, so a scheduled
        ' combat still resolves.
        If (game.FormRef.WindowState = FormWindowState.Minimized And game.EditObj.BattleTimerActive = False) Then
            Return r
        End If

        ' Edge scrolling is queued in ScrollDir (1 up, 2 right, 3 down, 4 left) and used here one
        ' step per tick through HandleKeyPress. It waits while a battle is pending.
        If (game.EditObj.ScrollDir = 1 And game.EditObj.BattleTimerActive = False) Then
            ' ScrollDir is cleared before the scroll runs, so one queued direction gives exactly
            ' one step and the next step needs a new request.
            game.EditObj.ScrollDir = 0
            ' fromTimer True lets the step through even while a HistoryOrderWindowClass window
            ' blocks keyboard scrolling. Whatever HandleKeyPress returns, redraw commands
            ' included, becomes this tick's result.
            r = HandleKeyPress(Keys.Up, True)
            Return r
        ElseIf (game.EditObj.ScrollDir = 2 And game.EditObj.BattleTimerActive = False) Then
            game.EditObj.ScrollDir = 0
            r = HandleKeyPress(Keys.Right, True)
            Return r
        ElseIf (game.EditObj.ScrollDir = 3 And game.EditObj.BattleTimerActive = False) Then
            game.EditObj.ScrollDir = 0
            r = HandleKeyPress(Keys.Down, True)
            Return r
        ElseIf (game.EditObj.ScrollDir = 4 And game.EditObj.BattleTimerActive = False) Then
            game.EditObj.ScrollDir = 0
            r = HandleKeyPress(Keys.Left, True)
            Return r
        Else
            ' Battles are not driven while the AI thread runs.
            If (Not game.AIThreadRunning) Then
                ' TargetX = -1 cancels a pending battle and resets the animation.
                If (game.EditObj.BattleTimerActive = True And game.EditObj.TargetX = -1) Then
                    game.EditObj.BattleTimerActive = False
                    game.EditObj.BattleAnimNr = 0


                End If
                If (game.EditObj.BattleTimerActive = True) Then
                    If (game.EditObj.BattleAnimNr = 0) Then
                        ' The blow sound plays at half Volume2, and the volume is set back right
                        ' after. It plays on the tick where BattleAnimNr is still 0, which is the
                        ' first tick after the timer starts.
                        Dim temp As Integer = game.EditObj.Volume2
                        game.EditObj.Volume2 = game.EditObj.Volume2 / 2
                        If (game.EditObj.SoundOn = True) Then
                            PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj)
                        End If
                        game.EditObj.Volume2 = temp
                    End If
                    ' Once BattleTimer has passed, the combat runs. Until then the animation frame
                    ' advances.
                    If (DateTime.Compare(Date.Now, game.EditObj.BattleTimer) > 0) Then
                        ' Timer and frame are reset before the combat starts, so the next tick
                        ' cannot start the same battle a second time, whatever Init returns.
                        game.EditObj.BattleTimerActive = False
                        game.EditObj.BattleAnimNr = 0
                        ' A fresh CombatClass is made for every battle. Its breakContactFire
                        ' copies battleTimerBreakCloseContact. The intercept code in
                        ' HandleMouseClick takes that value from the movement result, and
                        ' PopUpRefresh sets it False for attacks and fire.
                        game.TempCombat = New CombatClass(game)
                        If (game.EditObj.battleTimerBreakCloseContact = True) Then
                            game.TempCombat.breakContactFire = True
                        End If
                        ' The battle hex comes from TargetX, TargetY and TargetMap, which have to
                        ' be set before the timer is armed. The intercept code and the right-click
                        ' fire code in HandleMouseClick both set them.
                        Dim target As Coordinate
                        target.x = game.EditObj.TargetX
                        target.y = game.EditObj.TargetY
                        target.map = game.EditObj.TargetMap
                        Dim battleres As OrderResult
                        ' Intercept fire passes 99 to CombatClass.Init as the order type instead
                        ' of the current OrderType.
                        If (game.EditObj.battleTimerInterceptFire = True) Then

                            ' TempUnitList is the unit list prepared when the battle was armed.
                            ' For an intercept it is the result of GetInterceptFireUnits. Both
                            ' Init calls pass 1 as the second argument.
                            battleres = game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 99)
                        Else
                            ' Other battles pass the OrderType that made PopUpRefresh arm the
                            ' timer, which is 2 for an attack or 11 for fire.
                            battleres = game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                        End If


                        ' RuleVar(839) = 1 shows the result in popup 7 and comes back through
                        ' PopUpRefresh. Otherwise command (3, 5) is returned. A failed Init only
                        ' asks for a redraw.
                        If (battleres.OK = True) Then
                            If (game.Data.RuleVar(839) = 1) Then
                                game.EditObj.PopupValue = 7
                                ' PopupValue selects popup 7 and command (5, 14) asks for it, the
                                ' same pattern every popup in this class follows. MyDelegate names
                                ' PopUpRefresh as the routine to run once the popup is done.
                                r.AddCommand(5, 14)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                r.SetFlag(True)
                                ' The method returns right after asking for the popup, with the
                                ' flag set and no redraw command added.
                                Return r
                            Else
                                r.AddCommand(3, 5)
                                r.SetFlag(True)
                                Return r
                            End If
                        Else
                            r.SetFlag(True)
                            Return r
                        End If
                    Else
                        ' Frames advance by 2 per tick and stop at 32. From frame 0 that is 16
                        ' ticks to the last frame. Quick intercept combat starts at frame 10.
                        game.EditObj.BattleAnimNr += 2

                        If (game.EditObj.quickInterceptCombat = True And game.EditObj.BattleAnimNr < 10) Then
                            game.EditObj.BattleAnimNr = 10
                        End If

                        ' Example: an intercept armed at frame 10 shows 12, 14 and so on and
                        ' reaches 32 on its eleventh tick. Any later tick before BattleTimer
                        ' passes leaves it at 32.
                        If (game.EditObj.BattleAnimNr > 32) Then
                            game.EditObj.BattleAnimNr = 32
                        End If
                        ' Only the target hex is repainted for each frame.
                        SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255, Nothing)
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.TempCoordList.active = True
                        PaintCurrentBitmap(MapId)
                        r.SetFlag(True)
                        If (game.Data.RuleVar(839) = 0) Then
                            r.AddCommand(4, 66)
                        Else
                            r.AddCommand(4, 67)
                            r.AddCommand(4, 68)
                            r.AddCommand(4, 9)
                        End If

                        Return r
                    End If
                End If
            End If
        End If

        ' Reached when no scroll was queued and no battle step ran, for example while the AI
        ' thread runs or when nothing is pending. The flag is cleared.
        r.SetFlag(False)
        Return r
    End Function

    ''' <summary>
    ''' The hovered hex and selected unit for which CheckMovePath last drew a path. A repeat with
    ''' the same values is skipped.
    ''' </summary>
    Dim lastMouseOverX, lastMouseOverY As Integer
    Dim lastUnitSelected As Integer
    ''' <summary>
    ''' lastSelectActive is True while intercept hexes merged by DoRefresh wait to be used up by the
    ''' next move preview.
    ''' </summary>
    Dim lastSelectX, lastSelectY As Integer
    Dim lastSelectActive As Boolean


    ''' <summary>
    ''' Scroll keys move the map corner, and Delete writes the graphics logs. In the editor, other
    ''' keys edit the selected hex or unit. fromTimer marks edge scrolling from handleTimer.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        ' These scratch variables change meaning along the method. t2 is the new historical index
        ' in the Insert branch and later the column count to the map edge. t3 is a loop counter
        ' there and later the row count. tempy holds a parsed number before it is set to 0 for the
        ' row formula.
        Dim tempx, tempy, t2, t3, x1 As Integer
        Dim tempint As Boolean
        Dim tstr As String
        Dim r As New WindowReturnClass
        Dim x As Integer
        Dim y As Integer
        ' No key input while a battle is pending, because the battle resolves from handleTimer.
        If (game.EditObj.BattleTimerActive = True) Then
            Return r
        End If
        tempint = False
        ' The starting corner is kept for two reasons: the clamp steps below can put the corner
        ' back, and the final test can tell whether anything moved at all.
        Dim oldCornerX As Integer = game.CornerX
        Dim oldCornerY As Integer = game.CornerY
        ' Delete shows GUI and bitmap-store memory, then writes two logs into logs/ under AppPath,
        ' named after the scenario. System bitmaps of size 1x1 go to the missing list, and all
        ' non-system bitmaps to the present list. CreateText overwrites earlier files.
        If (nr = Keys.Delete) Then
            Dim APsize As Integer = game.FormRef.GetMemorySize()
            Dim BitSize As Integer = BitmapStore.GetMemorySize()
            ' The MB figure divides KB by 1000 and rounds, so 1,500 + 2,700 KB shows as 4 MB.
            MsgBox("Memory Used Right Now by GUI (" & Str(APsize) & "KB) + Bitmapstore (" & Str(BitSize) & "KB) =" & Str(CInt((APsize + BitSize) / 1000)) & "MB. (Will write log files after you press OK)", MsgBoxStyle.OkOnly, "Decisive Campaigns : East")
            Dim file As System.IO.StreamWriter
            ' File.CreateText creates or overwrites the file but not its folder, so the logs
            ' folder under AppPath has to exist. The scenario name becomes part of the file name.
            file = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_missingsystemgraphics.txt")
            For tempx = 0 To BitmapStore.Counter
                ' tmpIsSystem is tested first with AndAlso, so width and height are read only for
                ' system bitmaps. The two size tests are joined with And, so both are evaluated.
                If (BitmapStore.tmpIsSystem(tempx) = True AndAlso BitmapStore.GetWidth(tempx) = 1 And BitmapStore.Getheight(tempx) = 1) Then
                    ' Each name is written after a line break, so the file starts with an empty
                    ' line and then holds one name per line.
                    file.Write(vbCrLf)
                    file.Write(BitmapStore.tmpFileName(tempx))
                End If
            Next
            ' The first log is closed before the same StreamWriter variable is pointed at the
            ' second file.
            file.Close()


            file = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_presentscenariographics.txt")
            For tempx = 0 To BitmapStore.Counter
                If (BitmapStore.tmpIsSystem(tempx) = False) Then
                    file.Write(vbCrLf)
                    file.Write(BitmapStore.tmpFileName(tempx))
                End If
            Next
            file.Close()

        End If
        ' Scroll keys are ignored while a HistoryOrderWindowClass window is open. Edge scrolling
        ' from handleTimer (fromTimer True) still moves the map.
        If ((formref.Screeny.WindowPresent(GetType(HistoryOrderWindowClass)) = False) Or (fromTimer = True)) Then
            If (nr = Keys.Right) Then
                ' Right has no bound here. A step past the right edge is taken back further down,
                ' once the number of visible columns and the number of columns left to the edge
                ' are known.
                game.CornerX += 1
                tempint = True
            End If
            ' Scrolling left past column 0 is allowed only on a looping map during play
            ' (RuleVar(329) = 0 and Round > 0). In the editor (Round 0), or with RuleVar(329) = 1,
            ' the corner is clamped back to 0.
            If (nr = Keys.Left And (game.CornerX > 0 Or (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And (game.Data.RuleVar(329) = 0 Or game.Data.Round > 0)))) Then
                game.CornerX -= 1
                If (0 > game.CornerX And (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0))) Then
                    game.CornerX = 0
                End If
                tempint = True
            End If
            If (nr = Keys.Down) Then
                ' Down is likewise unbounded at this point. It is checked later against t3, the
                ' rows left to the bottom edge.
                game.CornerY += 1
                tempint = True
            End If
            ' The upper limit for CornerY is -3, not 0. A step from -2 lands on -3 and further Up
            ' presses do nothing.
            If (nr = Keys.Up And game.CornerY > -3) Then
                game.CornerY -= 1

                If (game.CornerY < -2) Then
                    game.CornerY = -3
                End If

                tempint = True
            End If

        End If

        ' Editor-only keys (Round 0) act on the selected hex. Home and PageUp open Form3 in two
        ' different modes for SelectX, SelectY.
        If (game.Data.Round = 0 And game.SelectX > -1) Then
            If (nr = Keys.Home) Then
                Dim f As New Form3(formref)
                f.Initialize(game.Data, 47, game.SelectX, game.SelectY, DrawMod.TGame)
                ' Each editor key opens its dialog and returns at once, so none of the scroll
                ' handling below runs for it.
                r.SetFlag(True)
                Return r
            ElseIf (nr = Keys.PageUp) Then
                Dim f As New Form3(formref)
                f.Initialize(game.Data, 87, game.SelectX, game.SelectY, DrawMod.TGame)
                r.SetFlag(True)
                Return r
            End If
        End If

        ' Editor-only unit keys: 7 opens the unit in Form3. Keys 0, 9 and 8 need the unit to have
        ' a historical unit. Insert creates one when it has none, and Backspace detaches it.
        If (game.Data.Round = 0 And game.EditObj.UnitSelected > -1) Then
            If (nr = Keys.D7) Then
                Dim f As New Form3(formref)
                f.Initialize(game.Data, 37, game.EditObj.UnitSelected)
                r.SetFlag(True)
                Return r
            ElseIf (nr = Keys.D0 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1) Then
                Dim f2 As New Form3(formref)
                f2.Initialize(game.Data, 36, game.Data.UnitObj(game.EditObj.UnitSelected).Historical)
                r.SetFlag(True)
                Return r
            ElseIf (nr = Keys.D9 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1) Then
                ' InputBox gives an empty string when cancelled, and that string is stored as it
                ' is, so Cancel clears the short name.
                tstr = InputBox("Give Shortname for this historical unit")
                game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).CounterString = tstr
                ' The whole map is repainted so every counter tied to this historical unit shows
                ' the new text.
                SubPartList(SubpartNr(MapId)).Paint()
                r.SetFlag(True)
                Return r
            ElseIf (nr = Keys.D8 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1) Then
                tstr = InputBox("Give NATO counter # for this historical unit. (see systemgraphics/nato directory for numbers and pictures)")
                ' Val turns a cancelled, empty answer into 0, which is stored as the counter
                ' number.
                game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Counter = Val(tstr)
                SubPartList(SubpartNr(MapId)).Paint()
                r.SetFlag(True)
                Return r
            ElseIf (nr = Keys.Insert And game.Data.UnitObj(game.EditObj.UnitSelected).Historical = -1) Then
                ' tempx keeps the selected unit's index for the rest of the Insert branch.
                tempx = game.EditObj.UnitSelected

                ' Before the historical unit is made, the unit takes the regime of the hex it
                ' stands on, if that hex has one. TempRegime below then copies the hex owner.
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(tempx).X, game.Data.UnitObj(tempx).Y).Regime > -1 Then
                    game.Data.UnitObj(tempx).Regime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(tempx).X, game.Data.UnitObj(tempx).Y).Regime
                End If


                If (game.Data.UnitObj(tempx).IsHQ = True) Then
                    ' AddHistoricalUnit grows the list, and the new entry is then used at index
                    ' HistoricalUnitCounter. EditorPlaceLocation relies on the same append pattern
                    ' with AddLoc and LocCounter.
                    game.Data.AddHistoricalUnit()
                    t2 = game.Data.HistoricalUnitCounter
                    game.Data.HistoricalUnitObj(t2).Name = game.Data.UnitObj(tempx).Name
                    ' An HQ's historical type is 5 plus HowmanyHQsBelow, so an HQ with two HQs
                    ' under it gets type 7.
                    game.Data.HistoricalUnitObj(t2).Type = 5 + game.HandyFunctionsObj.HowmanyHQsBelow(tempx)
                    ' An HQ gets Counter -1 and no prompt. Only the non-HQ branch below asks for a
                    ' number.
                    game.Data.HistoricalUnitObj(t2).Counter = -1
                    game.Data.HistoricalUnitObj(t2).TempRegime = game.Data.UnitObj(tempx).Regime
                    ' The counter text is the first word of the name, at most 6 characters. '12th
                    ' Army' gives '12th', 'Reserve Group' gives 'Reserv', and a one-word name is
                    ' cut to 6.
                    If (InStr(game.Data.UnitObj(tempx).Name, " ") > 0) Then
                        game.Data.HistoricalUnitObj(t2).CounterString = Left(game.Data.UnitObj(tempx).Name, Math.Min(6, InStr(game.Data.UnitObj(tempx).Name, " ") - 1))
                    Else
                        game.Data.HistoricalUnitObj(t2).CounterString = Left(game.Data.UnitObj(tempx).Name, 6)
                    End If
                    ' The unit is linked to the new entry only after all of the entry's fields are
                    ' filled.
                    game.Data.UnitObj(tempx).Historical = t2
                Else
                    game.Data.AddHistoricalUnit()
                    t2 = game.Data.HistoricalUnitCounter
                    game.Data.HistoricalUnitObj(t2).TempRegime = game.Data.UnitObj(tempx).Regime
                    game.Data.HistoricalUnitObj(t2).Name = game.Data.UnitObj(tempx).Name
                    ' Every non-HQ unit gets type 1, whatever its size.
                    game.Data.HistoricalUnitObj(t2).Type = 1
                    ' Non-HQ units ask for a NATO counter number and a short name. Val turns a
                    ' non-numeric or empty answer into 0.
                    game.Data.HistoricalUnitObj(t2).Counter = Val(InputBox("NATO counter #"))
                    game.Data.HistoricalUnitObj(t2).CounterString = InputBox("Shortname")
                    ' The typed short name is replaced by the first positive number found in the
                    ' name. Val reads each suffix, so 'Rifle 45th' gives 45 at the sixth
                    ' character. A name with no number keeps the typed text.
                    For t3 = 1 To game.Data.UnitObj(tempx).Name.Length
                        tempy = Val(Mid(game.Data.UnitObj(tempx).Name, t3))
                        If (tempy > 0) Then
                            game.Data.HistoricalUnitObj(t2).CounterString = Trim(Str(tempy))
                            Exit For
                        End If
                    Next
                    game.Data.UnitObj(tempx).Historical = t2
                End If

            End If

            ' Detach rule: count the real units (PreDef = -1) on this historical unit. If this is
            ' the only one, the user is asked whether to remove the historical unit instead, and
            ' answering No leaves the link in place.
            If (nr = Keys.Back And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1) Then

                ' x1 counts the real units on this historical unit, the selected one included when
                ' it is real. If the selected unit has a PreDef other than -1, it is not counted.
                ' x1 can then be 0, and the link is simply cleared without a question.
                x1 = 0
                For tempx = 0 To game.Data.UnitCounter
                    If (game.Data.UnitObj(tempx).PreDef = -1 AndAlso game.Data.UnitObj(tempx).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical) Then
                        x1 += 1
                    End If
                Next
                If (x1 = 1) Then
                    If (MsgBox("This is last unit attached to this historical unit. Delete Historical Unit? ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                        game.Data.RemoveHistoricalUnit(game.Data.UnitObj(game.EditObj.UnitSelected).Historical)
                    End If
                Else
                    game.Data.UnitObj(game.EditObj.UnitSelected).Historical = -1
                End If
                ' The repaint and the flagged return follow in every case, including after the
                ' user answers No.
                SubPartList(SubpartNr(MapId)).Paint()
                r.SetFlag(True)
                Return r

            End If

        End If

        ' tempy is 0 and is subtracted from the bitmap height below, so the full height counts
        ' toward the rows.
        tempy = 0
        ' These are the visible columns and rows for the current zoom. A cell is 30 by 24 pixels
        ' times (Zoom + 2). A 1200x720 bitmap at Zoom 0 gives 1200 / 60 = 20 columns and 720 / 48
        ' = 15 rows.
        x = Int(OwnBitmap.Width / (30 * (game.EditObj.Zoom + 2)))
        y = Int((OwnBitmap.Height - tempy) / (24 * (game.EditObj.Zoom + 2)))
        ' At Zoom 1 the row height uses Zoom + 3 (96 pixels), so 720 pixels give 7 rows instead of
        ' the 10 from Zoom + 2.
        If (game.EditObj.Zoom = 1) Then
            y = Int((OwnBitmap.Height - tempy) / (24 * (game.EditObj.Zoom + 3)))
        End If
        ' t2 and t3 are the columns and rows from the corner to the map edge, plus a margin of 5
        ' columns and 3 rows. Product 6 adds 2 more to each. With MapWidth 99 and CornerX 80, t2 =
        ' 24.
        t2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 5
        If (game.Data.RuleVar(839) = 1) Then
            ' RuleVar(839) = 1 adds two more rows of margin, so down scrolling can go two rows
            ' further.
            t3 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 2 - game.CornerY + 3
        Else
            ' Example: MapHeight 79 with CornerY at its upper limit of -3 gives t3 = 79 + 3 + 3 =
            ' 85 rows of room.
            t3 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 3
        End If

        If (game.Data.Product = 6) Then
            ' In Product 6 the margins become 7 columns and 5 rows, or 7 rows when RuleVar(839) =
            ' 1 has already added its two.
            t2 += 2
            t3 += 2
        End If
        ' Zoom 1 counts 3 fewer columns and Zoom -1 counts 3 more. This moves the point where
        ' right scrolling stops by three columns either way.
        If (game.EditObj.Zoom = 1) Then
            x = x - 3
            y = y
        End If
        If (game.EditObj.Zoom = -1) Then
            x = x + 3
            y = y
        End If
        ' A right scroll is taken back when more columns would be visible than remain to the map
        ' edge plus margin. This does not apply on a wrapping map during play. Example: MapWidth
        ' 99 with 20 visible columns. At CornerX 84, t2 = 20 and the scroll is kept. At 85, t2 =
        ' 19 < 20, so CornerX returns to 84.
        If (game.CornerX > oldCornerX And x > t2 And (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0))) Then
            ' tempint stays True here. The unchanged-corner test further down clears it when this
            ' clamp undid the only movement.
            tempint = True
            game.CornerX = oldCornerX
        End If
        ' On a wrapping map during play, CornerX is kept in 0..MapWidth. With MapWidth 99, a
        ' corner of -1 becomes 99 and a corner of 100 becomes 0.
        If (game.Data.RuleVar(329) = 0 And game.Data.Round > 0) Then
            If (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And game.CornerX < 0) Then
                game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + game.CornerX + 1
            End If
            If (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth) Then
                game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
            End If
        End If
        ' Down scrolling is limited the same way, comparing the row count y against t3. There is
        ' no vertical wrap.
        If (game.CornerY > oldCornerY And y > t3) Then
            tempint = True
            game.CornerY = oldCornerY
        End If
        ' If clamping returned the corner to where it started, nothing moved. No shift, hover
        ' update or refresh command is issued then.
        If (game.CornerX = oldCornerX And game.CornerY = oldCornerY) Then
            tempint = False
        End If

        If (tempint = True) Then
            ' The existing map image is shifted opposite to the corner's move. Right moves the
            ' corner right, so the image shifts left.
            If (nr = Keys.Right) Then
                SubPartList(SubpartNr(MapId)).ShiftLeft()
            End If
            If (nr = Keys.Left) Then
                SubPartList(SubpartNr(MapId)).ShiftRight()
            End If
            If (nr = Keys.Down) Then
                SubPartList(SubpartNr(MapId)).ShiftUp()
            End If
            If (nr = Keys.Up) Then
                SubPartList(SubpartNr(MapId)).ShiftDown()
            End If

            Dim c As Coordinate = SubPartList(tempx).ClickMap(game.FormRef.LastMouseX - SubPartX(0), game.FormRef.LastMouseY - SubPartY(0))
            ' Only a hover over a real hex updates MouseOverX and MouseOverY. The mouse has not
            ' moved, but the map moved under it, so a different hex is now under the pointer.
            If (c.onmap = True) Then
                game.EditObj.MouseOverX = c.x
                game.EditObj.MouseOverY = c.y
                ' CheckMovePath(0) redraws the hover path for that new hex at once, instead of
                ' waiting for the next mouse move.
                CheckMovePath(0)
            End If
            r.SetFlag(True)
            ' During OrderType 9 the scroll returns only the set flag, without refresh commands.
            If (game.EditObj.OrderType <> 9) Then
                If (game.Data.RuleVar(839) = 0) Then
                    r.AddCommand(4, 18)
                    r.AddCommand(4, 66)
                Else
                    r.AddCommand(4, 67)
                    ' PurelyOrderRedrawRefresh is raised just before command (4, 68), in the same
                    ' order HandleMouseMove uses after a path redraw.
                    game.EditObj.PurelyOrderRedrawRefresh = True
                    r.AddCommand(4, 68)
                    r.AddCommand(4, 9)
                End If
            End If
            Return r

        End If

        ' Reached when no scroll and no editor key acted. SetFlag is not called on this result.
        Return r
    End Function

    ''' <summary>
    ''' Repaints the map after changes made elsewhere and keeps the order state in step with them.
    ''' First, intercept hexes may be merged into the repaint list. Then the first matching branch
    ''' decides what happens. A pending battle in Product 6 and OrderType 26 only repaint and return
    ''' at once. A selected unit in click-order mode rebuilds its preview after a popup. Any
    ''' remaining case in click-order mode drops the order. The branches that do not return then
    ''' check the hover path and use up udsReturnFromPopup.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Dim refresh As Boolean = False

        ' Hexes that did intercept fire, collected when an intercept starts, are added to the
        ' repaint list while an order is active. lastSelectActive records this so the next move
        ' preview in UdsClickUnit drops the list.
        If (game.Data.RuleVar(428) > 0 AndAlso game.EditObj.OrderType > 0 AndAlso game.EditObj.BattleTimerActive = False AndAlso Not IsNothing(game.EditObj.tempDidInterceptList)) Then

            ' AddList appends the interceptor hexes to whatever the repaint list already holds, so
            ' they are painted with the next paint together with the pending hexes.
            game.EditObj.TempCoordList.AddList(game.EditObj.tempDidInterceptList)


            If (lastSelectActive = False) Then
                lastSelectActive = True
                lastSelectX = game.SelectX
                lastSelectY = game.SelectY
            End If
        End If
        ' During a pending battle in Product 6 the map is only repainted. The order state must
        ' stay unchanged until handleTimer runs the combat.
        If (game.Data.Product = 6 AndAlso game.EditObj.OrderType > 0 AndAlso game.EditObj.BattleTimerActive = True) Then
            ' This return comes before CheckMovePath and before udsReturnFromPopup is cleared.
            ' During a pending battle the hover path is therefore left alone, and a popup return
            ' waits for a later refresh.
            SubPartList(0).Paint()
            Return
        ElseIf (game.EditObj.OrderType = 26) Then
            ' OrderType 26 keeps its order. The repaint list is emptied and the map painted, again
            ' returning before the hover-path and popup-flag steps.
            game.EditObj.TempCoordList = New CoordList
            SubPartList(0).Paint()
            Return
        ElseIf (refresh = True And (game.EditObj.ShowAirRange = True Or game.EditObj.ShowLISRange = True)) Then

            If (game.EditObj.OrderType > 0) Then
                game.EditObj.TempCoordList = New CoordList
                SubPartList(0).Paint()
            End If

            If (game.Data.Turn > -1) Then
                If (game.Data.RegimeObj(game.Data.Turn).AI = False And game.EditObj.OrderType = 0) Then
                    If (DrawLayersAndSuch() = False) Then
                        SubPartList(SubpartNr(MapId)).Paint()
                    End If
                End If

            Else
                game.EditObj.TempCoordList = New CoordList
                SubPartList(0).Paint()
            End If

        ElseIf (game.Data.RuleVar(701) >= 1 And game.EditObj.UnitSelected > -1 And game.EditObj.useLeftRightClickMode = True) Then
            ' After a popup in click-order mode, the preview is rebuilt from the unit's current
            ' hex without painting in UdsClickUnit. The whole map is then painted once.
            If (game.EditObj.udsReturnFromPopup) Then
                game.EditObj.udsReturnFromPopup = False
                ' The steps run in the same order as in the constructor, overlays first and
                ' preview second. That way a TempValue reset inside DrawLayersAndSuch cannot wipe
                ' the reach the rebuilt preview leaves behind.
                DrawLayersAndSuch()
                UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, True)
                game.EditObj.TempCoordList = New CoordList
                SubPartList(0).Paint()
            Else
                ' Without a popup return, the current preview and order stay untouched and the map
                ' is repainted as it is.
                SubPartList(0).Paint()
            End If
        Else

            ' Any other refresh in click-order mode drops the current order (except 26) and clears
            ' TempValue to 9999, so old reach or target markings are not drawn.
            If (game.Data.RuleVar(701) >= 1 And game.EditObj.useLeftRightClickMode = True) Then
                If (game.EditObj.OrderType <> 26) Then
                    game.EditObj.OrderType = 0
                End If
                game.HandyFunctionsObj.RedimTempValue(9999)
            End If

            game.EditObj.TempCoordList = New CoordList
            SubPartList(0).Paint()
        End If
        ' The hover path is checked after every refresh so it matches the new order state.
        CheckMovePath(0)


        ' The popup-return flag is used up here, whichever branch ran.
        game.EditObj.udsReturnFromPopup = False

    End Sub

    ''' <summary>
    ''' Builds the order preview for the selected unit in left/right click mode, chosen by
    ''' udsUnitOrderMode: 0 none, 1 move, 48 group move, 11 artillery. Any other value only repaints
    ''' the selection. TempCoordList gets every hex to repaint: the previous preview
    ''' (TempCoordListLastMove), the selection and hex tx, ty. With outOfWindowCall True nothing is
    ''' painted and no commands are added, and the caller paints. Returns a WindowReturnClass with
    ''' its flag set.
    ''' </summary>
    Function UdsClickUnit(ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal outOfWindowCall As Boolean)
        ' resetMove is True for a selected unit of the regime whose turn it is. Modes 1 and 48
        ' build a preview only then and otherwise take their clearing branches. doArt plays the
        ' same role for mode 11.
        Dim resetMove, doAttack, doArt As Boolean
        resetMove = False
        doAttack = False
        doArt = False

        Dim r As New WindowReturnClass

        ' Group paths are kept only in group move mode.
        If (game.EditObj.udsUnitOrderMode <> 48) Then
            game.EditObj.tempGroupMoveCounter = -1
        End If


        ' Orders are previewed only for units of the regime whose turn it is.
        If (game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
            resetMove = True
            If (game.Data.UnitObj(game.EditObj.UnitSelected).DidAttack = False AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Type < 8) Then
                doAttack = True
            End If
            ' Artillery mode needs GetLowestAp of at least 10 and an artillery range of at least
            ' 1.
            If (game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) >= 10 AndAlso game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected) >= 1) Then
                doArt = True
            End If
        End If

        lastclickleft = Date.Now


        ' With the artillery overlay on and no order active, OldUnit -1 makes DrawLayersAndSuch
        ' treat any selected unit as newly selected, so the overlay is recomputed for it.
        If (game.EditObj.udsUnitOrderMode > 0 And game.EditObj.OrderType = 0 And game.EditObj.ShowArtRange = True) Then
            game.EditObj.OldUnit = -1
            DrawLayersAndSuch()
        End If
        If (game.EditObj.udsUnitOrderMode = 0) Then
            If (game.EditObj.ShowArtRange = True) Then
                game.EditObj.OldUnit = -1
                DrawLayersAndSuch()
            End If
            ' Mode 0 keeps no order: OrderUnit becomes -1 here and OrderType 0 a few lines down.
            game.EditObj.OrderUnit = -1

            ' The saved list is cloned so adding the selection and the clicked hex does not change
            ' it.
            If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            Else
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            End If
            game.EditObj.OrderType = 0

            ' Every branch of this method adds the same four commands, (4, 9), (4, 67), (4, 68)
            ' and (4, 69), each behind its own outOfWindowCall test. It paints SubPartList(0)
            ' under the same test.
            If (outOfWindowCall = False) Then
                r.AddCommand(4, 9)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 67)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 68)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 69)
            End If

            If (outOfWindowCall = False) Then
                SubPartList(0).Paint()
            End If
        ElseIf (game.EditObj.udsUnitOrderMode = 1) Then
            ' OrderUnit and OrderType 1 are set before the prediction. The intercept test below
            ' requires OrderType above 0, so that part of it always passes in this branch.
            If (resetMove = True) Then

                ' templist collects the fire targets found by the LOS scan. It stays empty when
                ' RuleVar(419) is 0 or the unit has fewer than 10 AP.
                Dim templist As New CoordList
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.OrderType = 1
                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, True)

                ' Intercept hexes are merged only into a non-empty prediction. If DoRefresh had
                ' merged them (lastSelectActive), the list is used up here and cleared, so it is
                ' drawn once.
                If (game.Data.RuleVar(428) > 0 AndAlso game.EditObj.OrderType > 0 AndAlso game.EditObj.BattleTimerActive = False AndAlso Not IsNothing(game.EditObj.tempDidInterceptList)) Then

                    If (IsNothing(game.EditObj.TempCoordList) = False AndAlso game.EditObj.TempCoordList.counter > -1) Then
                        game.EditObj.TempCoordList.AddList(game.EditObj.tempDidInterceptList)
                    End If
                    If (lastSelectActive = True) Then
                        lastSelectActive = False
                        game.EditObj.tempDidInterceptList = Nothing
                    End If
                End If

                ' LOS targeting. After this block TempLos(0) is above 0 only on enemy hexes this
                ' unit can fire on. The right-click code in HandleMouseClick relies on that to
                ' open the fire popup without checking range again.
                If (game.Data.RuleVar(419) > 0) Then
                    ' The LOS and obstruct arrays are reset first. A unit with fewer than 10 AP
                    ' keeps the reset arrays, and no hex is offered to it as a target.
                    game.HandyFunctionsObj.RedimTempLosValue()
                    game.HandyFunctionsObj.RedimTempObstructValue()


                    If (game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) >= 10) Then
                        ' SetTempLos computes LOS from the unit's hex into TempLos(0), the array
                        ' the scan below reads and trims down to targets.
                        game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False)

                        ' t is the artillery range and t2 the direct range. Each one is also the
                        ' limit passed to Distance when that range is tested.
                        Dim t As Integer = game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected)
                        Dim t2 As Integer = game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected)
                        Dim t3 As Integer = game.Data.RuleVar(422)
                        ' The scan radius is 1 more than the largest of RuleVar(422), the
                        ' artillery range and the direct range. With values 2, 3 and 1 the radius
                        ' is 4, which gives a 9x9 square clipped to the edges of map 0.
                        Dim sightrange As Integer = 1 + Math.Max(t3, Math.Max(t, t2))

                        For tx2 = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - sightrange) To Math.Min(game.Data.MapObj(0).MapWidth, game.Data.UnitObj(game.EditObj.UnitSelected).X + sightrange)
                            For ty2 = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - sightrange) To Math.Min(game.Data.MapObj(0).MapHeight, game.Data.UnitObj(game.EditObj.UnitSelected).Y + sightrange)

                                ' A visible enemy in LOS is a target if it is within direct range,
                                ' or else within artillery range. Otherwise its LOS is cleared so
                                ' it is not offered as a target.
                                If (game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tx2, ty2, 0, game.Data.Turn, False, False) = True) Then
                                    If (game.EditObj.TempLos(0).Value(tx2, ty2) > 0) Then
                                        If (game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, tx2, ty2, 0, t2) <= t2) Then
                                            ' The direct range is tested first, and a hex within
                                            ' either range is added once because the ElseIf stops
                                            ' at the first match. Example: with direct range 1 and
                                            ' artillery range 3, an enemy at distance 2 fails the
                                            ' first test and is added by the second.
                                            templist.AddCoord(tx2, ty2, 0)

                                        ElseIf (game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, tx2, ty2, 0, t) <= t) Then
                                            templist.AddCoord(tx2, ty2, 0)
                                        Else
                                            game.EditObj.TempLos(0).Value(tx2, ty2) = 0

                                        End If

                                    Else
                                        ' An enemy out of LOS but within artillery range still
                                        ' counts as a target. Its LOS is set to 100 so the click
                                        ' handler treats it as fireable.
                                        If (game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, tx2, ty2, 0, t) <= t) Then
                                            templist.AddCoord(tx2, ty2, 0)
                                            game.EditObj.TempLos(0).Value(tx2, ty2) = 100

                                        Else
                                            game.EditObj.TempLos(0).Value(tx2, ty2) = 0

                                        End If
                                    End If
                                Else
                                    ' Hexes without a visible enemy lose their LOS value, so only
                                    ' targets stay marked.
                                    game.EditObj.TempLos(0).Value(tx2, ty2) = 0

                                End If
                            Next
                        Next

                    End If
                End If

                ' mouseOverActive False makes the next CheckMovePath rebuild the hover path even
                ' if the mouse has not left its hex. It also keeps CheckMovePath from adding the
                ' old path hexes to its repaint list.
                game.EditObj.mouseOverActive = False


                ' templist2 holds the move preview plus the targets. It becomes
                ' TempCoordListLastMove, so the next click can repaint and erase exactly these
                ' hexes. It is cloned before the first coordinate is removed and the clicked hex
                ' is added.
                Dim templist2 As CoordList = game.EditObj.TempCoordList.Clone
                ' Targets go into both lists: into templist2 so the next call erases them, and
                ' into the current repaint list so they are drawn now.
                If (templist.counter > -1) Then
                    templist2.AddList(templist)
                    game.EditObj.TempCoordList.AddList(templist)
                End If

                ' RemoveCoord(0) drops the prediction's first coordinate from the repaint list
                ' only. templist2 was cloned before and still has it.
                game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                ' tx, ty is the hex the caller wants repainted. HandleMouseClick passes the
                ' previous selection, so its old highlight is cleared in the same paint.
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                ' The previous preview's hexes join the repaint list, so its markings are drawn
                ' away.
                If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If


                If (outOfWindowCall = False) Then
                    SubPartList(0).Paint()
                End If
                ' The new preview replaces the saved one only after painting. The next call adds
                ' it to its own repaint list to erase it.
                game.EditObj.TempCoordListLastMove = templist2

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 9)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 67)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 68)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 69)
                End If

            Else
                ' A unit that cannot take orders was selected while an order was active (OldUnit
                ' set). The preview, reach, attack and LOS arrays are cleared, and the saved
                ' preview is forgotten after painting.
                If (game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0) Then
                    ' The repaint list is built from the saved preview plus the selection, so the
                    ' old markings are drawn away as the order ends.
                    game.EditObj.OrderUnit = -1
                    If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    Else
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    ' 9999 is the no-reach value that HandleMouseMove and the right-click move
                    ' test compare against. TempAttack is reset to False and the LOS array is
                    ' reset along with it, so no attack or fire target stays on offer after the
                    ' order ends.
                    game.HandyFunctionsObj.RedimTempValue(9999)
                    game.HandyFunctionsObj.RedimTempAttack(False)
                    game.HandyFunctionsObj.RedimTempLosValue()
                    game.EditObj.OrderType = 0

                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                    game.EditObj.TempCoordListLastMove = Nothing
                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                Else
                    ' No order was active, so only the selection and the clicked hex are
                    ' repainted.
                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)


                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                End If
            End If
        ElseIf (game.EditObj.udsUnitOrderMode = 48) Then
            ' Group move follows the move branch step for step. It uses MakeMovePredictionGroup
            ' instead and has no LOS target scan and no intercept merge.
            If (resetMove = True) Then
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.OrderType = 48
                ' tempGroupMoveCounter survives only in this mode, because the top of the method
                ' resets it to -1 for every other mode. CheckMovePath can therefore still walk the
                ' group members' paths.
                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePredictionGroup(game.EditObj.UnitSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                game.EditObj.mouseOverActive = False
                Dim templist2 As CoordList = game.EditObj.TempCoordList.Clone

                ' As in mode 1, the first coordinate leaves the repaint list but stays in the
                ' saved clone.
                game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)


                If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If


                If (outOfWindowCall = False) Then
                    SubPartList(0).Paint()
                End If
                game.EditObj.TempCoordListLastMove = templist2

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 9)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 67)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 68)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 69)
                End If
            Else
                ' The clearing branch repeats the steps of mode 1 for a unit that cannot take the
                ' group order.
                If (game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0) Then
                    game.EditObj.OrderUnit = -1
                    If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    Else
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If
                    game.EditObj.OrderType = 0
                    game.HandyFunctionsObj.RedimTempValue(9999)
                    game.HandyFunctionsObj.RedimTempAttack(False)
                    game.HandyFunctionsObj.RedimTempLosValue()


                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                    game.EditObj.TempCoordListLastMove = Nothing
                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                Else
                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                End If


            End If

        ElseIf (game.EditObj.udsUnitOrderMode = 11) Then
            ' doArt was set at the top for a unit of the moving regime with at least 10 AP and an
            ' artillery range of 1 or more.
            If (doArt = True) Then
                game.EditObj.OrderType = 11
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                ' The artillery preview lists only target hexes. TempValue is reset to 9999 below
                ' and then holds the distance of each target. The right-click fire test, TempValue
                ' below 9999, reads those values.
                game.EditObj.TempCoordList = New CoordList
                Dim tx2, ty2, t1, tx3, ty3, tempx, tempy, Distance As Integer
                ' tx2, ty2 is the unit's own hex, the centre of the target search and the origin
                ' for every Distance call.
                tx2 = game.Data.UnitObj(game.EditObj.UnitSelected).X
                ty2 = game.Data.UnitObj(game.EditObj.UnitSelected).Y
                t1 = game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected)
                ' The reset has to come before the scan, because the scan writes only target
                ' hexes. Every other hex keeps 9999 and cannot be fired on.
                game.HandyFunctionsObj.RedimTempValue(9999)
                ' Targets are searched in a 9x9 square (±4 around the unit) with wraparound, so a
                ' t1 above 4 adds no hexes.
                For tx3 = tx2 - 4 To tx2 + 4
                    For ty3 = ty2 - 4 To ty2 + 4
                        tempx = tx3
                        tempy = ty3
                        ' Coordinates wrap on both axes: with MapWidth 99, 100 becomes 0 and -2
                        ' becomes 98.
                        If (tempx > game.Data.MapObj(0).MapWidth) Then
                            tempx -= (game.Data.MapObj(0).MapWidth + 1)
                        End If
                        If (tempy > game.Data.MapObj(0).MapHeight) Then
                            tempy -= (game.Data.MapObj(0).MapHeight + 1)
                        End If
                        If (tempx < 0) Then
                            tempx = game.Data.MapObj(0).MapWidth - (Math.Abs(tempx) - 1)
                        End If
                        If (tempy < 0) Then
                            tempy = game.Data.MapObj(0).MapHeight - (Math.Abs(tempy) - 1)
                        End If

                        ' Each visible enemy hex within range stores its distance in TempValue,
                        ' and the y of MovementSpecialCoordSet's result in TempValueSpecial.
                        If (game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tempx, tempy, 0, game.Data.Turn, False, False, True) = True) Then
                            ' Distance gets t1 + 1 as its last argument, and the test below keeps
                            ' only results up to t1. With t1 = 3, an enemy at distance 3 is a
                            ' target and one at distance 4 is not, even inside the 9x9 square.
                            Distance = (game.HandyFunctionsObj.Distance(tx2, ty2, 0, tempx, tempy, 0, t1 + 1))
                            If (Distance <= t1) Then

                                game.EditObj.TempValue(0).Value(tempx, tempy) = Distance
                                Dim returncoor As Coordinate
                                game.HandyFunctionsObj.MovementSpecialCoordSet(game.Data.Turn, tempx, tempy, returncoor)
                                game.EditObj.TempValueSpecial(0).Value(tempx, tempy) = returncoor.y


                                ' Targets are listed on map 0, the same map whose bounds the
                                ' wraparound above uses.
                                game.EditObj.TempCoordList.AddCoord(tempx, tempy, 0)
                            End If
                        End If
                    Next
                Next
                ' The targets alone become the saved preview. The clicked hex and the old preview
                ' are added only to the repaint list.
                Dim templist2 As CoordList = game.EditObj.TempCoordList.Clone

                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If

                ' As in the move preview, the hover state is reset so the next CheckMovePath
                ' starts a new path.
                game.EditObj.mouseOverActive = False

                If (outOfWindowCall = False) Then
                    SubPartList(0).Paint()
                End If
                game.EditObj.TempCoordListLastMove = templist2


                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 9)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 67)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 68)
                End If

                If (outOfWindowCall = False) Then
                    r.AddCommand(4, 69)
                End If
            Else
                ' A unit that cannot fire ends the fire order the same way the move preview does,
                ' with the saved preview dropped after painting.
                If (game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0) Then
                    game.EditObj.OrderUnit = -1
                    If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    Else
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If
                    game.EditObj.OrderType = 0

                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                    game.EditObj.TempCoordListLastMove = Nothing

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                Else
                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 9)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 67)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 68)
                    End If

                    If (outOfWindowCall = False) Then
                        r.AddCommand(4, 69)
                    End If

                    If (outOfWindowCall = False) Then
                        SubPartList(0).Paint()
                    End If
                End If
            End If
        Else
            'fall back case
            'for clicking move
            game.EditObj.OrderUnit = -1

            ' Any other mode only repaints the selection and the clicked hex, and OrderType goes
            ' back to 0.
            If (IsNothing(game.EditObj.TempCoordListLastMove) = False) Then
                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
            Else
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            End If

            game.EditObj.OrderType = 0

            game.EditObj.TempCoordList = New CoordList
            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
            game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 9)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 67)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 68)
            End If

            If (outOfWindowCall = False) Then
                r.AddCommand(4, 69)
            End If

            If (outOfWindowCall = False) Then
                SubPartList(0).Paint()
            End If
        End If
        ' The hover path is updated even when nothing was painted here.
        CheckMovePath(0)
        ' Every path sets the flag, even when outOfWindowCall suppressed all commands and
        ' painting.
        r.SetFlag(True)
        Return r
    End Function

    ''' <summary>
    ''' Handles a mouse button press, with b = 1 for left and b = 2 for right, and acts only when
    ''' the press hits a hex of the map part. It first selects the hex and its unit. Then the first
    ''' matching case takes over: sand-area painting, the click-order preview or its right-click
    ''' execution, the editor pencils in Round 0, or the active order during play. Many paths return
    ''' early with their own commands. The rest repaint the old and new selected hexes at the end
    ''' and return a flagged result.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim r As New WindowReturnClass
        Dim t, tempx, tempy, tempx2, tempy2, t3, tempress, t4, tempm As Integer
        Dim orres As New OrderResult()

        lastclickleft = Date.Now
        ' OldUnit holds the selection from before this click. DrawLayersAndSuch and UdsClickUnit
        ' compare it with the new one to decide what to clear and redraw.
        game.EditObj.OldUnit = game.EditObj.UnitSelected
        ' A delegate can force a click on hex delegateOverruleX, delegateOverruleY. The mouse
        ' position is moved just inside the map subpart so the hit test passes, and ClickMap's hex
        ' is replaced below.
        If (game.delegateOverruleX > -1) Then
            ' Searches the subparts for the map part. Only its position is used, to move the
            ' forced click just inside it.
            For t = 0 To SubPartCounter
                If (SubPartID(t) = MapId) Then
                    x = SubPartX(t) + 1
                    y = SubPartY(t) + 1
                    b = b
                End If
            Next
        End If

        ' The hit test uses strict comparisons, so a click on a subpart's border misses it. A part
        ' at SubPartX 0 with width 1720 accepts x from 1 to 1719, which is why the forced click
        ' above adds 1.
        If (SubPartCounter > -1) Then
            For t = 0 To SubPartCounter
                If (x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) And y > SubPartY(t) And y < SubPartY(t) + SubPartH(t)) Then
                    Select Case SubPartID(t)
                        Case MapId
                            ' No clicks are taken while the AI moves units.
                            If (game.EditObj.AIMoving = True) Then
                                Return r
                            End If

                            ' tempx2, tempy2 and tempm keep the previous selection. They choose
                            ' ClickOnHexGivesUnit's new-hex flag and are passed to UdsClickUnit as
                            ' the hex to repaint. The stack-limit and already-there checks put
                            ' them back as the selection when they refuse a move.
                            tempx2 = game.SelectX
                            tempy2 = game.SelectY
                            tempm = game.EditObj.MapSelected
                            Dim c As Coordinate
                            ' ClickMap turns the pixel offset inside the map part into a hex.
                            ' onmap False means the pixel lies outside the map.
                            c = SubPartList(t).ClickMap(x - SubPartX(t), y - SubPartY(t))
                            ' The forced hex on map 0 replaces ClickMap's result, so the click
                            ' acts as if that hex were hit, wherever the pixel landed.
                            If (game.delegateOverruleX > -1) Then
                                c.x = game.delegateOverruleX
                                c.y = game.delegateOverruleY
                                c.map = 0
                                c.onmap = True
                            End If
                            ' A click off the map skips everything. The loop ends and the method
                            ' returns an unflagged result.
                            If (c.onmap = True) Then

                                ' In tutorial mode with an order active, only the tutorial hex
                                ' TutX, TutY accepts the click.
                                If (game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 AndAlso game.EditObj.TutX > -1 AndAlso (Not (game.EditObj.TutX = c.x And game.EditObj.TutY = c.y))) Then
                                    Return r
                                End If

                                ' The selection moves to the clicked hex before any branch runs.
                                ' All the code below therefore works on the new hex, while tempx2
                                ' and tempy2 still hold the old one.
                                game.SelectX = c.x
                                game.SelectY = c.y

                                Dim sunit As Integer
                                ' Sand AI area painting (Product 6, right click, a paint mode
                                ' set). The value delegateAreaSelected, clamped to at least 0, is
                                ' written into the clicked hex. For paint modes 1 to 3 it is also
                                ' written into rings of neighbours up to that many steps out. Sea
                                ' hexes are neither painted nor spread through. With paint mode 0
                                ' only the centre is painted, and the click goes on as a normal
                                ' selection.
                                If (game.Data.Product = 6 And b = 2 And game.delegatePaintMode > -1) Then
                                    ' If any of these conditions fails, painting is skipped and
                                    ' the click goes on to the normal selection further down. This
                                    ' happens because the outer If already matched, so its ElseIf
                                    ' is never tried.
                                    If (game.EditObj.udsUnitOrderMode = 0 And game.delegateAreaSelected >= -1 And game.EditObj.LayerSupplyOn = False) Then

                                        If (game.EditObj.rightSideBarMode = 4 AndAlso game.Data.RuleVar(709) > 0 AndAlso Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI)) Then
                                            ' The repaint list is emptied before anything is
                                            ' written into the area matrix.
                                            game.EditObj.TempCoordList = New CoordList
                                            Dim sb As SandStateClass = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                                            If (game.HandyFunctionsObj.IsHexSea(game.SelectX, game.SelectY) = False) Then
                                                sb.sandAreaMatrix.Value(game.SelectX, game.SelectY) = Math.Max(0, game.delegateAreaSelected)

                                            End If
                                            ' Each ring level runs only while the paint mode is
                                            ' above that level: 1 for the neighbours, 2 for
                                            ' theirs, and 3 for the third ring.
                                            If (game.delegatePaintMode > 0) Then

                                                ' The rings overlap, so a hex can be written several
                                                ' times, always with the same value.
                                                For i = 1 To 6
                                                    ' HexNeighbour walks directions 1 to 6 on map 0, and
                                                    ' onmap False stops that spoke. Paint mode 2 writes
                                                    ' the centre, its six neighbours and each
                                                    ' neighbour's six neighbours: at most 1 + 6 + 36 =
                                                    ' 43 writes, many of them to the same hex.
                                                    Dim nb As Coordinate = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i)

                                                    If (nb.onmap = True AndAlso game.HandyFunctionsObj.IsHexSea(nb.x, nb.y) = False) Then
                                                        sb.sandAreaMatrix.Value(nb.x, nb.y) = Math.Max(0, game.delegateAreaSelected)
                                                        If (game.delegatePaintMode > 1) Then

                                                            For j = 1 To 6
                                                                Dim nb2 As Coordinate = game.HandyFunctionsObj.HexNeighbour(nb.x, nb.y, 0, j)

                                                                If (nb2.onmap = True AndAlso game.HandyFunctionsObj.IsHexSea(nb2.x, nb2.y) = False) Then
                                                                    sb.sandAreaMatrix.Value(nb2.x, nb2.y) = Math.Max(0, game.delegateAreaSelected)
                                                                    If (game.delegatePaintMode > 2) Then

                                                                        For k = 1 To 6
                                                                            Dim nb3 As Coordinate = game.HandyFunctionsObj.HexNeighbour(nb2.x, nb2.y, 0, k)

                                                                            If (nb3.onmap = True AndAlso game.HandyFunctionsObj.IsHexSea(nb3.x, nb3.y) = False) Then
                                                                                sb.sandAreaMatrix.Value(nb3.x, nb3.y) = Math.Max(0, game.delegateAreaSelected)
                                                                            End If

                                                                        Next
                                                                    End If
                                                                End If

                                                            Next
                                                        End If
                                                    End If

                                                Next

                                                ' After a ring paint the click returns here.
                                                ' UnitSelected is left as it was, although SelectX
                                                ' and SelectY already point at the painted hex.
                                                r.AddCommand(4, 12)
                                                r.AddCommand(4, 3)
                                                r.AddCommand(4, 9)
                                                r.AddCommand(4, 2)
                                                r.AddCommand(4, 66)
                                                r.AddCommand(4, 44)
                                                r.SetFlag(True)

                                                Return r
                                            End If

                                        End If
                                    End If
                                ElseIf ((game.Data.Product = 6 And (b = 1 Or b = 2)) AndAlso (game.EditObj.udsUnitOrderMode = 0 And game.EditObj.LayerSupplyOn = False And game.Data.Round > 0) AndAlso (game.EditObj.rightSideBarMode = 4 And game.Data.RuleVar(709) > 0 And Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI))) Then

                                    ' Sand AI area view during play. A left or right click only
                                    ' selects the hex and unit, and a left click also picks up the
                                    ' hex's area as delegateAreaSelected. No order is carried out.
                                    Dim tempunit As Integer = game.EditObj.UnitSelected
                                    ' ClickOnHexGivesUnit is told whether the clicked hex differs
                                    ' from the previous selection (True) or is the same hex
                                    ' clicked again (False).
                                    If (tempx2 = game.SelectX And tempy2 = game.SelectY) Then
                                        sunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, c.data1, c.penalty)
                                    Else
                                        sunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, c.data1, c.penalty)
                                    End If

                                    If (game.EditObj.UnitSelected <> sunit) Then
                                        game.EditObj.SFSelected = -1
                                    End If

                                    ' This view only selects. OrderType and the previews are not
                                    ' touched, and the whole map is painted instead of single
                                    ' hexes.
                                    game.EditObj.UnitSelected = sunit
                                    If (b = 1) Then
                                        Dim sb As SandStateClass = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                                        game.delegateAreaSelected = sb.sandAreaMatrix.Value(game.SelectX, game.SelectY)
                                    End If

                                    SubPartList(0).Paint()

                                    If (tempunit <> sunit) Then
                                        r.AddCommand(4, 69)
                                    End If
                                    r.AddCommand(4, 3)
                                    r.AddCommand(4, 9)
                                    r.AddCommand(4, 2)
                                    r.AddCommand(4, 66)
                                    r.AddCommand(4, 44)
                                    r.SetFlag(True)

                                    Return r
                                End If

                                If (tempx2 = game.SelectX And tempy2 = game.SelectY) Then
                                    sunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, c.data1, c.penalty)
                                Else
                                    sunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, c.data1, c.penalty)
                                End If

                                ' A different unit means the selected subformation index no longer
                                ' applies.
                                If (game.EditObj.UnitSelected <> sunit) Then
                                    game.EditObj.SFSelected = -1
                                End If

                                game.EditObj.UnitSelected = sunit

                                ' The hex is repainted only when it lies on the map.
                                If (game.SelectX > -1 And game.SelectY > -1 And game.SelectX <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And game.SelectY <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight) Then
                                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, tempm, game.EditObj.CounterAlpha, Nothing)
                                End If

                                ' Click-order mode: a left click selects and previews, a right
                                ' click carries out the previewed order.
                                If (game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.udsUnitOrderMode > 0) Then
                                    ' A left click with OrderType 26 does not rebuild the preview
                                    ' and falls through to the left-click code below.
                                    If (b = 1 AndAlso game.EditObj.OrderType <> 26) Then
                                        DrawLayersAndSuch()
                                        ' The previous selection goes in as the hex to repaint.
                                        ' The new selection is already in SelectX and SelectY,
                                        ' where the move and group predictions in UdsClickUnit
                                        ' take their start.
                                        r = UdsClickUnit(tempx2, tempy2, tempm, False)
                                        Return r
                                    ElseIf (b = 2) Then
                                        ' Right click on a previewed target (below 9999) in artillery
                                        ' mode sets the order and target to the hex and opens the fire popup (22). PopUpRefresh
                                        ' then starts the battle timer.
                                        If (game.EditObj.OrderType = 11 AndAlso game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999) Then
                                            ' Only the order unit fires. TempUnitList is the list
                                            ' handleTimer later passes to CombatClass.Init, and
                                            ' PopUpRefresh drops the order when the list is empty.
                                            game.EditObj.TempUnitList = New UnitList
                                            game.EditObj.TempUnitList.add(game.EditObj.OrderUnit)
                                            game.EditObj.OrderX = game.SelectX
                                            game.EditObj.OrderY = game.SelectY
                                            game.EditObj.OrderMap = game.EditObj.MapSelected
                                            game.EditObj.TargetX = game.SelectX
                                            game.EditObj.TargetY = game.SelectY
                                            game.EditObj.TargetMap = game.EditObj.MapSelected

                                            game.EditObj.PopupValue = 22
                                            r.AddCommand(5, 14)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            r.SetFlag(True)

                                            Return r
                                        ElseIf (game.EditObj.OrderType = 18 AndAlso game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) >= game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit)) Then
                                            If (game.EditObj.SoundOn = True) Then
                                                Call PlayAWave(game.AppPath & "sound/transfer.wav", game.EditObj)
                                            End If

                                            orres = game.ProcessingObj.LIS_DoStrategicTransfer(game.EditObj.OrderUnit, game.SelectX, game.SelectY)

                                            DrawLayersAndSuch()
                                            ' The order unit is selected again, and its preview is
                                            ' rebuilt with the clicked hex as the hex to repaint.
                                            game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                            r = UdsClickUnit(game.SelectX, game.SelectY, tempm, False)
                                            r.SetFlag(True)
                                            Return r
                                        ElseIf (game.EditObj.OrderType = 36 AndAlso game.EditObj.udsOrderPossible = True) Then
                                            If (game.EditObj.SoundOn = True) Then
                                                Call PlayAWave(game.AppPath & "sound/transfer.wav", game.EditObj)
                                            End If
                                            ' OrderType 36 runs the event numbered by
                                            ' RuleVar(704), then clears the order data before the
                                            ' hex is reselected.
                                            Dim t6 As Integer = Val(game.Data.RuleVar(704))
                                            ' The event numbered t6 is checked with every other
                                            ' argument 0.
                                            game.EventRelatedObj.DoCheckSpecificEvent(t6, 0, 0, 0, 0, 0, 0, 0, 0)
                                            DrawLayersAndSuch()
                                            ' UnitSelected -1 before UdsClickUnit makes resetMove
                                            ' False there. The preview then ends through the
                                            ' current mode's branch for a unit that cannot take
                                            ' orders.
                                            game.EditObj.UnitSelected = -1
                                            game.EditObj.OrderData = -1
                                            game.EditObj.udsOrderPossible = False
                                            game.EditObj.OrderX = -1
                                            r = UdsClickUnit(game.SelectX, game.SelectY, tempm, False)
                                            r.SetFlag(True)
                                            Return r
                                        ElseIf (game.EditObj.OrderType = 1) Then
                                            If (game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1) Then
                                                Dim attackFromHex As Boolean = False
                                                ' From here on, tempx2 and tempy2 hold the order
                                                ' unit's hex, no longer the previous selection. The
                                                ' refusal code further down puts the selection back
                                                ' onto this hex.
                                                tempx2 = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                tempy2 = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                ' An order unit with X -1 is not on the map. The
                                                ' attack and fire tests are skipped, and only the
                                                ' move test below runs.
                                                If (tempx2 > -1) Then


                                                    'check if have attack from that hex
                                                    For t4 = 0 To 5
                                                        If (game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, t4) = True) Then
                                                            attackFromHex = True
                                                        End If
                                                    Next
                                                    ' An adjacent hex with any of the six TempAttack
                                                    ' flags set makes the click an attack (OrderType 2)
                                                    ' through popup 22.
                                                    If (game.HandyFunctionsObj.Distance(tempx2, tempy2, 0, game.SelectX, game.SelectY, 0, 1) = 1 AndAlso attackFromHex = True) Then
                                                        'enemy unit is present, order =2
                                                        game.EditObj.PopupValue = 22
                                                        game.EditObj.TempUnitList = New UnitList
                                                        game.EditObj.TempUnitList.add(game.EditObj.OrderUnit)
                                                        r.AddCommand(5, 14)
                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                        r.SetFlag(True)
                                                        ' OrderType is switched to 2 so that PopUpRefresh,
                                                        ' which runs after the popup, arms the battle timer
                                                        ' for an attack.
                                                        game.EditObj.OrderType = 2
                                                        Return r

                                                    End If

                                                    'check if order type is doable
                                                    If (game.Data.RuleVar(419) > 0 AndAlso game.EditObj.TempLos(0).Value(game.SelectX, game.SelectY) > 0) Then
                                                        ' With LOS rules on, a hex that UdsClickUnit left
                                                        ' with TempLos above 0 is a fire target. OrderType
                                                        ' becomes 11 and the fire popup opens.
                                                        game.EditObj.TempUnitList = New UnitList
                                                        game.EditObj.TempUnitList.add(game.EditObj.OrderUnit)
                                                        ' Both the order fields and the target fields get
                                                        ' the clicked hex. handleTimer reads the battle hex
                                                        ' from the target fields.
                                                        game.EditObj.OrderX = game.SelectX
                                                        game.EditObj.OrderY = game.SelectY
                                                        game.EditObj.OrderMap = game.EditObj.MapSelected
                                                        game.EditObj.TargetX = game.SelectX
                                                        game.EditObj.TargetY = game.SelectY
                                                        game.EditObj.TargetMap = game.EditObj.MapSelected

                                                        game.EditObj.PopupValue = 22
                                                        r.AddCommand(5, 14)
                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                        r.SetFlag(True)
                                                        ' OrderType 11 is set so PopUpRefresh arms the fire
                                                        ' battle after the popup.
                                                        game.EditObj.OrderType = 11
                                                        Return r
                                                    End If
                                                End If

                                            End If

                                            If (game.EditObj.OrderUnit > -1) Then
                                                ' A hex with no visible enemy and a move cost not
                                                ' above the lowest AP is a move. b is set to 1 so
                                                ' the left-click move code below carries it out.
                                                ' Otherwise the preview is rebuilt and the order
                                                ' dropped, and b = 1 then leads only to a redraw.
                                                If (game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, 0, game.Data.Turn) = False And game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit)) Then
                                                    ' The right click is rewritten as a left click, so
                                                    ' the move code under b = 1 runs it in this same
                                                    ' call.
                                                    b = 1
                                                Else
                                                    UdsClickUnit(game.SelectX, game.SelectY, 0, False)
                                                    game.EditObj.OrderType = 0
                                                    ' b is 1 here as well, but with OrderType now 0 the
                                                    ' left-click code only adds redraw commands.
                                                    b = 1
                                                End If
                                            End If
                                        End If

                                        'passes through on purpose
                                        If (game.EditObj.OrderType = 48) Then
                                            ' Group move: an adjacent hex with an attack flag
                                            ' becomes an attack by the order unit. Anything else
                                            ' becomes a move through b = 1.
                                            If (game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1) Then
                                                Dim attackFromHex As Boolean = False
                                                tempx2 = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                tempy2 = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                If (tempx2 > -1) Then
                                                    If (game.HandyFunctionsObj.Distance(tempx2, tempy2, 0, game.SelectX, game.SelectY, 0, 1) = 1) Then
                                                        'check if have attack from that hex
                                                        For t4 = 0 To 5
                                                            If (game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, t4) = True) Then
                                                                attackFromHex = True
                                                            End If
                                                        Next
                                                        If (attackFromHex = True) Then
                                                            'enemy unit is present, order =2
                                                            game.EditObj.PopupValue = 22
                                                            game.EditObj.TempUnitList = New UnitList
                                                            game.EditObj.TempUnitList.add(game.EditObj.OrderUnit)
                                                            r.AddCommand(5, 14)
                                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                            r.SetFlag(True)
                                                            game.EditObj.OrderType = 2
                                                            Return r
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            b = 1

                                        End If

                                        ' A move with no order unit left cancels the order.
                                        If ((game.EditObj.OrderType = 48 Or game.EditObj.OrderType = 1) AndAlso (b = 1 And game.EditObj.OrderUnit = -1)) Then
                                            ' Command (4, 99) is added only inside the simple
                                            ' editor, here and in the other full command sets.
                                            game.EditObj.OrderType = 0
                                            r.AddCommand(4, 12)
                                            r.AddCommand(4, 68)
                                            r.AddCommand(4, 69)
                                            r.AddCommand(4, 67)
                                            r.AddCommand(4, 9)
                                            If (game.EditObj.inSimpleEditor = True) Then
                                                r.AddCommand(4, 99)
                                            End If
                                            r.SetFlag(True)
                                            Return r
                                        End If
                                    End If

                                End If

                                ' Right click. In the editor it sets the anchor hex for the road,
                                ' river and bridge pencils. In play it can pick the target unit
                                ' for OrderType 9, which must be an own unit other than the order
                                ' unit.
                                If (b = 2) Then
                                    If (game.Data.Round = 0) Then
                                        ' A right click in the editor sets the anchor that the
                                        ' road, river and bridge pencils use. Each left click then
                                        ' works on the side between the anchor and the clicked
                                        ' hex.
                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                    End If
                                    If (game.Data.Round > 0) Then
                                        If (game.EditObj.OrderType = 9) Then
                                            If (game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso (game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn)) Then
                                                game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                r.AddCommand(4, 30)
                                            End If

                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        End If

                                    End If


                                End If
                                ' This covers left clicks and the right clicks that the
                                ' click-order code above turned into b = 1.
                                If (b = 1) Then
                                    ' In the editor, PencilType picks the tool. PencilMode 0 edits
                                    ' one hex, and any other value runs the matching flood fill
                                    ' from the clicked hex.
                                    If (game.Data.Round = 0) Then
                                        If (game.EditObj.PencilType = 1) Then
                                            If (game.EditObj.PencilMode = 0) Then
                                                tempx2 = 6
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1) Then
                                                    ' MsgBox returns 6 for Yes. tempx2 starts at 6, so
                                                    ' hexes without a location change without asking.
                                                    tempx2 = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Decisive Campaigns : East")
                                                End If

                                                If (tempx2 = 6) Then

                                                    ' The landscape pencil writes landscape and sprite
                                                    ' and then calls RandomizeHex. The final paint
                                                    ' redraws this hex and its six neighbours.
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                    game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                    ' Sea landscape cannot be owned, so the regime is
                                                    ' cleared.
                                                    If (game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea = True) Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    End If
                                                End If
                                            Else
                                                ' The fill starts from the clicked hex. Afterwards
                                                ' the repaint list is emptied and DoRefresh repaints
                                                ' the whole map, since a fill can change hexes
                                                ' anywhere on it.
                                                landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf (game.EditObj.PencilType = 10) Then
                                            If (game.EditObj.PencilMode = 0) Then
                                                tempx2 = 6
                                                ' A single special edit is repainted at once through
                                                ' DoRefresh. A single landscape edit, by contrast,
                                                ' waits for the final paint.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2
                                                DoRefresh()
                                            Else
                                                specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf (game.EditObj.PencilType = 9) Then
                                            If (game.EditObj.PencilMode = 0) Then
                                                ' A single AreaCode edit writes one slot. Only the
                                                ' final paint of the old and new selected hexes
                                                ' follows.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2
                                            Else
                                                areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf (game.EditObj.PencilType = 11) Then
                                            If (game.EditObj.PencilMode = 0) Then
                                                ' A single hex lib var edit works the same way: one
                                                ' slot is written and only the final paint follows.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SetHexLibVarValue(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            Else
                                                hexLibVarFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf (game.EditObj.PencilType = 2) Then
                                            ' Road, river and bridge pencils work on the side
                                            ' between the anchor (RightClickX, RightCLickY) and
                                            ' the clicked hex. HexFacing gives a 1-based
                                            ' direction, and a result of -1 changes nothing. Each
                                            ' hex stores the side as a 0-based index from its own
                                            ' direction. The clicked hex then becomes the anchor,
                                            ' so successive clicks draw a chain.
                                            tempx = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            tempy = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            ' Without a shared side (HexFacing -1), nothing
                                            ' changes and the anchor stays where it is. A click on
                                            ' a hex that does not border the anchor has no effect.
                                            If (tempx > -1) Then
                                                tempx = tempx - 1
                                                tempy = tempy - 1
                                                ' Each side toggles on its own: an empty side gets
                                                ' PencilData1, any existing road is cleared.
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempx) = -1) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempx) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempx) = -1
                                                End If
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempy) = -1) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempy) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempy) = -1
                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf (game.EditObj.PencilType = 3) Then
                                            ' Regime painting skips sea hexes. Clicking a hex
                                            ' already owned by the pencil regime clears it, or the
                                            ' whole connected area in fill mode.
                                            If (game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea = False) Then
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1) Then
                                                    If (game.EditObj.PencilMode = 0) Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    Else
                                                        regimeFill(-1)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                Else

                                                    If (game.EditObj.PencilMode = 0) Then
                                                        ' A PencilData1 above RegimeCounter stands for no
                                                        ' regime (-1).
                                                        If (game.EditObj.PencilData1 > game.Data.RegimeCounter) Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                        End If

                                                    Else
                                                        If (game.EditObj.PencilData1 > game.Data.RegimeCounter) Then
                                                            ' In fill mode the same rule applies: a PencilData1
                                                            ' above RegimeCounter fills with -1.
                                                            regimeFill(-1)
                                                        Else
                                                            regimeFill(game.EditObj.PencilData1)
                                                        End If

                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If

                                                End If

                                            End If
                                        ElseIf (game.EditObj.PencilType = 4) Then
                                            ' A location is placed only on a hex without one.
                                            ' EditorPlaceLocation returns -1 when cancelled.
                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1) Then
                                                tempx = EditorPlaceLocation()
                                            End If

                                        ElseIf (game.EditObj.PencilType = 5) Then
                                            ' The river pencil uses the same anchor and facing
                                            ' steps as the road pencil.
                                            tempx = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            tempy = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If (tempx > -1) Then
                                                tempx = tempx - 1
                                                tempy = tempy - 1
                                                ' Rivers are set or cleared on both sides together,
                                                ' based on the anchor side, so the two hexes stay in
                                                ' step.
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempx) = -1) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempx) = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(tempy) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(tempy) = -1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempx) = -1
                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf (game.EditObj.PencilType = 6) Then
                                            ' The bridge pencil uses the same anchor and facing
                                            ' steps again.
                                            tempx = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            tempy = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If (tempx > -1) Then
                                                tempx = tempx - 1
                                                tempy = tempy - 1
                                                ' Bridge flags toggle separately on each side.
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempx) = False) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempx) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempx) = False
                                                End If
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempy) = False) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempy) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempy) = False
                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        End If

                                        ' After an edit, the current order picks the follow-up.
                                        ' OrderType 0 only redraws, 1 moves the order unit in the
                                        ' editor, and 3, 4, 5, 20 and 21 send the same redraw set.
                                        If (game.EditObj.OrderType = 0) Then
                                            r.AddCommand(4, 18)
                                            r.AddCommand(4, 20)
                                            r.AddCommand(4, 44)
                                        Else
                                            If (game.EditObj.OrderType = 1) Then

                                                ' Editor move: EditorMovement places the unit, and
                                                ' it stays selected.
                                                game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                game.EditObj.OrderType = 0

                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                If (game.Data.RuleVar(839) = 0) Then
                                                    r.AddCommand(4, 18)
                                                    r.AddCommand(4, 20)
                                                    r.AddCommand(4, 12)
                                                    r.AddCommand(4, 66)
                                                    r.AddCommand(4, 44)
                                                Else
                                                    r.AddCommand(4, 69)
                                                    r.AddCommand(4, 12)
                                                    r.AddCommand(4, 67)
                                                    r.AddCommand(4, 68)
                                                    r.AddCommand(4, 9)
                                                    If (game.EditObj.inSimpleEditor = True) Then
                                                        r.AddCommand(4, 99)
                                                    End If
                                                End If
                                                r.SetFlag(True)
                                                Return r

                                            ElseIf (game.EditObj.OrderType = 3) Then
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            ElseIf (game.EditObj.OrderType = 4) Then
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            ElseIf (game.EditObj.OrderType = 5) Then
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            ElseIf (game.EditObj.OrderType = 20) Then
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            ElseIf (game.EditObj.OrderType = 21) Then

                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            End If
                                        End If

                                    End If
                                    ' In play, the left click runs the supply-layer path toggle
                                    ' first and then the active order.
                                    If (game.Data.Round > 0) Then

                                        ' Supply layer, unless the LIS layers of SubProduct 1 are
                                        ' shown. Clicking a new hex traces the supply path back
                                        ' through TempSupCameFrom. Clicking the same hex again
                                        ' hides it. The came-from chain must end in a coordinate
                                        ' with onmap False, or this loop never ends.
                                        If (game.EditObj.LayerSupplyOn = True And Not (game.Data.SubProduct = 1 And (game.EditObj.layerLisUsed = True Or game.EditObj.layerLisBottlenecks = True Or game.EditObj.layerLisPreview = True Or game.EditObj.layerLisTotal = True))) Then
                                            If (game.EditObj.RightClickX <> game.SelectX Or game.EditObj.RightCLickY <> game.SelectY Or game.EditObj.RightClickMap <> game.EditObj.MapSelected) Then

                                                ' The path is rebuilt from scratch. The clicked hex
                                                ' becomes the reference in RightClickX, RightCLickY
                                                ' and RightClickMap that the next click is compared
                                                ' with.
                                                game.EditObj.SupplyPath = New CoordList
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                                tempx = game.EditObj.RightClickX
                                                tempy = game.EditObj.RightCLickY
                                                tempress = game.EditObj.RightClickMap
                                                Do While (game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).onmap = True)
                                                    game.EditObj.SupplyPath.AddCoord(tempx, tempy, tempress)
                                                    tempx2 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).x
                                                    tempy2 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).y
                                                    t3 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).map
                                                    tempx = tempx2
                                                    tempy = tempy2
                                                    tempress = t3
                                                Loop
                                            Else

                                                ' A second click on the same hex resets the
                                                ' reference to -1, so a third click on it traces the
                                                ' path again.
                                                game.EditObj.RightClickX = -1
                                                game.EditObj.RightCLickY = -1
                                                game.EditObj.SupplyPath = Nothing
                                            End If

                                            r.AddCommand(4, 18)
                                            r.AddCommand(4, 20)
                                            r.AddCommand(4, 44)
                                            r.AddCommand(4, 12)

                                        ElseIf (game.Data.SubProduct = 1 And (game.EditObj.layerLisUsed = True Or game.EditObj.layerLisBottlenecks = True Or game.EditObj.layerLisPreview = True Or game.EditObj.layerLisTotal = True)) Then
                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                            r.AddCommand(4, 18)
                                            r.AddCommand(4, 20)
                                            r.AddCommand(4, 44)
                                            r.AddCommand(4, 12)
                                        End If

                                        ' With no order, or OrderType 26, the click only asks for
                                        ' redraws.
                                        If (game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 44)
                                            Else
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 68)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 43) Then
                                            ' OrderType 43 on a hex where TempValue is 0 opens
                                            ' Form3 mode 41 and ends the order.
                                            If (game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0) Then
                                                Dim f2 As New Form3(formref)
                                                f2.Initialize(game.Data, 41, 0, 0, game)
                                                game.EditObj.OrderType = 0
                                                game.EditObj.TempCoordList = New CoordList
                                                r.AddCommand(4, 12)
                                                r.AddCommand(4, 29)
                                                r.SetFlag(True)
                                                Return r
                                            End If
                                        ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) Then
                                            Dim tempunits As SimpleList
                                            tempunits = New SimpleList
                                            ' OrderType 1 moves only the order unit. Group move
                                            ' (48) with RuleVar(954) = 1 takes every placed, real
                                            ' (PreDef = -1), unattached unit of the current regime
                                            ' in the order unit's hex. Otherwise it takes every
                                            ' such unit sharing the order unit's historical unit.
                                            If (game.EditObj.OrderType = 1) Then 'execute actions for just that unit
                                                tempunits.Add(game.EditObj.OrderUnit)
                                            Else
                                                If (game.Data.RuleVar(954) = 1) Then
                                                    ' With RuleVar(954) = 1, only units standing on the
                                                    ' order unit's hex are gathered. The order unit
                                                    ' itself joins when it passes the same tests.
                                                    For tu2 As Integer = 0 To game.Data.UnitCounter
                                                        If (game.Data.UnitObj(tu2).X > -1 And game.Data.UnitObj(tu2).X = game.Data.UnitObj(game.EditObj.OrderUnit).X And game.Data.UnitObj(tu2).Y = game.Data.UnitObj(game.EditObj.OrderUnit).Y And game.Data.UnitObj(tu2).Regime = game.Data.Turn And game.Data.UnitObj(tu2).PreDef = -1 AndAlso game.Data.UnitObj(tu2).attachedTo = -1) Then
                                                            tempunits.Add(tu2)
                                                        End If
                                                    Next
                                                Else
                                                    t4 = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                    For tu2 As Integer = 0 To game.Data.UnitCounter
                                                        If (game.Data.UnitObj(tu2).Historical = t4 And game.Data.UnitObj(tu2).Regime = game.Data.Turn And game.Data.UnitObj(tu2).PreDef = -1 AndAlso game.Data.UnitObj(tu2).attachedTo = -1) Then
                                                            tempunits.Add(tu2)
                                                        End If
                                                    Next
                                                End If

                                            End If

                                            ' Each unit in turn becomes OrderUnit and is moved to
                                            ' the clicked hex. A refused move ends the whole
                                            ' click. So do a battle and a card that opens a popup.
                                            For t2 = 0 To tempunits.counter
                                                game.EditObj.OrderUnit = tempunits.Id(t2)


                                                ' TempValue holds the reach of one unit. In group
                                                ' move each unit's prediction is therefore rebuilt
                                                ' before its own reach check.
                                                If (game.EditObj.OrderType = 48) Then
                                                    game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
                                                End If


                                                ' OldUnit -1 makes any later DrawLayersAndSuch or
                                                ' UdsClickUnit treat the moved unit as newly
                                                ' selected.
                                                game.EditObj.OldUnit = -1
                                                ' UnitCounter is the last index, so above 14 means
                                                ' 16 or more units. The stack limit applies only to
                                                ' hexes owned by the mover or by nobody. The click
                                                ' then ends without moving any further units.
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1)) Then
                                                    'we have more than max ammount of units in that hex already
                                                    game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."

                                                    If (game.Data.RuleVar(839) = 0) Then
                                                        r.AddCommand(4, 29)
                                                        r.AddCommand(4, 66)
                                                    Else
                                                        r.AddCommand(4, 12)
                                                        r.AddCommand(4, 68)
                                                        r.AddCommand(4, 69)
                                                        r.AddCommand(4, 67)
                                                        r.AddCommand(4, 9)
                                                        If (game.EditObj.inSimpleEditor = True) Then
                                                            r.AddCommand(4, 99)
                                                        End If
                                                    End If

                                                    ' The selection goes back to tempx2, tempy2. That is
                                                    ' the previous selection, or the order unit's hex if
                                                    ' the click-order code above replaced it.
                                                    game.SelectX = tempx2
                                                    game.SelectY = tempy2


                                                    Return r
                                                ElseIf (game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And game.EditObj.OrderType <> 48) Then

                                                    ' Only single-unit moves reach this branch, because
                                                    ' group moves are excluded by OrderType <> 48.
                                                    game.EditObj.FeedBackString = "Unit is already in this hex."

                                                    If (game.Data.RuleVar(839) = 0) Then
                                                        r.AddCommand(4, 29)
                                                        r.AddCommand(4, 66)
                                                    Else
                                                        r.AddCommand(4, 12)
                                                        r.AddCommand(4, 68)
                                                        r.AddCommand(4, 69)
                                                        r.AddCommand(4, 67)
                                                        r.AddCommand(4, 9)
                                                        If (game.EditObj.inSimpleEditor = True) Then
                                                            r.AddCommand(4, 99)
                                                        End If
                                                    End If

                                                    game.SelectX = tempx2
                                                    game.SelectY = tempy2


                                                    If (game.EditObj.OrderType = 1) Then
                                                        Return r
                                                    End If

                                                ElseIf (game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999) Then

                                                    ' Air and naval units ask before entering a damaged
                                                    ' location, one whose structural points are below
                                                    ' its type's value. The question is asked once, for
                                                    ' the first unit (t2 = 0). Answering No leaves the
                                                    ' Select without moving.
                                                    If (game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit) = True Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) = True) Then
                                                        If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1) AndAlso t2 = 0 AndAlso game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts Then
                                                            If (MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Decisive Campaigns : East") = MsgBoxResult.No) Then
                                                                ' Exit Select leaves the Select Case, not just this
                                                                ' unit loop. No unit moves, and the method ends with
                                                                ' an unflagged result after the subpart loop.
                                                                Exit Select
                                                            End If
                                                        End If
                                                    End If

                                                    ' DoCardSlot is reset before ExecuteMovement. Any
                                                    ' value above -1 afterwards was therefore set by
                                                    ' this move, and that card is played below.
                                                    game.EditObj.DoCardSlot = -1
                                                    game.EditObj.AreaX = -1
                                                    game.EditObj.AreaY = -1
                                                    game.EditObj.AreaMap = -1

                                                    ' The move runs from the unit's own hex to the
                                                    ' selected hex. BattleUnit in the result tells
                                                    ' whether it ran into combat, and CList holds the
                                                    ' moved path.
                                                    orres = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    ' lowestcostsf is used as a subformation type index
                                                    ' (SFTypeObj). lowestcostsf2, obtained with True as
                                                    ' the third argument, is used as a subformation
                                                    ' index (SFObj).
                                                    Dim lowestcostsf As Integer = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit)
                                                    Dim lowestcostsf2 As Integer = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, , True)
                                                    ' Only the first unit plays a move sound. It is the
                                                    ' slowest subformation type's MoveWAV, or
                                                    ' TempString(900 + MoveType) when that subformation
                                                    ' has a move type set. An empty name plays nothing.
                                                    If (lowestcostsf > -1 And t2 = 0) Then
                                                        If (game.Data.SFObj(lowestcostsf2).MoveType = -1) Then
                                                            If (Len(game.Data.SFTypeObj(lowestcostsf).MoveWAV) > 0) Then
                                                                Call PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(lowestcostsf).MoveWAV, game.EditObj)
                                                            End If
                                                        Else
                                                            If (Len(game.Data.TempString(900 + game.Data.SFObj(lowestcostsf2).MoveType)) > 0) Then
                                                                Call PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(lowestcostsf2).MoveType), game.EditObj)
                                                            End If
                                                        End If

                                                    End If


                                                    ' BattleUnit -1 means the movement finished without
                                                    ' combat.
                                                    If (orres.BattleUnit = -1) Then

                                                        ' Group move keeps OrderType 48 so the remaining
                                                        ' units in the loop are still moved.
                                                        If (game.EditObj.OrderType <> 48) Then
                                                            game.EditObj.OrderType = 0
                                                        End If

                                                        ' The moved unit stays selected after the move.
                                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                        ' While a delegate run request is pending, the
                                                        ' repaint lists are left untouched.
                                                        If (game.delegateRunRequest = False) Then
                                                            ' In click-order mode the moved path is added to the
                                                            ' saved preview, so it is erased on the next
                                                            ' repaint. Otherwise the moved path replaces the
                                                            ' repaint list.
                                                            If (game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True) Then

                                                                If (orres.OK = True) Then
                                                                    game.EditObj.TempCoordListLastMove.AddList(orres.CList)
                                                                End If
                                                            Else
                                                                If orres.OK = True Then
                                                                    game.EditObj.TempCoordList = orres.CList
                                                                End If
                                                            End If
                                                        End If
                                                        If (game.EditObj.ShowAirRange = True And game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 And game.EditObj.UnitSelected > -1) Then
                                                            game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False)
                                                            game.EditObj.airRangeTempLos = game.EditObj.TempLos(0).Clone
                                                            game.EditObj.airRangeMaxObstruct = game.EditObj.TempObstruct(0).Clone

                                                        End If
                                                        If (game.EditObj.ShowAirRange = True And game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 And game.EditObj.UnitSelected > -1) Then
                                                            game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False)
                                                            game.EditObj.airRangeTempLos = game.EditObj.TempLos(0).Clone
                                                            game.EditObj.airRangeMaxObstruct = game.EditObj.TempObstruct(0).Clone

                                                        End If
                                                        If (game.Data.RuleVar(839) = 0) Then
                                                            r.AddCommand(4, 44)
                                                            r.AddCommand(4, 20)
                                                            r.AddCommand(4, 18)
                                                            r.AddCommand(4, 12)
                                                            r.AddCommand(4, 29)
                                                            r.AddCommand(4, 66)
                                                        Else
                                                            r.AddCommand(4, 12)
                                                            r.AddCommand(4, 68)
                                                            r.AddCommand(4, 69)
                                                            r.AddCommand(4, 67)
                                                            r.AddCommand(4, 9)
                                                            If (game.EditObj.inSimpleEditor = True) Then
                                                                r.AddCommand(4, 99)
                                                            End If
                                                        End If
                                                        ' After a move in click-order mode, the unit is
                                                        ' reselected at its new hex so the preview starts
                                                        ' from there. This is skipped when a delegate forced
                                                        ' the click.
                                                        If (game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.delegateOverruleX <= -1) Then
                                                            game.SelectX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                            game.SelectY = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                            ' r is replaced by UdsClickUnit's result. The
                                                            ' commands added just above are dropped, and
                                                            ' UdsClickUnit's own set is returned in their place.
                                                            r = UdsClickUnit(game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, tempm, False)
                                                        End If
                                                        r.SetFlag(True)
                                                        ' With the supply layer on, MakeSupplyLayer runs for
                                                        ' the order unit at its new position, after the
                                                        ' repaint list is emptied.
                                                        If (game.EditObj.LayerSupplyOn = True) Then
                                                            game.EditObj.TempCoordList = New CoordList
                                                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                        End If
                                                        If (game.EditObj.DoCardSlot > -1) Then
                                                            ' An area card opens popup 1 and a unit-select card
                                                            ' opens popup 3. Both call PlayCardPreEvent first
                                                            ' and end the order. Any other card is played at
                                                            ' once.
                                                            If (game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1) Then
                                                                ' PlayCardPreEvent runs first. Then the card's area
                                                                ' slot and value are copied into EditObj for popup
                                                                ' 1.
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                game.EditObj.PopupValue = 1
                                                                r.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                r.SetFlag(True)
                                                                ' The order ends here, so the card popup takes over
                                                                ' from the move.
                                                                game.EditObj.OrderType = 0
                                                                Return r

                                                            ElseIf (game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True) Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.PopupValue = 3
                                                                r.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                r.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return r

                                                            Else

                                                                ' The message count before the card lets the code
                                                                ' below tell whether the card created messages. Only
                                                                ' then is the message popup opened.
                                                                Dim messCount As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                                                ' The card is played at once. Any game load or new
                                                                ' messages it causes are handled right after.
                                                                game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
                                                                ' A card can request a game load. FormRef is kept
                                                                ' across LoadGameNow and put back, and the window
                                                                ' returns at once because the loaded game replaces
                                                                ' the current state.
                                                                If (Len(game.Data.LoadGame) > 0) Then
                                                                    game.FormRef.Cursor = Cursors.WaitCursor
                                                                    Dim f1 As Form
                                                                    f1 = game.FormRef
                                                                    game.HandyFunctionsObj.LoadGameNow()
                                                                    game.FormRef = f1
                                                                    game.FormRef.Cursor = Cursors.Default
                                                                    r.AddCommand(3, 13)
                                                                    game.EditObj.OrderType = 0
                                                                    Return r

                                                                End If

                                                                'try to redo production places
                                                                'to fix things upp
                                                                Dim removedCount As Integer = 0
                                                                ' After a card, production slots (four per location)
                                                                ' that the regime can no longer produce are cleared,
                                                                ' together with their remainder and percent. Only
                                                                ' locations on hexes owned by the current regime are
                                                                ' checked.
                                                                For locnr = 0 To game.Data.LocCounter
                                                                    ' Each location's hex is read on the selected map.
                                                                    ' Only locations on hexes of the current regime are
                                                                    ' cleaned.
                                                                    If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = game.Data.Turn) Then

                                                                        For tempx = 0 To 3
                                                                            If (game.Data.LocObj(locnr).Production(tempx) > -1) Then
                                                                                If (game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, game.Data.LocObj(locnr).Production(tempx)).result = False) Then
                                                                                    removedCount += 1
                                                                                    game.Data.LocObj(locnr).Production(tempx) = -1
                                                                                    game.Data.LocObj(locnr).ProdPointRemainder(tempx) = 0
                                                                                    game.Data.LocObj(locnr).ProdPercent(tempx) = 0
                                                                                End If
                                                                            End If
                                                                        Next

                                                                    End If
                                                                Next


                                                                If (game.Data.RegimeObj(game.Data.Turn).MessCounter > messCount) Then
                                                                    game.EditObj.PopupValue = 0
                                                                    ' FromMessage gets the new message count, which
                                                                    ' popup 0 receives.
                                                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                    r.AddCommand(5, 14)
                                                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                    r.SetFlag(True)
                                                                    Return r

                                                                End If

                                                            End If

                                                        End If

                                                    Else
                                                        'we have a battle

                                                        game.TempCombat = New CombatClass(game)
                                                        ' The movement ran into combat. A normal battle sets
                                                        ' up CombatClass at once for the battle unit. An
                                                        ' intercept schedules intercept fire through the
                                                        ' battle timer instead and returns without combat.
                                                        Dim battlecoor As Coordinate
                                                        battlecoor.x = orres.BattleX
                                                        battlecoor.y = orres.BattleY
                                                        battlecoor.map = orres.BattleMap
                                                        If (orres.BattleIntercept = False) Then
                                                            'this is not an intercept, there is actually some movement
                                                            game.EditObj.TempUnitList = New UnitList
                                                            game.EditObj.TempUnitList.add(orres.BattleUnit)
                                                            ' DoCardSlot is cleared so no card plays after the
                                                            ' battle.
                                                            game.EditObj.DoCardSlot = -1
                                                            ' orres now holds the result of CombatClass.Init,
                                                            ' and its OK flag decides the popup or command
                                                            ' below.
                                                            orres = game.TempCombat.Init(battlecoor, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)

                                                        Else
                                                            'ok, it's an intercept
                                                            If (game.EditObj.quickInterceptCombat = True) Then
                                                                ' The order ends before the timer is armed.
                                                                ' OrderType becomes 0 and TempValue is reset to
                                                                ' 9999, so no reach stays shown during the
                                                                ' intercept.
                                                                game.EditObj.OrderType = 0
                                                                game.HandyFunctionsObj.RedimTempValue(9999)

                                                                game.EditObj.BattleTimerActive = True
                                                                game.EditObj.battleTimerInterceptFire = True
                                                                ' Intercept fire starts 100 ms later from animation
                                                                ' frame 10. With break contact,
                                                                ' GetInterceptFireUnits gets 1 as its last argument
                                                                ' instead of 9999.
                                                                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 100)
                                                                game.EditObj.BattleAnimNr = 10

                                                                game.EditObj.battleTimerBreakCloseContact = orres.BattleBreakContact
                                                                If (orres.BattleBreakContact = True) Then
                                                                    game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(orres.BattleUnit, orres.BattleX, orres.BattleY, 1)

                                                                Else
                                                                    game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(orres.BattleUnit, orres.BattleX, orres.BattleY, 9999)
                                                                End If
                                                                game.EditObj.DoCardSlot = -1

                                                                game.EditObj.TargetX = battlecoor.x
                                                                game.EditObj.TargetY = battlecoor.y
                                                                game.EditObj.TargetMap = battlecoor.map


                                                                game.EditObj.TempCoordList = New CoordList
                                                                ' Interceptor hexes are kept in tempDidInterceptList
                                                                ' so DoRefresh and the next move preview repaint
                                                                ' them.
                                                                game.EditObj.tempDidInterceptList = New CoordList

                                                                For tu = 0 To game.EditObj.TempUnitList.counter
                                                                    ' Each interceptor's current hex is recorded on map
                                                                    ' 0.
                                                                    game.EditObj.tempDidInterceptList.AddCoord(game.Data.UnitObj(game.EditObj.TempUnitList.unr(tu)).X, game.Data.UnitObj(game.EditObj.TempUnitList.unr(tu)).Y, 0)
                                                                Next

                                                                ' OrderType is already 0 and BattleTimerActive is
                                                                ' True, so DoRefresh neither merges the intercept
                                                                ' list now nor takes its pending-battle branch. It
                                                                ' goes on to its later branches instead.
                                                                DoRefresh()
                                                                r.SetFlag(True)
                                                                Return r

                                                            End If
                                                            ' Without quick intercept, the timer is set up in
                                                            ' the same way. quickInterceptCombat itself is read
                                                            ' in handleTimer, which then keeps the frame at 10
                                                            ' or above.
                                                            game.EditObj.OrderType = 0
                                                            game.HandyFunctionsObj.RedimTempValue(9999)

                                                            game.EditObj.BattleTimerActive = True
                                                            game.EditObj.battleTimerInterceptFire = True
                                                            game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 100)
                                                            game.EditObj.BattleAnimNr = 10

                                                            game.EditObj.battleTimerBreakCloseContact = orres.BattleBreakContact
                                                            If (orres.BattleBreakContact = True) Then
                                                                game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(orres.BattleUnit, orres.BattleX, orres.BattleY, 1)

                                                            Else
                                                                game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(orres.BattleUnit, orres.BattleX, orres.BattleY, 9999)
                                                            End If
                                                            game.EditObj.DoCardSlot = -1

                                                            game.EditObj.TargetX = battlecoor.x
                                                            game.EditObj.TargetY = battlecoor.y
                                                            game.EditObj.TargetMap = battlecoor.map


                                                            game.EditObj.TempCoordList = New CoordList
                                                            game.EditObj.tempDidInterceptList = New CoordList

                                                            For tu = 0 To game.EditObj.TempUnitList.counter
                                                                game.EditObj.tempDidInterceptList.AddCoord(game.Data.UnitObj(game.EditObj.TempUnitList.unr(tu)).X, game.Data.UnitObj(game.EditObj.TempUnitList.unr(tu)).Y, 0)
                                                            Next

                                                            DoRefresh()
                                                            r.SetFlag(True)
                                                            Return r
                                                            'end of handling intercept
                                                        End If

                                                        ' If combat was set up, RuleVar(839) = 1 shows popup
                                                        ' 7 and returns through PopUpRefresh. Otherwise
                                                        ' command (3, 5) is returned. A failed Init only
                                                        ' redraws.
                                                        If (orres.OK = True) Then
                                                            If (game.Data.RuleVar(839) = 1) Then
                                                                game.EditObj.PopupValue = 7
                                                                r.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                r.SetFlag(True)
                                                                Return r
                                                            Else

                                                                r.AddCommand(3, 5)
                                                                r.SetFlag(True)
                                                                Return r
                                                            End If

                                                        Else
                                                            ' A failed Init leaves OrderType as it was and only
                                                            ' asks for redraws.
                                                            If (game.Data.RuleVar(839) = 0) Then
                                                                r.AddCommand(4, 44)
                                                                r.AddCommand(4, 20)
                                                                r.AddCommand(4, 18)
                                                                r.AddCommand(4, 12)
                                                                r.AddCommand(4, 29)
                                                                r.AddCommand(4, 66)
                                                            Else
                                                                r.AddCommand(4, 68)
                                                                r.AddCommand(4, 69)
                                                                r.AddCommand(4, 12)
                                                                r.AddCommand(4, 67)
                                                                r.AddCommand(4, 9)

                                                            End If
                                                            r.SetFlag(True)
                                                            Return r
                                                        End If

                                                    End If

                                                Else

                                                    ' The hex cannot be reached. The order unit stays
                                                    ' selected, the selection moves back to its hex, and
                                                    ' the order ends.
                                                    If (game.Data.RuleVar(839) = 0) Then
                                                        game.EditObj.FeedBackString = "Cannot reach that hex"
                                                        r.AddCommand(4, 29)
                                                        r.AddCommand(4, 12)
                                                    Else
                                                        r.AddCommand(4, 12)
                                                        r.AddCommand(4, 67)
                                                        r.AddCommand(4, 68)
                                                        r.AddCommand(4, 9)
                                                        If (game.EditObj.inSimpleEditor = True) Then
                                                            r.AddCommand(4, 99)
                                                        End If
                                                    End If

                                                    game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                    game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                                                    game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y

                                                    r.SetFlag(True)
                                                    game.EditObj.OrderType = 0

                                                    Return r
                                                End If

                                            Next
                                            ' Outside click-order mode a move ends the order. In
                                            ' click-order mode the order stays, so further clicks
                                            ' keep moving.
                                            If (game.Data.RuleVar(701) < 1 Or game.EditObj.useLeftRightClickMode = False) Then
                                                game.EditObj.OrderType = 0
                                            End If
                                            ' Reached after every unit moved without a battle or
                                            ' refusal, or after a card that played without
                                            ' creating new messages.
                                            Return r
                                        ElseIf (game.EditObj.OrderType = 25) Then
                                            If (game.EditObj.OrderSubType = 1) Then
                                                ' Road building collects hexes one click at a time
                                                ' in TempCoordList, for as long as CanAddRoadToHex
                                                ' accepts them.
                                                If (game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) = True) Then

                                                    ' Each accepted hex is appended to TempCoordList,
                                                    ' the list CanAddRoadToHex receives when it checks
                                                    ' the next hex.
                                                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    r.AddCommand(4, 40)
                                                    r.AddCommand(4, 12)
                                                    r.AddCommand(4, 66)
                                                End If
                                            End If
                                            If (game.EditObj.OrderSubType = 2) Then 'bridge
                                                r.AddCommand(4, 40)
                                            End If
                                            If (game.EditObj.OrderSubType = 3) Then 'airbase
                                                r.AddCommand(4, 40)
                                            End If
                                            If (game.EditObj.OrderSubType = 4) Then 'hq
                                                r.AddCommand(4, 40)
                                            End If
                                            If (game.EditObj.OrderSubType = 5) Then
                                                r.AddCommand(4, 40)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 2) Then
                                            ' Orders 2, 12, 11, 13, 14, 35, 36, 33, 15 and 3 only
                                            ' ask for redraws on a left click. RuleVar(839)
                                            ' chooses which set is sent.
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 12) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 11) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 13) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 14) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 35) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 36) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 33) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If


                                        ElseIf (game.EditObj.OrderType = 40) Then
                                            If (game.EditObj.UnitSelected > -1) Then
                                                ' Air supply: AirSupplyNeeded fills TempValue2,
                                                ' which is copied into TempValue for map 0 for
                                                ' display. Without a selected unit the overlay is
                                                ' cleared.
                                                game.HandyFunctionsObj.AirSupplyNeeded(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0)
                                                For tempx = 0 To game.Data.MapObj(0).MapWidth
                                                    For tempy = 0 To game.Data.MapObj(0).MapHeight
                                                        game.EditObj.TempValue(0).Value(tempx, tempy) = game.EditObj.TempValue2(0).Value(tempx, tempy)
                                                    Next
                                                Next

                                            Else
                                                game.EditObj.TempCoordList = New CoordList
                                                game.HandyFunctionsObj.RedimTempValue3(9999)
                                            End If


                                            r.AddCommand(4, 12)
                                            r.AddCommand(4, 68)
                                            r.AddCommand(4, 69)
                                            r.AddCommand(4, 67)
                                            r.AddCommand(4, 9)
                                        ElseIf (game.EditObj.OrderType = 15) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 3) Then
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 9) Then
                                            ' A left click in OrderType 9 also accepts units of a
                                            ' regime with relation 2 when RuleVar(528) = 1.
                                            If (game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso (game.Data.Round > 0 And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2)))) Then
                                                game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                r.AddCommand(4, 30)
                                            End If
                                            If (game.Data.RuleVar(839) = 0) Then
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            Else
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 69)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(4, 9)
                                            End If


                                        ElseIf (game.EditObj.OrderType = 45) Then
                                            ' OrderType 45 takes the selected unit as order unit
                                            ' when it belongs to the moving regime during play.
                                            ' With no unit selected, OrderUnit becomes -1 and
                                            ' command (4, 87) is still sent.
                                            If (game.EditObj.UnitSelected > -1) Then
                                                If (game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
                                                    game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                    r.AddCommand(4, 87)
                                                End If
                                            Else
                                                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                r.AddCommand(4, 87)
                                            End If
                                        ElseIf (game.EditObj.OrderType = 6) Then
                                            ' A production order needs a selected hex before the
                                            ' location tests below are run.
                                            If (game.SelectX > -1 And game.SelectY > -1) Then
                                                ' A production order needs a hex with a location
                                                ' whose type can produce (MaxProd > 0), owned by the
                                                ' mover or in the editor, and not while
                                                ' InsideSlotty.
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso game.EditObj.InsideSlotty = False AndAlso (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0) AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0) Then
                                                    game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                    r.AddCommand(4, 44)
                                                    r.AddCommand(4, 25)
                                                    If (game.EditObj.ProdFlap = False) Then
                                                        r.AddCommand(4, 18)
                                                    End If
                                                End If
                                            End If
                                        ElseIf (game.EditObj.OrderType = 45) Then
                                            If (game.EditObj.UnitSelected > -1) Then
                                                If (game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True) Then
                                                    game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                    r.AddCommand(4, 44)
                                                    r.AddCommand(4, 61)
                                                    r.AddCommand(4, 18)
                                                End If
                                            End If

                                        ElseIf (game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) Then
                                            ' Transfer orders 18 and 49 take the clicked hex as
                                            ' target once both the order unit and the target unit
                                            ' are chosen. Otherwise only redraws are asked for.
                                            If (game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1) Then
                                                game.EditObj.TargetX = game.SelectX
                                                game.EditObj.TargetY = game.SelectY
                                                r.AddCommand(4, 35)
                                            Else
                                                r.AddCommand(4, 44)
                                                r.AddCommand(4, 20)
                                                r.AddCommand(4, 18)
                                                r.AddCommand(4, 66)
                                            End If

                                        ElseIf (game.EditObj.OrderType = 7 Or game.EditObj.OrderType = 44) Then
                                            ' OrderType 7 and 44 need a hex on map 0 owned by the
                                            ' mover or an ally. Otherwise the order is cancelled.
                                            If (game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime, False) = True) Then
                                                ' The clicked hex becomes the order hex, and each of
                                                ' the two orders sends its own command.
                                                game.EditObj.OrderX = game.SelectX
                                                game.EditObj.OrderY = game.SelectY
                                                If (game.EditObj.OrderType = 7) Then
                                                    r.AddCommand(4, 88)
                                                End If
                                                If (game.EditObj.OrderType = 44) Then
                                                    r.AddCommand(4, 89)
                                                End If
                                            Else
                                                game.EditObj.OrderType = 0
                                                r.AddCommand(4, 12)
                                                r.AddCommand(1, 5)
                                                r.AddCommand(4, 67)
                                                r.AddCommand(2, 69)
                                                r.AddCommand(4, 68)
                                                r.AddCommand(4, 9)
                                            End If


                                        ElseIf (game.EditObj.OrderType = 34) Then
                                            r.AddCommand(4, 44)
                                            r.AddCommand(4, 20)
                                            r.AddCommand(4, 66)

                                        ElseIf (game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42) Then
                                            r.AddCommand(4, 68)
                                            r.AddCommand(4, 69)
                                            r.AddCommand(4, 67)
                                            r.AddCommand(4, 9)
                                        ElseIf (game.EditObj.OrderType = 20) Then
                                            r.AddCommand(4, 68)
                                            r.AddCommand(4, 69)
                                            r.AddCommand(4, 67)
                                            r.AddCommand(4, 9)
                                        ElseIf (game.EditObj.OrderType = 21) Then
                                            r.AddCommand(4, 68)
                                            r.AddCommand(4, 69)
                                            r.AddCommand(4, 67)
                                            r.AddCommand(4, 9)
                                        ElseIf (game.EditObj.OrderType = 4) Then
                                            r.AddCommand(4, 44)
                                            r.AddCommand(4, 20)
                                            r.AddCommand(4, 18)
                                            r.AddCommand(4, 66)
                                        ElseIf (game.EditObj.OrderType = 5) Then
                                            r.AddCommand(4, 44)
                                            r.AddCommand(4, 20)
                                        End If
                                    End If
                                Else
                                    ' Same supply-path toggle as for a left click: a new hex
                                    ' traces its path, the same hex again clears it.
                                    If (game.EditObj.LayerSupplyOn = True) Then
                                        If (game.EditObj.RightClickX <> game.SelectX Or game.EditObj.RightCLickY <> game.SelectY Or game.EditObj.RightClickMap <> game.EditObj.MapSelected) Then

                                            game.EditObj.SupplyPath = New CoordList
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected
                                            tempx = game.EditObj.RightClickX
                                            tempy = game.EditObj.RightCLickY
                                            tempress = game.EditObj.RightClickMap
                                            Do While (game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).onmap = True)
                                                game.EditObj.SupplyPath.AddCoord(tempx, tempy, tempress)
                                                tempx2 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).x
                                                tempy2 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).y
                                                t3 = game.EditObj.TempSupCameFrom(tempress).Value(tempx, tempy).map
                                                tempx = tempx2
                                                tempy = tempy2
                                                tempress = t3
                                            Loop
                                        Else

                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                        End If

                                        r.AddCommand(4, 18)
                                        r.AddCommand(4, 20)
                                        r.AddCommand(4, 44)
                                        r.AddCommand(4, 12)
                                    ElseIf ((game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26) And game.Data.RuleVar(839) = 0) Then
                                        ' With RuleVar(839) not 0, a right click without an order
                                        ' adds no commands here. The final block still adds its
                                        ' own.
                                        r.AddCommand(4, 18)
                                        r.AddCommand(4, 20)
                                        r.AddCommand(4, 44)
                                    End If
                                End If
                                ' Without a permanent overlay only the old and new selected hexes
                                ' are repainted, plus the six neighbours for the editor landscape
                                ' pencil. With a permanent overlay the whole map is painted.
                                If (game.Data.PermanentOverlayUse = False) Then
                                    ' DrawLayersAndSuch runs before the single-hex paints, so the
                                    ' overlays match the new selection when those hexes are drawn.
                                    DrawLayersAndSuch()
                                    SubPartList(t).PaintCoordinate(Nothing, tempx2, tempy2, tempm, 255, Nothing)
                                    SubPartList(t).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255, Nothing)
                                    If (game.Data.Round = 0 And game.EditObj.PencilType = 1) Then
                                        For t3 = 1 To 6
                                            Dim tempNb As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, t3)
                                            If (tempNb.onmap = True) Then
                                                SubPartList(t).PaintCoordinate(Nothing, tempNb.x, tempNb.y, tempNb.map, 255, Nothing)
                                            End If
                                        Next t3
                                    End If

                                Else
                                    game.EditObj.TempCoordList = New CoordList
                                    SubPartList(t).Paint()
                                End If
                                ' Every click that gets this far returns flagged, with a last
                                ' command set chosen by RuleVar(839).
                                r.SetFlag(True)
                                If (game.Data.RuleVar(839) = 0) Then
                                    r.AddCommand(4, 66)
                                Else
                                    r.AddCommand(4, 67)
                                    r.AddCommand(4, 9)
                                End If

                                Return r
                            End If


                        Case Else
                    End Select
                End If
            Next
            ' No map hex was hit, or a branch left the Select early with Exit Select. The result
            ' is unflagged.
            r.SetFlag(False)

            Return r
        Else
            r.SetFlag(False)
            Return r
        End If

    End Function

    ''' <summary>
    ''' Recomputes range overlays when the selection changed (OldUnit against UnitSelected) and
    ''' repaints. Returns True when the whole map was repainted. Otherwise it repaints only hexes of
    ''' related units and returns False.
    ''' </summary>
    Public Function DrawLayersAndSuch() As Boolean
        'optimize paint drawing
        Dim refresh As Boolean = False
        ' tempx and tempy are never assigned in this method, so they stay 0 and the paints below
        ' use SubPartList(0) and map 0.
        Dim tempx, tempy, t, t1, t2, t3 As Integer
        Dim tx, ty As Integer

        ' With LOS rules on, LOS from the selected unit is computed and copied, so the air range
        ' overlay keeps it after TempLos is reused.
        If (game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 And game.EditObj.UnitSelected > -1) Then
            game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False)
            game.EditObj.airRangeTempLos = game.EditObj.TempLos(0).Clone
            game.EditObj.airRangeMaxObstruct = game.EditObj.TempObstruct(0).Clone
        End If

        ' Air range branch, used while no order is active. The old unit's overlay is cleared first
        ' and the new one built second, and refresh records that a full repaint is due.
        If (game.EditObj.ShowAirRange = True And game.EditObj.OrderType = 0) Then

            ' The old selection's range overlay is cleared before the new one is drawn. Air
            ' overlays are cleared only for units of the current regime.
            If (game.EditObj.OldUnit > -1 AndAlso game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
                If (game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OldUnit) = True) Then
                    If (game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime) Then
                        game.HandyFunctionsObj.RedimTempValue(9999)
                        refresh = True
                    End If
                ElseIf (game.Data.RuleVar(419) > 0) Then
                    game.HandyFunctionsObj.RedimTempValue(9999)

                    game.HandyFunctionsObj.RedimTempValue2(0)

                    refresh = True
                ElseIf (game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.OldUnit, game.Data) = True) Then

                    game.HandyFunctionsObj.RedimTempValue(9999)
                    refresh = True
                End If
            End If

            ' Only a change of selection to a unit of the moving regime builds a new overlay.
            ' Selecting a unit of another regime while LOS rules are on still asks for a repaint.
            If (game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
                If (game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then

                    If (game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected) = True) Then
                        ' t1 is the readiness above the RuleVar(147) multiple. Readiness 80 with a
                        ' factor of 1.5 gives 120 - 80 = 40. The range prediction runs only while
                        ' readiness minus t1 stays above 0, which holds for factors below 2. A
                        ' factor of 2 or more draws no air range.
                        t1 = Int(game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) * game.Data.RuleVar(147)) - game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True)

                        ' TempValue is reset to 9999 before the prediction, so hexes the
                        ' prediction does not reach keep the no-reach value.
                        game.HandyFunctionsObj.RedimTempValue(9999)


                        If (game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) - t1 > 0) Then
                            game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, False, False, True, False, True, t1, False, False, False, False, False, True, False, -1, False, False)

                            refresh = True
                        End If
                    ElseIf (game.Data.RuleVar(419) > 0) Then
                        refresh = True
                    ElseIf (game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.UnitSelected, game.Data) = True) Then


                        ' Artillery range overlay: TempValue is 9999 everywhere except the hexes
                        ' CanDoArtAttack accepts, which get 0.
                        t = game.HandyFunctionsObj.GetUnitBestArtRange(game.EditObj.UnitSelected, game.Data) + 1
                        game.HandyFunctionsObj.RedimTempValue(9999)
                        For tx = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - t) To Math.Min(game.Data.MapObj(0).MapWidth, tx + game.Data.UnitObj(game.EditObj.UnitSelected).X + t)
                            For ty = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - t) To Math.Min(game.Data.MapObj(0).MapHeight, tx + game.Data.UnitObj(game.EditObj.UnitSelected).Y + t)
                                Dim coor As New Coordinate
                                coor.onmap = True
                                coor.x = tx
                                coor.y = ty
                                If (game.HandyFunctionsObj.CanDoArtAttack(game.EditObj.UnitSelected, coor, False) = True) Then

                                    game.EditObj.TempValue(0).Value(tx, ty) = 0
                                End If
                            Next ty
                        Next tx
                        refresh = True
                    End If
                Else
                    If (game.Data.RuleVar(419) > 0) Then
                        refresh = True
                    End If
                End If
            End If
        ElseIf (game.EditObj.ShowAirRange = True And game.EditObj.OrderType > 0) Then
            If (game.Data.RuleVar(419) > 0) Then
                refresh = True
            End If
        ElseIf (game.EditObj.ShowArtRange = True And game.EditObj.OrderType = 0 And game.EditObj.udsUnitOrderMode = 0) Then
            ' Artillery overlay without the air overlay. It is recomputed only on a selection
            ' change, and only with no order and no unit order mode.
            If (game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
                If (game.EditObj.UnitSelected > -1) Then
                    If (game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.UnitSelected, game.Data) = True) Then
                        t = game.HandyFunctionsObj.GetUnitBestArtRange(game.EditObj.UnitSelected, game.Data) + 1
                        game.HandyFunctionsObj.RedimTempValue(9999)
                        For tx = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - t) To Math.Min(game.Data.MapObj(0).MapWidth, tx + game.Data.UnitObj(game.EditObj.UnitSelected).X + t)
                            For ty = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - t) To Math.Min(game.Data.MapObj(0).MapHeight, tx + game.Data.UnitObj(game.EditObj.UnitSelected).Y + t)
                                Dim coor As New Coordinate
                                coor.onmap = True
                                coor.x = tx
                                coor.y = ty
                                If (game.HandyFunctionsObj.CanDoArtAttack(game.EditObj.UnitSelected, coor, False) = True) Then
                                    game.EditObj.TempValue(0).Value(tx, ty) = 0
                                End If
                            Next ty
                        Next tx
                        refresh = True
                    Else
                        ' A selected unit without artillery clears the overlay to 9999. A cleared
                        ' selection does the same just below.
                        game.HandyFunctionsObj.RedimTempValue(9999)
                        refresh = True
                    End If
                Else
                    game.HandyFunctionsObj.RedimTempValue(9999)
                    refresh = True
                End If

            End If
        ElseIf (game.EditObj.ShowArtRange = True And (game.EditObj.OrderType > 0 Or game.EditObj.udsUnitOrderMode > 0)) Then
            ' While an order or unit order mode is active, the artillery overlay is cleared.
            game.HandyFunctionsObj.RedimTempValue(9999)
            refresh = True
        End If
        If (game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
            If (game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then
                game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected)
            End If
        End If
        ' The LIS range overlay is kept in TempValue4, apart from the move and order overlays in
        ' TempValue.
        If (game.EditObj.ShowLISRange = True And game.Data.RuleVar(403) > 0) Then
            If (game.EditObj.OldUnit > -1 AndAlso game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
                ' Only an old unit of the moving regime clears TempValue4.
                If (game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime) Then
                    game.HandyFunctionsObj.RedimTempValue4(9999)
                    refresh = True
                End If
            End If
            If (game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected) Then
                If (game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then
                    t = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                    If (t > -1) Then
                        ' Historical values 72 and 71 give t3 and t2. A unit without a historical
                        ' unit (t = -1) gets no LIS overlay and does not ask for a repaint.
                        t3 = game.Data.HistoricalUnitObj(t).GiveHisVarValue(72)
                        t2 = game.Data.HistoricalUnitObj(t).GiveHisVarValue(71)
                        If (t2 > 0) Then
                            ' TempValue is saved because MakeMovePrediction2 writes into it. It is
                            ' put back hex by hex in the loop below, so the move or order overlay
                            ' survives.
                            Dim savedTempValue(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
                            For tx = 0 To game.Data.MapObj(0).MapWidth
                                For ty = 0 To game.Data.MapObj(0).MapHeight
                                    savedTempValue(tx, ty) = game.EditObj.TempValue(0).Value(tx, ty)
                                Next
                            Next
                            ' MakeMovePrediction2 gets the regime, t3, 0, 2 x t2 and the unit's
                            ' hex. Its costs are read back from TempValue in the loop below.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, t3, 0, t2 * 2, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, , False, True, False, False, False, True, True)
                            For tx = 0 To game.Data.MapObj(0).MapWidth
                                For ty = 0 To game.Data.MapObj(0).MapHeight
                                    ' The LIS overlay uses t2 from historical value 71, with the
                                    ' prediction run to 2 x t2. For t2 = 10: cost 7 gives 0, cost
                                    ' 15 gives 5, and cost 20 or more gives 9999.
                                    If (game.EditObj.TempValue(0).Value(tx, ty) <= t2) Then
                                        game.EditObj.TempValue4(0).Value(tx, ty) = 0
                                    ElseIf (game.EditObj.TempValue(0).Value(tx, ty) < t2 * 2) Then
                                        game.EditObj.TempValue4(0).Value(tx, ty) = game.EditObj.TempValue(0).Value(tx, ty) - t2
                                    Else
                                        game.EditObj.TempValue4(0).Value(tx, ty) = 9999
                                    End If
                                    game.EditObj.TempValue(0).Value(tx, ty) = savedTempValue(tx, ty)
                                Next
                            Next
                        Else
                            ' A historical value 71 of 0 or below gives no LIS range, so
                            ' TempValue4 is reset to 9999.
                            game.HandyFunctionsObj.RedimTempValue4(9999)

                        End If
                        refresh = True
                    End If
                End If
            End If
        End If

        ' HQ power needs only a full repaint, and only when an HQ of the moving regime gains or
        ' loses the selection.
        If (game.EditObj.ShowHQPower = True) Then
            If (game.EditObj.UnitSelected <> game.EditObj.OldUnit) Then
                If (game.EditObj.OldUnit > -1) Then
                    If (game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime) Then
                        If (game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = True) Then
                            refresh = True
                        End If
                    End If
                End If

                If (game.EditObj.UnitSelected > -1) Then
                    If (game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then
                        If (game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True) Then
                            refresh = True
                        End If
                    End If
                End If
            End If
        End If

        ' A full repaint already covers related units, so the per-hex repaints below run only
        ' without one.
        If (refresh = True) Then
            game.EditObj.TempCoordList = New CoordList
            SubPartList(tempx).Paint()
        Else
            If (game.EditObj.ShowSameHistorical = True) Then
                ' Product 7 highlights units under the same HQ. Other products highlight units of
                ' the same historical unit, or of the same HQ when RuleVar(976) = 1. Old and new
                ' selections are both repainted so the old highlight goes away.
                If (game.Data.Product = 7) Then
                    'check parent stuff
                    If (game.EditObj.OldUnit > -1 AndAlso game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = False) Then
                        For t = 0 To game.Data.UnitCounter
                            ' For the old unit, the non-HQ units with the same HQ and the HQ
                            ' itself are repainted.
                            If ((game.Data.UnitObj(t).IsHQ = False And game.Data.UnitObj(t).HQ = game.Data.UnitObj(game.EditObj.OldUnit).HQ) Or game.Data.UnitObj(game.EditObj.OldUnit).HQ = t) Then
                                ' Only placed (X above -1) real (PreDef -1) units are repainted.
                                ' Every highlight loop here uses this filter.
                                If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                    SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                End If
                            End If
                        Next

                    End If
                    ' For the new selection, the other units are not filtered by IsHQ: every unit
                    ' with the same HQ value, and the HQ itself, is repainted. This Product 7
                    ' block runs whether or not the selection changed.
                    If (game.EditObj.UnitSelected > -1) Then
                        If (game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False) Then
                            For t = 0 To game.Data.UnitCounter
                                If (game.Data.UnitObj(t).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = t) Then
                                    If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                        SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                    End If
                                End If
                            Next

                        End If
                    End If
                Else
                    ' Outside Product 7, the highlights are repainted only when the selection
                    ' changed.
                    If (game.EditObj.UnitSelected <> game.EditObj.OldUnit) Then
                        If (game.EditObj.OldUnit > -1) Then
                            If (game.EditObj.OldUnit > -1 AndAlso game.Data.UnitObj(game.EditObj.OldUnit).Historical > -1) Then
                                For t = 0 To game.Data.UnitCounter
                                    If (game.Data.RuleVar(976) = 1) Then
                                        If (game.Data.UnitObj(t).HQ = game.Data.UnitObj(game.EditObj.OldUnit).HQ Or game.Data.UnitObj(game.EditObj.OldUnit).HQ = t) Then
                                            If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                                SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                            End If
                                        End If
                                    Else
                                        If game.Data.UnitObj(t).Historical = game.Data.UnitObj(game.EditObj.OldUnit).Historical Then
                                            If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                                SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                            End If
                                        End If
                                    End If
                                Next t
                            End If
                        End If
                        If (game.EditObj.UnitSelected > -1) Then
                            If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                For t = 0 To game.Data.UnitCounter
                                    If (game.Data.RuleVar(976) = 1) Then
                                        If (game.Data.UnitObj(t).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = t) Then
                                            If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                                SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                            End If
                                        End If
                                    Else
                                        If game.Data.UnitObj(t).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                                            If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                                SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                            End If
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
            ' When an HQ gains or loses the selection, the units under it are repainted.
            If (game.EditObj.ShowUnderHQ = True) Then

                ' The units of both the HQ that lost the selection and the HQ that gained it are
                ' repainted.
                If (game.EditObj.UnitSelected <> game.EditObj.OldUnit) Then
                    If (game.EditObj.OldUnit > -1) Then
                        If (game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = True) Then
                            For t = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(t).HQ = game.EditObj.OldUnit Then
                                    If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                        SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                    End If
                                End If
                            Next
                        End If
                    End If
                    If (game.EditObj.UnitSelected > -1) Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            For t = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(t).HQ = game.EditObj.UnitSelected Then
                                    If (game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1) Then
                                        SubPartList(tempx).PaintCoordinate(Nothing, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, tempy, 255, Nothing)

                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
        ' True means the whole map was painted. False means only single hexes were repainted, or
        ' none at all.
        Return refresh

    End Function

    ''' <summary>
    ''' Draws the path from the order unit to the hex under the mouse (RuleVar(540) = 1, play only).
    ''' The repaint list is swapped for just the old and new path hexes, the map is painted, and the
    ''' list is put back. Returns True when it painted.
    ''' </summary>
    Public Function CheckMovePath(ByVal subpartMapSlot As Integer) As Boolean
        If (game.Data.RuleVar(540) = 1 And game.Data.Round > 0) Then

            Dim tempclist As CoordList
            tempclist = New CoordList
            Dim change As Boolean

            ' MouseOverX -1 means no hex has been hovered yet. Nothing is drawn or erased, and
            ' False is returned.
            If (game.EditObj.MouseOverX > -1) Then
                ' A path is shown in these cases: moves within reach (TempValue below 999), every
                ' single move in SubProduct 1 or higher, OrderType 36 within reach, and transfers
                ' where TempValue covers the unit's weight. There is never a path without an order
                ' unit.
                If ((game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999) Then
                    change = True
                End If
                ' In SubProduct 1 or higher, OrderType 1 shows a path for any hovered hex, even
                ' one out of reach.
                If (game.EditObj.OrderType = 1 And game.Data.SubProduct >= 1) Then
                    change = True
                End If

                If (game.EditObj.OrderType = 36 And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999) Then
                    change = True
                End If
                If (game.EditObj.OrderUnit > -1 AndAlso ((game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) >= game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit))) Then
                    change = True
                End If
                If (game.EditObj.OrderUnit = -1) Then
                    change = False
                End If
                If (change = True) Then

                    If (game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1) Then
                        ' The path is rebuilt only when the hovered hex or the selected unit
                        ' changed, or when no path is drawn yet. This keeps mouse moves inside one
                        ' hex from repainting.
                        If ((lastUnitSelected = game.EditObj.UnitSelected And lastMouseOverX = game.EditObj.MouseOverX And lastMouseOverY = game.EditObj.MouseOverY) = False) Or game.EditObj.mouseOverActive = False Then
                            'coord list
                            tempclist = game.EditObj.TempCoordList
                            game.EditObj.TempCoordList = New CoordList

                            'these lines draw the old mouseoverline
                            If (game.EditObj.mouseOverActive = True) Then

                                ' The old path hexes go into the repaint list so the previous line
                                ' is erased in the same paint.
                                game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)
                                ' Every group member's path is erased, for members 0 up to
                                ' tempGroupMoveCounter. A counter of -1 means there are none.
                                For t = 0 To game.EditObj.tempGroupMoveCounter
                                    If (Not IsNothing(game.EditObj.tempGroupMovePath(t))) Then
                                        game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(t))
                                    End If

                                Next

                            End If
                            ' The main path is rebuilt from scratch for the hovered hex.
                            game.EditObj.TempMovePathList = New CoordList

                            Dim tempc2 As Coordinate
                            tempc2.onmap = True
                            tempc2.x = game.EditObj.MouseOverX
                            tempc2.y = game.EditObj.MouseOverY

                            Dim t4 As Integer


                            ' Walks TempCameFrom back from the hovered hex until a coordinate with
                            ' onmap False. The chain must end, or this loop does not.
                            While (tempc2.onmap = True)
                                ' The path is listed from the hovered hex backwards along
                                ' TempCameFrom.
                                game.EditObj.TempMovePathList.AddCoord(tempc2.x, tempc2.y, tempc2.map)
                                tempc2 = game.EditObj.TempCameFrom(0).Value(tempc2.x, tempc2.y)
                            End While
                            game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)


                            ' Group paths are built only when RuleVar(459) is above 0, in Product
                            ' 6 or later.
                            If (game.Data.RuleVar(459) > 0 And game.Data.Product >= 6) Then

                                ' Each group member's path uses its own came-from list. In the
                                ' slot for a hex, data1 and data2 hold the previous hex, and data1
                                ' = -1 ends the path. A hex missing from the list also ends it.
                                For t = 0 To game.EditObj.tempGroupMoveCounter
                                    ' Each member's path list is replaced. A member without a
                                    ' came-from list keeps an empty one.
                                    game.EditObj.tempGroupMovePath(t) = New CoordList
                                    If (IsNothing(game.EditObj.tempGroupMoveCameFrom(t)) = False) Then
                                        tempc2.x = game.EditObj.MouseOverX
                                        tempc2.y = game.EditObj.MouseOverY

                                        tempc2.onmap = True


                                        While (tempc2.onmap = True)

                                            game.EditObj.tempGroupMovePath(t).AddCoord(tempc2.x, tempc2.y, tempc2.map)

                                            t4 = game.EditObj.tempGroupMoveCameFrom(t).FindSlot(tempc2.x, tempc2.y)

                                            If (t4 > -1) Then
                                                If (game.EditObj.tempGroupMoveCameFrom(t).Coord(t4).data1 > -1) Then
                                                    tempc2.onmap = True
                                                    tempc2.x = game.EditObj.tempGroupMoveCameFrom(t).Coord(t4).data1
                                                    tempc2.y = game.EditObj.tempGroupMoveCameFrom(t).Coord(t4).data2
                                                Else
                                                    tempc2.onmap = False

                                                End If

                                            Else
                                                tempc2.onmap = False

                                            End If

                                        End While

                                        game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(t))
                                    End If
                                Next
                            End If
                            ' The path is now drawn, and the three last-values record what it was
                            ' drawn for, so the next call can skip an unchanged hover.
                            game.EditObj.mouseOverActive = True

                            lastMouseOverY = game.EditObj.MouseOverY
                            lastMouseOverX = game.EditObj.MouseOverX
                            lastUnitSelected = game.EditObj.UnitSelected

                            ' -1 is not a subpart index, so subpart 0 is painted instead.
                            If (subpartMapSlot = -1) Then
                                subpartMapSlot = 0
                            End If

                            SubPartList(subpartMapSlot).Paint()
                            game.EditObj.TempCoordList = tempclist


                            ' In unit order mode 36, every path change runs the event numbered by
                            ' RuleVar(703).
                            If (game.EditObj.udsUnitOrderMode = 36) Then
                                Dim t5 As Integer = Val(game.Data.RuleVar(703))
                                game.EventRelatedObj.DoCheckSpecificEvent(t5, 0, 0, 0, 0, 0, 0, 0, 0)
                            End If

                            Return True
                        End If

                    End If
                Else
                    ' No path should show but one is drawn. Its hexes are repainted to erase it,
                    ' and the group path lists are emptied.
                    If (game.EditObj.mouseOverActive = True) Then

                        tempclist = game.EditObj.TempCoordList
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.mouseOverActive = False

                        game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                        For t = 0 To game.EditObj.tempGroupMoveCounter
                            If (Not IsNothing(game.EditObj.tempGroupMovePath(t))) Then
                                game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(t))
                                game.EditObj.tempGroupMovePath(t) = New CoordList
                            End If

                        Next

                        game.EditObj.TempMovePathList = New CoordList
                        SubPartList(subpartMapSlot).Paint()
                        game.EditObj.TempCoordList = tempclist

                        Return True
                    End If
                End If
            End If

        End If

        ' False means nothing was painted. Either the rule or the round did not allow a path, no
        ' hex was hovered, or the hover had not changed.
        Return False
    End Function

    ''' <summary>
    ''' Tracks the hovered hex, keeps the move path up to date through CheckMovePath, and writes a
    ''' description of the hex into CurrentDescript. With no order, it names the hex, its owner and
    ''' the per-turn losses, or gives the supply status when the supply layer is on. During a move
    ''' it gives move and fuel costs. For orders 35 and 36 it explains the bridge and road options.
    ''' The flag is set only when a path was repainted.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tempx, tempy As Integer
        Dim t5 As Integer
        Dim refresh As Boolean
        Dim r As New WindowReturnClass

        ' Hover is ignored while a delegate waits or has a run request.
        If (game.delegateWait = True Or game.delegateRunRequest = True) Then
            r.SetFlag(False)
            r.SetOverlay(False)
            Return r
        End If

        ' The old text is kept so the description panel is redrawn only when it changed.
        Dim lastDescript As String = game.EditObj.CurrentDescript
        Dim tempstr As String

        If (SubPartCounter > -1) Then
            For t = 0 To SubPartCounter
                If (x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) And y > SubPartY(t) And y < SubPartY(t) + SubPartH(t)) Then
                    Select Case SubPartID(t)
                        Case MapId

                            Dim c As Coordinate
                            c = SubPartList(t).ClickMap(x - SubPartX(t), y - SubPartY(t))
                            If (c.onmap = True) Then
                                game.EditObj.MouseOverX = c.x
                                game.EditObj.MouseOverY = c.y
                                ' CheckMovePath gets the subpart index t, so it paints the map
                                ' part. Its True result is carried into the flag at the end.
                                If (CheckMovePath(t) = True) Then
                                    refresh = True

                                End If

                                ' The description depends on OrderType. 0 describes the hex, 1 and
                                ' 48 give move costs during play, 35 and 36 describe bridge and
                                ' road work, and 26 has a fixed text.
                                If (game.EditObj.OrderType = 0) Then
                                    If (game.EditObj.LayerSupplyOn = False) Then
                                        tempstr = game.HandyFunctionsObj.GetHexName(c.x, c.y, c.map)
                                        ' Str puts a space before a positive number, so each
                                        ' coordinate is trimmed. x 12 and y 7 give "(12,7)".
                                        tempstr = tempstr & "(" & Trim(Str(c.x)) & "," & Trim(Str(c.y)) & ")"

                                        ' Regime -1 reads as unoccupied territory. Any other value
                                        ' shows that regime's name.
                                        If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).Regime = -1) Then
                                            tempstr = tempstr & " - Unoccupied Territory"
                                        Else
                                            tempstr = tempstr & " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).Regime).Name
                                        End If
                                        ' HideAS hides the per-hex loss and battle statistics.
                                        ' They are shown only in play.
                                        If (game.EditObj.HideAS = False And game.Data.Round > 0) Then
                                            tempx = c.x
                                            tempy = c.y
                                            ' Each statistic is appended only when it is above 0,
                                            ' always in this fixed order.
                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyLost(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyLost(game.Data.Turn)
                                                tempstr = tempstr & ", SupplyLost = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsLost(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsLost(game.Data.Turn)
                                                tempstr = tempstr & ", PowerPtsLost = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyKilled(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyKilled(game.Data.Turn)
                                                tempstr = tempstr & ", SupplyKilled = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsKilled(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsKilled(game.Data.Turn)
                                                tempstr = tempstr & ", PowerPtsKilled = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStack(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStack(game.Data.Turn)
                                                tempstr = tempstr & ", BattleStack = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStackArt(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStackArt(game.Data.Turn)
                                                tempstr = tempstr & ", BattleStackArt = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStackAir(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).BattleStackAir(game.Data.Turn)
                                                tempstr = tempstr & ", BattleStackAir = " & Trim(Str(t))
                                            End If
                                        End If

                                        game.EditObj.CurrentDescript = tempstr
                                    Else
                                        ' The text shows the hex's TempSup value against
                                        ' RuleVar(3). A value of 14 with RuleVar(3) at 40 reads
                                        ' "14ap/40".
                                        tempstr = Trim(Str(game.EditObj.TempSup(c.map).Value(c.x, c.y))) & "ap" & "/"

                                        tempstr = tempstr & Trim(Str(game.Data.RuleVar(3)))

                                        Dim temps As String
                                        temps = ""
                                        ' Penalty thresholds are checked in rising order, and each
                                        ' later match overwrites the text, so it names the highest
                                        ' threshold passed. With thresholds 10, 20, 30 and a limit
                                        ' of 40, a value of 25 reads 50%.
                                        If (game.EditObj.TempSup(c.map).Value(c.x, c.y) > game.Data.RuleVar(51)) Then
                                            temps = ", 25% supply penalty"
                                        End If
                                        If (game.EditObj.TempSup(c.map).Value(c.x, c.y) > game.Data.RuleVar(52)) Then
                                            temps = ", 50% supply penalty"
                                        End If
                                        If (game.EditObj.TempSup(c.map).Value(c.x, c.y) > game.Data.RuleVar(53)) Then
                                            temps = ", 75% supply penalty"
                                        End If
                                        If (game.EditObj.TempSup(c.map).Value(c.x, c.y) > game.Data.RuleVar(3)) Then
                                            temps = ", No supply"
                                        End If

                                        ' Sea hexes get no supply text.
                                        If (game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).IsSea = True) Then
                                            tempstr = "Sea."
                                            temps = ""
                                        End If

                                        game.EditObj.CurrentDescript = tempstr & temps
                                        tempx = c.x
                                        tempy = c.y
                                        If (game.Data.Round > 0) Then
                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyLost(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", SupplyLost = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsLost(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", PowerPtsLost = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyKilled(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SupplyKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", SupplyKilled = " & Trim(Str(t))
                                            End If

                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsKilled(game.Data.Turn) > 0) Then
                                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).PowerPointsKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", PowerPtsKilled = " & Trim(Str(t))
                                            End If


                                            ' The supply-path hint is appended only during play.
                                            game.EditObj.CurrentDescript &= ", Right click a hex to see supply path"
                                        End If
                                    End If
                                    If (game.Data.Round > 0) Then
                                        ' Shrouded hexes replace the whole text during play.
                                        If (game.Data.ShrowdOn = True And game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y)(game.Data.Turn) < 1) Then
                                            game.EditObj.CurrentDescript = "Shrouded..."
                                        End If
                                    End If

                                ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then

                                    ' During a move or group move in play, the text comes from the
                                    ' reach data the preview left behind: TempValue, TempValue2,
                                    ' the special arrays and TempString.
                                    If (game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1) Then
                                        ' TempValue below 9999 marks a reachable hex and shows its
                                        ' move cost. Otherwise TempValue2 gives the cost of a hex
                                        ' that cannot be reached.
                                        If (game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999) Then
                                            game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            ' TempValueSpecial2 holds the fuel cost, which is
                                            ' shown only when it is above 0.
                                            t5 = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)

                                            If (t5 > 0) Then
                                                game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(t5)
                                            End If

                                        ElseIf (game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999) Then
                                            ' A TempValue2 of 0 or below still counts as under
                                            ' 9999, but it gives only the plain "Impossible to
                                            ' move here." text.
                                            If (game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0) Then

                                                ' For an adjacent hex in Product 6 with RuleVar(472)
                                                ' > 0, the text also names the reserve AP gained by
                                                ' not moving.
                                                If (game.Data.Product = 6 And game.EditObj.OrderUnit > -1 And CInt(game.Data.RuleVar(472)) > 0) Then
                                                    If (game.HandyFunctionsObj.Distance(game.EditObj.MouseOverX, game.EditObj.MouseOverY, 0, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, 0) = 1) Then
                                                        game.EditObj.CurrentDescript = "Impossible. Move Cost = " & game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY).ToString & "; Not moving at all is +" & CInt(game.Data.RuleVar(472)).ToString & " Reserve AP next turn."
                                                    Else
                                                        game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY).ToString
                                                    End If
                                                Else
                                                    game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY).ToString
                                                End If


                                            Else
                                                game.EditObj.CurrentDescript = "Impossible to move here."
                                            End If
                                            ' TempValueSpecial = 1 marks a hex out of reach for
                                            ' lack of fuel and replaces the message.
                                            If (game.EditObj.TempValueSpecial(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) = 1) Then
                                                game.EditObj.CurrentDescript = "Impossible to move here because not enough Fuel."
                                            End If
                                            t = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)

                                            If (t > 0) Then
                                                game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(t)

                                            End If
                                        Else
                                            game.EditObj.CurrentDescript = "Impossible to move here. "
                                            t5 = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            If (t5 > 0) Then
                                                game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(t5)

                                            End If
                                        End If
                                        ' A per-hex TempString, when set, replaces the text. The
                                        ' coordinates are added in front last.
                                        If (Not IsNothing(game.EditObj.TempString(0))) Then
                                            If (Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0) Then
                                                game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            End If
                                        End If
                                        ' The coordinates are put in front even when TempString
                                        ' replaced the text. With MouseOverX 5 and MouseOverY 9,
                                        ' the text starts with "(5,9) ".
                                        game.EditObj.CurrentDescript = "(" & game.EditObj.MouseOverX.ToString & "," & game.EditObj.MouseOverY.ToString & ") " & game.EditObj.CurrentDescript
                                    End If

                                Else
                                    If (game.EditObj.OrderType = 35) Then
                                        ' "To far away." stays when the hovered hex does not
                                        ' border the order hex.
                                        tempstr = "To far away."
                                        ' Blow bridge (35): HexFacing above 0 means the hex is
                                        ' next to the order hex. The text shows GetBlowBridgePts
                                        ' against RuleVar(7) times the river's bridge cost
                                        ' modifier.
                                        t = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, c.x, c.y, c.map)
                                        If (t > 0) Then
                                            ' HexFacing is 1-based, so t - 1 indexes the six side
                                            ' arrays.
                                            t = t - 1
                                            tempstr = "No river."
                                            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t) > -1) Then
                                                If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(t) = True) Then
                                                    tempx = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                    ' Example: RuleVar(7) at 20 and a BridgeCostModifier
                                                    ' of 1.5 give Int(30) = 30 as the second number.
                                                    tempy = Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier)
                                                    tempstr = "Unit has a chance of " & Str(tempx) & " : " & Str(tempy) & " to demolish this bridge. "
                                                Else
                                                    tempstr = "No bridge."
                                                End If
                                            End If
                                        End If
                                        ' Order 35 always returns here, unflagged and without
                                        ' overlay, after the description command.
                                        game.EditObj.CurrentDescript = tempstr
                                        If (game.Data.RuleVar(839) = 0) Then
                                            r.AddCommand(4, 29)
                                        Else
                                            r.AddCommand(4, 44)
                                        End If
                                        r.SetFlag(False)
                                        r.SetOverlay(False)
                                        Return r

                                    ElseIf (game.EditObj.OrderType = 26) Then
                                        game.EditObj.CurrentDescript = "The history map"
                                    ElseIf (game.EditObj.OrderType = 36) Then
                                        tempstr = "To far away."
                                        t = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, c.x, c.y, c.map)
                                        ' Bridge or road building (36) needs a neighbour of the
                                        ' order hex and enough AP to move there. RuleVar(32) = -1
                                        ' allows only bridges through CanConstructBridge. Any
                                        ' other value is the road type built.
                                        If (t > -1) Then
                                            Dim g As Integer
                                            ' The x of MoveApCostPreview's result is taken as the
                                            ' AP cost and compared with the unit's lowest AP.
                                            g = game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, c.x, c.y, c.map, False, False, False, False).x
                                            If (g <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit)) Then
                                                t = t - 1
                                                If (game.Data.RuleVar(32) = -1) Then
                                                    If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t) > -1 And game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, t)) Then
                                                        ' VB's Or evaluates both sides, so RegimeSlot is
                                                        ' read even when RuleVar(822) is -1. Math.Max(0,
                                                        ' ...) keeps that index valid. RuleVar(822) picks
                                                        ' the regime slot, with -1 meaning no resource
                                                        ' check. The amount needed is compared against
                                                        ' RuleVar(825) for bridges, 823 for roads and 824
                                                        ' for the alternative road.
                                                        If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825))) Then
                                                            ' Bridge EP cost = river BridgeCostModifier x bridge
                                                            ' 0 EPCost x landscape RoadCostModifier of the
                                                            ' target hex. For example, 2 x 10 x 1.5 = 30 EP,
                                                            ' shown only if the unit has at least that much EP.
                                                            If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit)) Then
                                                                tempstr = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"
                                                            Else
                                                                tempstr = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"
                                                            End If

                                                        Else
                                                            tempstr = "Not enough resources to build bridge."
                                                            If (game.Data.RuleVar(822) > -1) Then
                                                                ' The resource note names RuleVar(823) +
                                                                ' RuleVar(825) units of the regime slot named by
                                                                ' RuleVar(822).
                                                                tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                            End If

                                                        End If

                                                    Else
                                                        tempstr = "Not a suitable location for a bridge."


                                                    End If

                                                Else
                                                    ' Without the RuleVar(32) = -1 rule, a river side
                                                    ' without a bridge still gets a bridge offer. Any
                                                    ' other side is handled as a road.
                                                    If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t) > -1 And game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(t) = False) Then
                                                        If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825))) Then
                                                            If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit)) Then
                                                                tempstr = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"
                                                                If (game.Data.RuleVar(822) > -1) Then
                                                                    tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                                End If
                                                            Else
                                                                tempstr = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(t)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"

                                                            End If
                                                        Else
                                                            tempstr = "Not enough resources to build bridge."
                                                            If (game.Data.RuleVar(822) > -1) Then
                                                                tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                            End If

                                                        End If
                                                    Else
                                                        ' Road cost = EPCost of the road type x landscape
                                                        ' RoadCostModifier. A RoadType(t) of -1 means a new
                                                        ' road of type RuleVar(32). A road equal to
                                                        ' RuleVar(821) is the alternative road to build
                                                        ' over.
                                                        If (Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).CanBuildRoad) Then
                                                            tempstr = "You are not allowed to build roads on this landscape type"
                                                        ElseIf (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(t) = -1) Then
                                                            'no road yet
                                                            If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823))) Then

                                                                ' Road cost example: a road EPCost of 10 on a
                                                                ' landscape with RoadCostModifier 2 costs 20 EP. It
                                                                ' is shown as affordable only when the unit has at
                                                                ' least 20 EP.
                                                                If (game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit)) Then
                                                                    tempstr = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    If (game.Data.RuleVar(822) > -1) Then
                                                                        tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                                    End If
                                                                Else
                                                                    tempstr = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"

                                                                End If
                                                            Else
                                                                tempstr = "Not enough resources to construct road."
                                                                If (game.Data.RuleVar(822) > -1) Then
                                                                    tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                                End If

                                                            End If

                                                        ElseIf (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(t) = game.Data.RuleVar(821)) Then
                                                            'alternative road
                                                            If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824))) Then
                                                                If (game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit)) Then
                                                                    tempstr = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    If (game.Data.RuleVar(822) > -1) Then
                                                                        tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                                    End If
                                                                Else
                                                                    tempstr = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(c.x, c.y).LandscapeType).RoadCostModifier) & " EP"

                                                                End If

                                                            Else
                                                                tempstr = "Not enough resources to construct road."
                                                                If (game.Data.RuleVar(822) > -1) Then
                                                                    tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                                End If

                                                            End If
                                                        ElseIf (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(t) > -1 And Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(t) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1)) Then
                                                            ' Any other existing road on that side reads
                                                            ' "Already road/bridge here."
                                                            tempstr = "Already road/bridge here."
                                                        Else
                                                            tempstr = "Not enough resources to construct road."
                                                            If (game.Data.RuleVar(822) > -1) Then
                                                                tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))

                                                            End If

                                                        End If
                                                    End If
                                                End If


                                            Else
                                                ' The hex next to the order hex has to be reachable
                                                ' with the unit's lowest AP before any bridge or
                                                ' road details are shown.
                                                tempstr = "Not enough AP. "
                                            End If
                                        End If
                                        game.EditObj.CurrentDescript = tempstr
                                    End If
                                End If

                                ' With RuleVar(839) = 0 the description command is sent on every
                                ' move. Otherwise the panel is redrawn only when the text changed,
                                ' during an order or in the LOS view.
                                If (game.Data.RuleVar(839) = 0) Then
                                    r.AddCommand(4, 29)
                                ElseIf (lastDescript <> game.EditObj.CurrentDescript And game.EditObj.OrderType > 0) Then
                                    game.EditObj.PurelyOrderRedrawRefresh = False
                                    r.AddCommand(4, 68)
                                ElseIf (lastDescript <> game.EditObj.CurrentDescript And game.Data.Product >= 6 And game.Data.RuleVar(419) > 0) Then
                                    game.EditObj.PurelyOrderRedrawRefresh = False
                                    r.AddCommand(4, 68)
                                End If
                                r.SetFlag(refresh)
                                ' A redrawn path needs the map and the panels refreshed.
                                If (refresh = True) Then
                                    r.AddCommand(4, 67)
                                    game.EditObj.PurelyOrderRedrawRefresh = True
                                    r.AddCommand(4, 68)
                                    r.AddCommand(4, 9)
                                End If
                                Return r
                            End If

                            ' The mouse is over the map subpart but off the map. The path may
                            ' still need erasing.
                            If (CheckMovePath(t) = True) Then
                                refresh = True

                            End If
                        Case Else
                    End Select
                End If
            Next
            ' Only the map part is handled in the Select. The flag reports whether CheckMovePath
            ' repainted while the pointer was off the map.
            r.SetFlag(refresh)
            If (refresh = True) Then
                r.AddCommand(4, 67)
                game.EditObj.PurelyOrderRedrawRefresh = True
                r.AddCommand(4, 68)
                r.AddCommand(4, 9)
            End If
            Return r
        Else
            r.SetFlag(False)
            r.SetOverlay(False)
            Return r
        End If
    End Function

    ''' <summary>
    ''' Editor: adds a location of type PencilData1 at the selected hex. A people number is asked
    ''' for only on unowned hexes, and owned hexes take the owner's people. Returns -1 when
    ''' cancelled or invalid.
    ''' </summary>
    Public Function EditorPlaceLocation()
        Dim t, t2 As Integer
        Dim s As String

        If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
            s = InputBox("Give People # for town...", "Decisive Campaigns : East")
            ' An empty answer, which is also what Cancel gives, aborts before anything changes.
            If (s = "") Then
                Return -1
            End If
            ' Val reads the leading number, so "3 people" gives 3.
            t = Val(s)
            ' -1 and numbers above PeopleCounter are rejected.
            If (t = -1 Or t > game.Data.PeopleCounter) Then
                MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Decisive Campaigns : East")
                Return -1
            End If
        End If
        ' The hex's current name is offered as the default.
        Dim tstr As String = InputBox("Give Name for this location...", "Decisive Campaigns : East", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name)
        ' An empty name aborts before the location is added, and the landscape is not touched
        ' either.
        If (tstr = "") Then
            Return -1
        End If

        ' t2 keeps the hex owner. When it is -1, t holds the people number typed above.
        t2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        ' Location types with an OverdrawLTNr also change the hex's landscape and sprite.
        If (game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1) Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
        End If
        ' AddLoc appends, so the new location is index LocCounter. Its four production slots start
        ' empty (-1).
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        ' The hex points at the new location before its fields are filled, and LocCounter indexes
        ' it throughout.
        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter
        If (t2 > -1) Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(t2).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = t
        End If

        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1

        ' Structural points start at the type's full value. The new location therefore does not
        ' count as damaged in the test HandleMouseClick applies to air and naval moves.
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
        game.Data.LocObj(game.Data.LocCounter).Name = tstr

    End Function

    ''' <summary>
    ''' Flood-fills one hex lib var slot with code, starting at the selected hex on the selected
    ''' map. HandleMouseClick empties the repaint list and calls DoRefresh afterwards.
    ''' </summary>
    Public Function hexLibVarFill(ByVal slot As Integer, ByVal code As Integer)
        Dim tempx, tempy As Integer
        Dim tempDir As Integer
        Dim changes As Integer
        Dim tempLevel As Integer
        ' Unvisited cells hold Nothing, which compares equal to 0 in the neighbour test below. The
        ' start hex gets level 1. The array is sized from the selected map, and
        ' HexNeighbourSameMap stays on that map, so neighbour indices fit the array.
        Dim artarray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim hiVar As Integer
        Dim seaActive As Boolean

        Dim test As Coordinate

        ' The start hex is marked level 1 without any test, so the first pass always writes it.
        artarray(game.SelectX, game.SelectY) = 1
        ' The fill spreads only through hexes whose value in this slot equals the start hex's
        ' value before the fill. Their sea flag must also match the start hex, so land and sea
        ' regions are filled separately. Visited hexes are marked in artarray, so writing a code
        ' equal to the old value still ends.
        hiVar = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(slot)
        seaActive = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        changes = 1

        ' Breadth-first fill done in levels. artarray holds the level at which each hex was
        ' reached. Each pass scans the whole map for hexes at the current level, writes the new
        ' value into them, and marks matching unvisited neighbours with the next level. The loop
        ' ends on the first pass that finds no hex at the current level. Every level costs a full
        ' scan: on a map with MapWidth 99 and MapHeight 79 that is 100 x 80 = 8,000 checks per
        ' level, and a fill reaching 30 steps out needs 31 passes.
        While (changes = 1)
            changes = 0
            tempLevel += 1
            For tempx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For tempy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' A cell holding Nothing compares equal to 0 and never to tempLevel, which is
                    ' at least 1. Only hexes marked for the current level are written.
                    If (artarray(tempx, tempy) = tempLevel) Then
                        changes = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).SetHexLibVarValue(slot, code)
                        For tempDir = 1 To 6
                            ' HexNeighbourSameMap keeps every neighbour on the selected map, the
                            ' map the array is sized for.
                            test = game.HandyFunctionsObj.HexNeighbourSameMap(tempx, tempy, game.EditObj.MapSelected, tempDir)
                            ' Neighbours are only marked here; they are written in the next pass,
                            ' when their level comes up. Only unmarked cells get marked, so a hex
                            ' reached from two sides keeps the first level it got.
                            If (test.onmap = True AndAlso artarray(test.x, test.y) = 0 AndAlso game.Data.MapObj(test.map).HexObj(test.x, test.y).GetHexLibVarValue(slot) = hiVar AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(test.map).HexObj(test.x, test.y).LandscapeType).IsSea = seaActive) Then
                                artarray(test.x, test.y) = tempLevel + 1
                            End If
                        Next
                    End If
                Next
            Next

        End While

    End Function


    ''' <summary>
    ''' Flood-fills Regime with newreg, where -1 clears ownership, using the same level-by-level
    ''' scheme as hexLibVarFill. HandleMouseClick calls it only from a land hex, so the fill stays
    ''' on land.
    ''' </summary>
    Public Function regimeFill(ByVal newreg As Integer)
        Dim tempx, tempy As Integer
        Dim tempDir As Integer
        Dim changes As Integer
        Dim tempLevel As Integer
        Dim artarray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim hiVar As Integer
        Dim seaActive As Boolean

        Dim test As Coordinate

        artarray(game.SelectX, game.SelectY) = 1
        ' The region is every connected hex with the start hex's current regime and the same sea
        ' flag. Hexes of other regimes stop the fill.
        hiVar = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        seaActive = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        changes = 1

        While (changes = 1)
            changes = 0
            tempLevel += 1
            For tempx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For tempy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If (artarray(tempx, tempy) = tempLevel) Then
                        changes = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).Regime = newreg
                        For tempDir = 1 To 6
                            test = game.HandyFunctionsObj.HexNeighbourSameMap(tempx, tempy, game.EditObj.MapSelected, tempDir)
                            ' Trace: start hex A has regime 2 and level 1. Pass 1 writes A and
                            ' gives its regime-2 land neighbours B and C level 2, while a regime-3
                            ' neighbour D is skipped. Pass 2 writes B and C and marks their
                            ' matching neighbours with level 3. The first pass that finds no hex
                            ' at its level ends the loop.
                            If (test.onmap = True AndAlso artarray(test.x, test.y) = 0 AndAlso game.Data.MapObj(test.map).HexObj(test.x, test.y).Regime = hiVar AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(test.map).HexObj(test.x, test.y).LandscapeType).IsSea = seaActive) Then
                                artarray(test.x, test.y) = tempLevel + 1
                            End If
                        Next
                    End If
                Next
            Next

        End While
    End Function

    ''' <summary>
    ''' Flood-fills AreaCode(slot) with code, using the same level scheme and starting at the
    ''' selected hex.
    ''' </summary>
    Public Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)
        Dim tempx, tempy As Integer
        Dim tempDir As Integer
        Dim changes As Integer
        Dim tempLevel As Integer
        Dim artarray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim aCode As Integer
        Dim seaActive As Boolean

        Dim test As Coordinate

        artarray(game.SelectX, game.SelectY) = 1
        ' The fill covers connected hexes with the same code in this AreaCode slot and the same
        ' sea flag as the start hex. Other slots are not read or changed.
        aCode = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        seaActive = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        changes = 1
        While (changes = 1)
            changes = 0
            tempLevel += 1
            For tempx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For tempy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If (artarray(tempx, tempy) = tempLevel) Then
                        changes = 1
                        ' Only the given slot is written, and neighbours are compared on that slot
                        ' alone.
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempx, tempy).AreaCode(slot) = code
                        For tempDir = 1 To 6
                            test = game.HandyFunctionsObj.HexNeighbourSameMap(tempx, tempy, game.EditObj.MapSelected, tempDir)
                            If (test.onmap = True AndAlso artarray(test.x, test.y) = 0 AndAlso game.Data.MapObj(test.map).HexObj(test.x, test.y).AreaCode(slot) = aCode AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(test.map).HexObj(test.x, test.y).LandscapeType).IsSea = seaActive) Then
                                artarray(test.x, test.y) = tempLevel + 1
                            End If
                        Next
                    End If
                Next
            Next

        End While
    End Function

    ''' <summary>
    ''' Flood-fills landscape and sprite from the selected hex with the level scheme of
    ''' hexLibVarFill, calling RandomizeHex on every hex it writes.
    ''' </summary>
    Public Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim tempx, tempy As Integer
        Dim tempDir As Integer
        Dim changes As Integer
        Dim tempLevel As Integer
        Dim artarray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim seaActive As Integer
        Dim sprite As Integer

        Dim test As Coordinate

        artarray(game.SelectX, game.SelectY) = 1
        ' seaActive here holds the start hex's landscape type, not a sea flag. A neighbour joins
        ' only if it has the same landscape type and the same sprite as the start hex.
        seaActive = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        sprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        changes = 1

        ' mapnr caches the selected map for the loops below.
        Dim mapnr As Integer = game.EditObj.MapSelected

        While (changes = 1)
            changes = 0
            tempLevel += 1
            For tempx = 0 To game.Data.MapObj(mapnr).MapWidth
                For tempy = 0 To game.Data.MapObj(mapnr).MapHeight
                    If (artarray(tempx, tempy) = tempLevel) Then
                        changes = 1
                        game.Data.MapObj(mapnr).HexObj(tempx, tempy).LandscapeType = newland
                        game.Data.MapObj(mapnr).HexObj(tempx, tempy).SpriteNr = newspr
                        game.HandyFunctionsObj.RandomizeHex(tempx, tempy, mapnr)

                        ' Sea landscape clears the owner of every filled hex, the same as the
                        ' single-hex landscape pencil.
                        If (game.Data.LandscapeTypeObj(newland).IsSea = True) Then
                            game.Data.MapObj(mapnr).HexObj(tempx, tempy).Regime = -1
                        End If

                        For tempDir = 1 To 6
                            test = game.HandyFunctionsObj.HexNeighbourSameMap(tempx, tempy, mapnr, tempDir)
                            ' Hexes with a location stop the fill and are left unchanged. The
                            ' start hex itself is always written, even if it has a location,
                            ' because it is put in artarray before any check.
                            If (test.onmap = True AndAlso artarray(test.x, test.y) = 0 AndAlso (game.Data.MapObj(mapnr).HexObj(test.x, test.y).LandscapeType = seaActive And game.Data.MapObj(mapnr).HexObj(test.x, test.y).SpriteNr = sprite) AndAlso game.Data.MapObj(mapnr).HexObj(test.x, test.y).Location = -1) Then
                                artarray(test.x, test.y) = tempLevel + 1
                            End If
                        Next
                    End If
                Next
            Next

        End While
    End Function

    ''' <summary>
    ''' Flood-fills SpecialType and SpecialSprite from the selected hex. Whatever their names
    ''' suggest, newland and newspr are the special type and the special sprite, taken from
    ''' PencilData1 and PencilData2.
    ''' </summary>
    Public Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim tempx, tempy As Integer
        Dim tempDir As Integer
        Dim changes As Integer
        Dim tempLevel As Integer
        Dim artarray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim seaActive As Integer
        Dim sprite As Integer

        Dim test As Coordinate

        artarray(game.SelectX, game.SelectY) = 1
        ' This is the same level fill, applied to SpecialType and SpecialSprite. Unlike
        ' landscapeFill it does not stop at locations and does not look at sea.
        seaActive = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        sprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite
        changes = 1
        Dim mapnr As Integer = game.EditObj.MapSelected

        While (changes = 1)
            changes = 0
            tempLevel += 1
            For tempx = 0 To game.Data.MapObj(mapnr).MapWidth
                For tempy = 0 To game.Data.MapObj(mapnr).MapHeight
                    If (artarray(tempx, tempy) = tempLevel) Then
                        changes = 1
                        game.Data.MapObj(mapnr).HexObj(tempx, tempy).SpecialType = newland
                        game.Data.MapObj(mapnr).HexObj(tempx, tempy).SpecialSprite = newspr

                        For tempDir = 1 To 6
                            test = game.HandyFunctionsObj.HexNeighbourSameMap(tempx, tempy, mapnr, tempDir)
                            If (test.onmap = True AndAlso artarray(test.x, test.y) = 0 AndAlso (game.Data.MapObj(mapnr).HexObj(test.x, test.y).SpecialType = seaActive And game.Data.MapObj(mapnr).HexObj(test.x, test.y).SpecialSprite = sprite)) Then
                                artarray(test.x, test.y) = tempLevel + 1
                            End If
                        Next
                    End If
                Next
            Next

        End While
    End Function

    ''' <summary>
    ''' Called after a popup closes. For an attack (2) or fire order (11) with units chosen, the
    ''' battle starts 1000 ms later at frame 0, and handleTimer resolves it. With no units chosen
    ''' the order is dropped. Otherwise the order unit is reselected, and target and area data are
    ''' reset.
    ''' </summary>
    Public Sub PopUpRefresh()
        If (game.EditObj.OrderType = 2) Then
            If (game.EditObj.TempUnitList.counter > -1) Then
                game.EditObj.BattleTimerActive = True
                ' Attacks start with intercept fire and break contact both off.
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.battleTimerBreakCloseContact = False
                ' Frame 0 makes handleTimer play the blow sound on its first tick.
                game.EditObj.BattleAnimNr = 0
                ' The battle waits 1000 ms, ten times the 100 ms of an intercept armed in
                ' HandleMouseClick. handleTimer advances the frames in between and resolves the
                ' battle once the time has passed.
                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 1000)
                ' The method returns without DoRefresh, and handleTimer takes over from here.
                Return
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If
        If (game.EditObj.OrderType = 11) Then
            If (game.EditObj.TempUnitList.counter > -1) Then

                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.battleTimerBreakCloseContact = False

                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Return
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If

        ' The order unit takes back the selection, which moves to the unit's hex.
        If (game.EditObj.OrderUnit > -1) Then
            game.EditObj.UnitSelected = game.EditObj.OrderUnit
            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
        Else
            game.EditObj.OrderType = 0
        End If
        ' TargetX -1 is the value handleTimer treats as a cancelled battle, so a timer still
        ' active from before would stop on the next tick.
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        ' AreaSlot and AreaValue are the fields the area-card code fills before popup 1. They and
        ' the other Area fields start over here.
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        ' In click-order mode DoRefresh rebuilds the preview (udsReturnFromPopup), unless a
        ' delegate is running.
        If (game.Data.RuleVar(701) >= 1) Then
            game.EditObj.udsReturnFromPopup = True

            ' While a delegate runs, the hover path list is emptied and no preview rebuild is
            ' requested.
            If (game.delegateRunning = True) Then
                game.EditObj.TempMovePathList = New CoordList
                game.EditObj.udsReturnFromPopup = False
            End If

        End If

        ' DoRefresh consumes udsReturnFromPopup and clears it in every case except its two early
        ' returns.
        DoRefresh()

    End Sub

End Class
