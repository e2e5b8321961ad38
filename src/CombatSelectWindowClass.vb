' Runs the attack-preparation window for the target hex: it finds units able to join a regular or
' ranged attack, lets the player toggle attackers, and shows odds computed on a background thread.
' The constructor snapshots editor state that Escape, Cancel and Map restore; Setup fills EL, and
' View redraws and, when no run is active, starts Go on oddsThread. Go publishes preview and sets
' OddsCalcFinished, which handleTimer polls before redrawing without restarting. oddsThreadBlock,
' claimed through AcquireOddsBlock, keeps Go and View from touching preview together, and every
' change to the attacker set calls BreakOff first.
Imports System.Threading

Public Class CombatSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids of the buttons added with AddSubPart during the last View; 0 means the button is not
    ''' currently present. View removes each non-zero id and resets it before drawing, and
    ''' HandleMouseClick matches clicks against these ids, so a new button must follow the same
    ''' remove-and-reset pattern.
    ''' </summary>
    Private okid As Integer
    Private cancelid As Integer
    Private switchId As Integer
    Private oktextid As Integer
    ''' <summary>
    ''' The four attack-variant buttons exist only when View takes the RuleVar(482) branch; a click
    ''' on one of them sets attackTypeOption to 1, 2, 3 or 4 respectively, whereas okid leaves it at
    ''' 0.
    ''' </summary>
    Private ok1id As Integer
    Private ok2id As Integer
    Private ok3id As Integer
    Private ok4id As Integer
    Private mapButId As Integer


    Private UL As UnitList
    Private DL As UnitList

    ''' <summary>
    ''' State captured by the constructor before the window changes anything. oldMode1 and oldMode2
    ''' go back into HideUnit and SpreadUnit on every exit path; oldSelectx and oldSelecty are put
    ''' back only by the Cancel button when udsUnitOrderMode is 0 or less.
    ''' </summary>
    Private oldUnitSelected As Integer
    Private oldSelectx As Integer
    Private oldSelecty As Integer
    Private oldMode1 As Integer
    Private oldMode2 As Boolean
    Private oldTempCoordList As CoordList
    Private oldTempCoordLastMoveList As CoordList
    Private rlistobj As ListClass
    Private rlist2obj As ListClass

    Private rlistid As Integer
    Private rlist2id As Integer
    ''' <summary>
    ''' Worker thread running Go. View creates a new one each time it starts a calculation, and
    ''' BreakOff sets it back to Nothing after stopping it.
    ''' </summary>
    Private oddsThread As Thread
    ''' <summary>
    ''' Hand-made lock flag: True while Go or View is reading or replacing preview, or while
    ''' BreakOff is tearing the worker down. It is taken only through AcquireOddsBlock and released
    ''' by plain assignment, so every path that takes it must set it back to False or the next taker
    ''' waits forever.
    ''' </summary>
    Public oddsThreadBlock As Boolean
    ''' <summary>
    ''' Object used only for the SyncLock in AcquireOddsBlock, which makes the test and the set of
    ''' oddsThreadBlock one step so two threads can't both see False and both proceed.
    ''' </summary>
    Private ReadOnly oddsBlockGate As New Object

    ''' <summary>
    ''' Spins until the flag can be claimed: under the gate it checks oddsThreadBlock and, if free,
    ''' sets it and returns; otherwise it leaves the gate and sleeps 1 ms before retrying. There is
    ''' no timeout, so the call returns only after the current holder clears the flag.
    ''' </summary>
    Private Sub AcquireOddsBlock()
        Do
            SyncLock oddsBlockGate
                If oddsThreadBlock = False Then
                    oddsThreadBlock = True
                    Exit Sub
                End If
            End SyncLock
            ' The sleep is outside the SyncLock so the gate is not held while waiting; the holder
            ' releases the flag without taking the gate.
            Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' preview is the result View draws from; Go replaces it with a clone of previewTemp while
    ''' holding the block, so View never sees a half-built list. previewTemp is Go's working result
    ''' and is written without the block.
    ''' </summary>
    Public preview As SimpleStringList
    Public previewTemp As SimpleStringList

    ''' <summary>
    ''' Set at the end of the odds section of View from the 2001 code in preview, but read earlier
    ''' in View for the title, so the title reflects the preview drawn on the previous call.
    ''' </summary>
    Dim isBlindAttack As Boolean = False

    ''' <summary>
    ''' Units able to join the attack, rebuilt by Setup. For regular attacks data holds the value
    ''' returned in CanDoLandAttack2's result, which View shows as a partial-attack percentage when
    ''' it is 1 to 99; for ranged attacks data is -1. The same object is published as
    ''' TempPossibleUnitList.
    ''' </summary>
    Dim EL As UnitList

    ''' <summary>
    ''' Units currently chosen to attack. It starts as a copy of the TempUnitList passed in, is
    ''' filtered by Setup, toggled by clicks, and copied into TempUnitList before each calculation
    ''' and when the attack is confirmed.
    ''' </summary>
    Dim previewUnitList As UnitList

    ''' <summary>
    ''' Clones of TempValue(0) and TempValue2(0) taken when the window opens; Escape, Cancel and the
    ''' Map button clone them back so those matrices match the state before the window. They stay
    ''' Nothing when the source was Nothing, and restoring then does nothing.
    ''' </summary>
    Private cacheTempValue As MapMatrix2
    Private cacheTempValue2 As MapMatrix2
    Private cacheUnitList As UnitList

    ''' <summary>
    ''' Saves the editor state that the exit paths restore, forces SpreadUnit on, and, when
    ''' udsUnitOrderMode is 0 or less, moves the selection to the order target (OrderX, OrderY) so
    ''' later code can treat SelectX and SelectY as the target hex. Setup must run before View
    ''' because View reads EL and the filtered previewUnitList and then starts the first
    ''' calculation.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1280, 768, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        oldMode1 = game.EditObj.HideUnit
        oldMode2 = game.EditObj.SpreadUnit
        game.EditObj.SpreadUnit = True
        oldUnitSelected = game.EditObj.UnitSelected
        oldSelectx = game.SelectX
        oldSelecty = game.SelectY


        If game.EditObj.udsUnitOrderMode < 1 Then
            game.SelectX = game.EditObj.OrderX
            game.SelectY = game.EditObj.OrderY
        End If

        oldTempCoordList = game.EditObj.TempCoordList
        oldTempCoordLastMoveList = game.EditObj.TempCoordListLastMove

        preview = New SimpleStringList

        isBlindAttack = False


        'get units copy.
        game.EditObj.OddsCalcFinished = False
        ' Both flags are cleared here so View sees no calculation in progress and starts one, and
        ' handleTimer does not act on a finished flag left over from an earlier window.
        game.EditObj.OddsCalcStarted = False

        previewUnitList = New UnitList
        cacheUnitList = New UnitList

        ' Each entry keeps its four fields. previewUnitList gets its own copy because View and Go
        ' replace game.EditObj.TempUnitList; with an empty incoming list (counter -1) the loop
        ' does not run and no attackers are preselected.
        For n = 0 To game.EditObj.TempUnitList.counter
            previewUnitList.add(game.EditObj.TempUnitList.unr(n), game.EditObj.TempUnitList.data(n), game.EditObj.TempUnitList.data2(n), game.EditObj.TempUnitList.data3(n))
            cacheUnitList.add(game.EditObj.TempUnitList.unr(n), game.EditObj.TempUnitList.data(n), game.EditObj.TempUnitList.data2(n), game.EditObj.TempUnitList.data3(n))
        Next

        ' Clone is called so the cache is a separate object from the one left in TempValue(0),
        ' which the map may change while the window is open.
        If IsNothing(game.EditObj.TempValue(0)) = False Then
            cacheTempValue = game.EditObj.TempValue(0).Clone
        End If

        If IsNothing(game.EditObj.TempValue2(0)) = False Then
            cacheTempValue2 = game.EditObj.TempValue2(0).Clone
        End If

        Setup()
        View()
    End Sub

    ''' <summary>
    ''' Rebuilds EL for the current OrderType and target hex. tempCanAttack is cleared for every
    ''' unit first, so afterwards it marks exactly the units added to EL here; that flag is then
    ''' used to drop chosen attackers that are no longer eligible. Called from the constructor and
    ''' after the Switch button changes OrderType; EL is replaced, not extended.
    ''' </summary>
    Public Sub Setup()

        EL = New UnitList

        Dim c As Integer
        Dim x As Integer
        Dim y As Integer

        Dim h As Integer

        For c = 0 To game.Data.UnitCounter
            game.Data.UnitObj(c).tempCanAttack = False
        Next

        Dim testP As Coordinate
        testP.x = game.SelectX
        testP.y = game.SelectY


        Dim u As Integer
        Dim q As Integer


        Dim result As OrderResult
        Dim dx As Integer
        Dim dy As Integer

        Dim d1x As Integer
        Dim d1y As Integer

        ' Regular attack (OrderType 2): every unit on any of the six on-map neighbours of the
        ' target is tested. It must have at least RuleVar(307) power points and CanDoLandAttack2
        ' must report OK; result.Data is kept as EL.data for the partial-attack display.
        If game.EditObj.OrderType = 2 Then
            For n = 1 To 6
                Dim p2 = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, n)
                If p2.onmap = True Then
                    For q = 0 To game.Data.MapObj(0).HexObj(p2.x, p2.y).UnitCounter
                        u = game.Data.MapObj(0).HexObj(p2.x, p2.y).UnitList(q)
                        If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) Then
                            result = game.HandyFunctionsObj.CanDoLandAttack2(u, testP)
                            If result.OK = True Then
                                EL.add(u, result.Data, -1, -1)
                                game.Data.UnitObj(u).tempCanAttack = True
                            End If
                        End If
                    Next
                End If

            Next
        End If

        ' Ranged attack (OrderType 11): scans a 65 by 65 box of coordinates centred on the target,
        ' 32 each side. Only hexes owned by the side to move with units on them are checked, and
        ' within them only that side's units with PreDef -1, at least 10 action points left, and
        ' the target within reach.
        If game.EditObj.OrderType = 11 Then
            d1x = testP.x
            d1y = testP.y
            For dx = d1x - 32 To d1x + 32
                For dy = d1y - 32 To d1y + 32
                    x = dx
                    y = dy
                    ' Columns wrap around the map; rows do not. With MapWidth 99 (columns 0 to
                    ' 99), dx 105 becomes 105 - 100 = 5 and dx -3 becomes 99 - 2 = 97. Rows
                    ' outside 0 to MapHeight fail the bounds test and are skipped.
                    If x > game.Data.MapObj(0).MapWidth Then x -= game.Data.MapObj(0).MapWidth + 1
                    If x < 0 Then x = game.Data.MapObj(0).MapWidth - (Math.Abs(x) - 1)
                    If x >= 0 And y >= 0 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
                        If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then

                            For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                h = game.Data.MapObj(0).HexObj(x, y).UnitList(i)

                                If game.Data.UnitObj(h).Regime = game.Data.Turn And game.Data.UnitObj(h).PreDef = -1 Then
                                    ' On a map narrower than the box, wrapping can visit the same
                                    ' hex twice; this check keeps each unit in EL once.
                                    If EL.CheckIfPresent(h) = False Then

                                        If game.HandyFunctionsObj.GetLowestAp(h, False) >= 10 Then
                                            Dim dist As Integer
                                            dist = game.HandyFunctionsObj.Distance(d1x, d1y, 0, x, y, 0, 9)


                                            Dim artRange1 As Integer
                                            Dim directRange1 As Integer
                                            Dim maxRange As Integer

                                            ' Reach is the larger of artillery range and direct
                                            ' range, but direct range counts only when the target
                                            ' is in line of sight: SetTempLos fills TempLos(0)
                                            ' from the unit's position, and a value of 0 or less
                                            ' at the target zeroes it. Example: artillery 4,
                                            ' direct 2 without sight, distance 3 gives maxRange 4,
                                            ' so the unit qualifies; artillery 0 in the same case
                                            ' gives 0 and it does not. TempLos(0) is overwritten
                                            ' for each unit tested.
                                            artRange1 = game.HandyFunctionsObj.GetMaxArtRange(h, 0)
                                            directRange1 = game.HandyFunctionsObj.GetMaxDirectRange(h, 0)


                                            If directRange1 > 0 Then
                                                game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y, directRange1, False, True)
                                                If game.EditObj.TempLos(0).Value(d1x, d1y) <= 0 Then
                                                    directRange1 = 0
                                                End If
                                            End If

                                            maxRange = Math.Max(artRange1, directRange1)

                                            If dist <= maxRange Then
                                                EL.add(h, -1, -1, -1)
                                                game.Data.UnitObj(h).tempCanAttack = True
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                Next

            Next
        End If

        ' Walks backwards so removing an entry does not shift the entries still to be visited. Any
        ' preselected attacker that Setup did not flag is dropped, for example a regular-attack
        ' selection after switching to ranged.
        For c = previewUnitList.counter To 0 Step -1
            If game.Data.UnitObj(previewUnitList.unr(c)).tempCanAttack = False Then
                previewUnitList.remove(previewUnitList.unr(c))
            End If
        Next c

        ' Publishes EL itself, not a copy. Escape, Cancel and attack confirmation set
        ' TempPossibleUnitList back to Nothing; the Map button leaves it in place.
        game.EditObj.TempPossibleUnitList = EL


    End Sub

    ''' <summary>
    ''' Sub-parts are checked before mouse areas: the first sub-part under the cursor with a
    ''' non-empty description sets the tip, and if none does, the first mouse area hit sets title
    ''' and text. TipButton is set for a mouse area only when its data is above 0, which holds for
    ''' unit icons (10000 plus the unit number) but not for modifier icons, which carry -1.
    ''' Comparisons are strict, so a point on an edge matches neither.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)

        Dim c As Integer
        Dim i As Integer
        If SubPartCounter > -1 Then
            For c = 0 To SubPartCounter
                If x > SubPartX(c) And x < SubPartX(c) + SubPartW(c) AndAlso y > SubPartY(c) And y < SubPartY(c) + SubPartH(c) Then
                    SubPartList(c).DescriptInfo(x - SubPartX(c), y - SubPartY(c))
                    If SubPartList(c).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(c).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If

        For c = 0 To MouseCounter
            If x > MouseRect(c).X And x < MouseRect(c).X + MouseRect(c).Width AndAlso y > MouseRect(c).Y And y < MouseRect(c).Y + MouseRect(c).Height Then
                If MouseData(c) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(c)
                game.EditObj.TipText = MouseText(c)
                Exit Sub
            End If
        Next c

    End Sub

    ''' <summary>
    ''' Polled by the host. Go sets OddsCalcFinished once it has published preview; this joins the
    ''' worker, clears the flag and redraws with restartPreview False, so showing the result does
    ''' not start another calculation. While the flag is False the returned object is left unset.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim retval As New WindowReturnClass

        If game.EditObj.OddsCalcFinished Then
            oddsThread.Join()
            oddsThread.Abort()
            game.EditObj.OddsCalcFinished = False
            View(False)
            retval.SetFlag(True)
            Return retval
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Worker body started by View. It copies the attackers first because the Finally block
    ''' rebuilds TempUnitList from that copy and clears TempCombat whether the preview call
    ''' succeeded or not. Any exception yields an empty previewTemp, which View shows as unknown
    ''' odds: with no entries both totals stay 0, and the no-return-fire test needs at least one
    ''' entry.
    ''' </summary>
    Public Sub Go()
        Dim tempList As UnitList
        tempList = New UnitList


        Try

            For n = 0 To game.EditObj.TempUnitList.counter
                tempList.add(game.EditObj.TempUnitList.unr(n), game.EditObj.TempUnitList.data(n), game.EditObj.TempUnitList.data2(n), game.EditObj.TempUnitList.data3(n))
            Next

            ' CombatPreviewStats_v2 is used only when Product is 6 and SubProduct is 1; both
            ' versions receive the target hex from SelectX and SelectY.
            If game.Data.Product = 6 And game.Data.SubProduct = 1 Then
                previewTemp = game.HandyFunctionsObj.CombatPreviewStats_v2(game.SelectX, game.SelectY)
            Else
                previewTemp = game.HandyFunctionsObj.CombatPreviewStats(game.SelectX, game.SelectY)
            End If

        Catch e As Exception
            previewTemp = New SimpleStringList
        Finally
            game.TempCombat = Nothing
            game.EditObj.TempUnitList = New UnitList

            For i = 0 To tempList.counter
                game.EditObj.TempUnitList.add(tempList.unr(i), tempList.data(i), tempList.data2(i), tempList.data3(i))
            Next
        End Try


        ' preview and the two flags change together under the block, so View, which reads preview
        ' under the same block, sees either the old result with the run still marked started or
        ' the new result marked finished. The flag is cleared in Finally so a failed Clone still
        ' releases it.
        AcquireOddsBlock()
        Try
            preview = previewTemp.Clone
            DrawMod.TGame.EditObj.OddsCalcFinished = True
            DrawMod.TGame.EditObj.OddsCalcStarted = False
        Finally
            oddsThreadBlock = False
        End Try

    End Sub

    ''' <summary>
    ''' Stops the worker before anything that changes the attacker set or leaves the window. Taking
    ''' the block first means it waits while Go is publishing or View is drawing the odds. If a
    ''' calculation is still running the thread is aborted, then joined; if oddsThread is already
    ''' Nothing the Join throws and the empty Catch absorbs it, so a second BreakOff call still
    ''' reaches the reset at the end.
    ''' </summary>
    Public Sub BreakOff()

        AcquireOddsBlock()

        Try
            If game.EditObj.OddsCalcStarted = True Then
                Try
                    oddsThread.Abort()
                Catch ex As Exception

                End Try
            End If

            oddsThread.Join()

        Catch ex As Exception

        End Try

        Dim l As Long
        l = 0
        ' Polls every 5 ms until the thread is gone, aborted or stopped, giving up after 201
        ' passes (about one second) because of the l > 200 exit; the 999500 limit is never
        ' reached. At passes 50 and 150 it tries Abort and Join again.
        While l < 999500
            l = l + 1
            Thread.Sleep(5)

            If IsNothing(oddsThread) Then Exit While
            If oddsThread.ThreadState = ThreadState.Aborted Then Exit While
            If oddsThread.ThreadState = ThreadState.Stopped Then Exit While
            If l > 200 Then Exit While


            If l = 50 Or l = 150 Then
                If IsNothing(oddsThread) = False Then
                    Try
                        oddsThread.Abort()
                    Catch ex As Exception
                    End Try
                    oddsThread.Join()
                End If
            End If

        End While

        ' Leaves the state View expects for a fresh start: no thread, neither flag set and the
        ' block free, so the next View with restartPreview True launches a new calculation.
        oddsThread = Nothing
        DrawMod.TGame.EditObj.OddsCalcFinished = False
        DrawMod.TGame.EditObj.OddsCalcStarted = False
        oddsThreadBlock = False
    End Sub


    ''' <summary>
    ''' Redraws the whole window on each call: removes the old buttons, clears the bitmap and mouse
    ''' areas, starts a calculation if none is running and restartPreview is True, then draws the
    ''' title, a seven-hex map, the enemy, eligible and attacking boxes, the odds panel from preview
    ''' and the totals table, and adds the buttons last. The early exits on SelectX leave the window
    ''' without buttons.
    ''' </summary>
    Public Overloads Sub View(Optional restartPreview As Boolean = True)


        ' Each id is removed and reset to 0 so the buttons added at the end of this call are the
        ' only ones present; without this every redraw would stack another set.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If

        If mapButId > 0 Then
            RemoveSubPart(mapButId)
            mapButId = 0
        End If

        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If

        If ok1id > 0 Then
            RemoveSubPart(ok1id)
            ok1id = 0
        End If

        If ok2id > 0 Then
            RemoveSubPart(ok2id)
            ok2id = 0
        End If

        If ok3id > 0 Then
            RemoveSubPart(ok3id)
            ok3id = 0
        End If

        If ok4id > 0 Then
            RemoveSubPart(ok4id)
            ok4id = 0
        End If

        If switchId > 0 Then
            RemoveSubPart(switchId)
            switchId = 0
        End If


        ClearMouse()
        NewBackGroundAndClearAll(1280, 768, 8)

        Dim x As Integer
        Dim y As Integer

        Dim lp2 As Integer
        Dim fColor As Color
        Dim lc As Integer
        Dim c As Integer
        Dim Brush1 As Brush
        Dim Brush2 As Brush
        Dim Display As Boolean
        Dim s As String
        Dim c2 As Integer
        Dim d2 As Integer
        Dim s2 As String
        Dim i As Integer
        Dim dd As Integer
        Dim graphicsObj As Graphics = Graphics.FromImage(OwnBitmap)

        graphicsObj.Clear(Color.Transparent)

        ' A new run starts only when none is in progress and the caller asks for one; handleTimer
        ' passes False so displaying a result does not loop into a new calculation.
        ' OddsCalcStarted is set before the thread starts so the odds panel of this very draw
        ' shows the waiting text, and TempUnitList is replaced with the chosen attackers for Go to
        ' copy.
        If Not game.EditObj.OddsCalcStarted And restartPreview Then
            game.EditObj.OddsCalcStarted = True
            game.EditObj.TempUnitList = New UnitList
            For n = 0 To previewUnitList.counter
                game.EditObj.TempUnitList.add(previewUnitList.unr(n), previewUnitList.data(n), previewUnitList.data2(n), previewUnitList.data3(n))
            Next
            oddsThread = New Thread(AddressOf Go)
            oddsThread.Start()
        End If

        DrawMod.DrawMessFrame(OwnBitmap, graphicsObj, 40, 60, 1200, 688, -1)
        DrawMod.DrawBlock(graphicsObj, 45, 66, 1180, 209, 0, 0, 0, 128)

        'DRAW INFO
        DrawMod.DrawBlock(graphicsObj, 45, 66, 1180, 188, 0, 0, 0, 128)

        DrawMod.DrawBlock(graphicsObj, 45, 499, 1180, 234, 0, 0, 0, 128)

        DrawMod.DrawBlock(graphicsObj, 443, 195, 410, 320, 0, 0, 0, 255)
        DrawMod.DrawBlock(graphicsObj, 408, 180, 463, 364, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, 408, 180, 463, 364, 255, 255, 255, 1, 1)


        Dim showIcons As Boolean = False
        ' With no target hex selected the window stops after the background, before any hex or
        ' button is drawn.
        If game.SelectX < 0 Then Exit Sub

        Dim c2a As Integer
        ' Icon size follows the larger of the hex's unit count and the eligible count: at most 8
        ' gives 76-pixel icons in rows of four, more gives 37-pixel icons in rows of six. Example:
        ' 5 units on the hex and 9 eligible units gives 9, so small icons are used in every box.
        c2a = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter + 1

        Dim c3 As Integer
        c3 = EL.counter + 1

        Dim cb As Integer = Math.Max(c2a, c3)

        If cb > 8 Then showIcons = False
        If cb <= 8 Then showIcons = True


        Dim size As New SizeF
        Dim s1 As String

        s1 = "???"
        If game.EditObj.OrderType = 2 Then s1 = "Regular Attack"
        If game.EditObj.OrderType = 11 Then s1 = "Ranged Attack"

        ' isBlindAttack was set by the previous View, so this title appears from the draw after
        ' the preview carrying the marker.
        If isBlindAttack = True AndAlso game.EditObj.OrderType = 2 Then
            s1 = "Blind Attack"
        End If


        size = graphicsObj.MeasureString(s1, game.BradatroFont1)

        DrawMod.DrawBlock(graphicsObj, 450, 30, 376, 70, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, 450, 30, 376, 70, 255, 255, 255, 255, 2)
        DrawMod.DrawTextColouredBradatro(graphicsObj, s1, game.BradatroFont1, CInt(640 - size.Width / 2), 50, System.Drawing.Color.White, False)

        '----------------------------------------------------------------------------------------------------------------
        DrawMod.TGame.EditObj.MapPopupMode = True

        Dim hexDrawX As Integer
        Dim hexDrawY As Integer
        Dim centreX As Integer
        Dim centreY As Integer

        ' Centre hex at (136,152) inside a 400 by 400 bitmap that is drawn at (438,150). Direction
        ' 1 is straight up by 96, 2 and 3 are 106 to the right and 48 up or down, 4 is straight
        ' down, 5 and 6 mirror 3 and 2 on the left. HandleMouseClick uses the same offsets from
        ' 438 + 136 = 574 and 150 + 152 = 302, so both must change together.
        hexDrawX = 136
        hexDrawY = 152

        centreX = hexDrawX
        centreY = hexDrawY

        Dim bmpMap As Bitmap
        bmpMap = New Bitmap(400, 400, Imaging.PixelFormat.Format32bppPArgb)
        bmpMap.SetResolution(DPIx, DPIy)
        Dim g2 As Graphics = Graphics.FromImage(bmpMap)

        ' SourceCopy makes the clear write transparent pixels outright; switching back to
        ' SourceOver lets each hex's transparent corners blend over hexes already drawn.
        g2.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        g2.Clear(Color.Transparent)
        g2.CompositingMode = Drawing2D.CompositingMode.SourceOver


        Dim bmpHex As Bitmap
        bmpHex = New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
        bmpHex.SetResolution(DPIx, DPIy)

        Dim g4 As Graphics = Graphics.FromImage(bmpHex)

        ' Every hex is rendered into the one 128 by 96 bitmap and then copied into the map bitmap,
        ' so the same buffer serves all seven. The MapPopupMode flag set above is in effect for
        ' these calls and is switched off after the map is drawn.
        game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, False, False, False, g4, 0, 0, 0, 1, False, True, True, Nothing, False)

        DrawMod.DrawSimple(g2, bmpHex, hexDrawX, hexDrawY)

        For n = 1 To 6
            Dim p2 = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, n)
            If p2.onmap = True Then
                hexDrawX = centreX
                hexDrawY = centreY
                If n = 1 Then
                    hexDrawY = hexDrawY - 96
                End If
                If n = 2 Then
                    hexDrawX = hexDrawX + 106
                    hexDrawY = hexDrawY - 48
                End If
                If n = 3 Then
                    hexDrawX = hexDrawX + 106
                    hexDrawY = hexDrawY + 48
                End If

                If n = 4 Then
                    hexDrawY = hexDrawY + 96
                End If
                If n = 5 Then
                    hexDrawX = hexDrawX - 106
                    hexDrawY = hexDrawY + 48
                End If
                If n = 6 Then
                    hexDrawX = hexDrawX - 106
                    hexDrawY = hexDrawY - 48
                End If

                game.CustomBitmapObj.DrawHex(p2.x, p2.y, 0, False, False, False, g4, 0, 0, 0, 1, False, True, True, Nothing, False)

                DrawMod.DrawSimple(g2, bmpHex, hexDrawX, hexDrawY)
            End If
        Next

        ' The composed map is copied onto the window and the temporary bitmaps and graphics are
        ' disposed right away; nothing later reads them.
        graphicsObj.DrawImage(bmpMap, 438, 150)
        bmpMap.Dispose()
        bmpMap = Nothing

        g2.Dispose()
        g2 = Nothing
        bmpHex.Dispose()
        bmpHex = Nothing

        g4.Dispose()
        g4 = Nothing


        '----------------------------------------------------------------------------------------------------------------
        DrawMod.TGame.EditObj.MapPopupMode = False

        Dim iconcount As Integer = 0
        Dim xp As Integer
        Dim yp As Integer
        ' Enemy box at the lower right. The first pass only counts visible units, capped at the
        ' first 16 (indices 0 to 15); possibleUnits ends as the index of the last visible one, so
        ' -1 means none.
        x = 842
        y = 534

        If game.SelectX = -1 Then Exit Sub

        Dim terrainType As Integer
        Dim terrainSprite As Integer

        terrainType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        terrainSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr

        Dim possibleUnits As Integer = -1

        Dim uc As Integer
        uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter

        If uc > 15 Then uc = 15

        Dim h As Integer

        For dd = 0 To uc

            h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(dd)
            If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then
                possibleUnits += 1
            End If
        Next


        Dim c4 As Integer
        Dim p As Coordinate

        ' The box is drawn only for a hex with a landscape type and sprite and at least one
        ' visible unit; otherwise this area stays empty and no enemy mouse areas are added.
        If terrainType > -1 And terrainSprite > -1 And possibleUnits > -1 Then
            DrawMod.DrawBlock(graphicsObj, x, y, 371, 212, 0, 0, 0, 255)
            DrawMod.DrawRectangle(graphicsObj, x, y, 371, 212, 255, 255, 255, 255, 1)

            DrawMod.DrawBlock(graphicsObj, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
            DrawMod.DrawRectangle(graphicsObj, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

            s1 = "Enemy Forces"
            size = graphicsObj.MeasureString(s1, game.BradatroFont4)

            DrawMod.DrawTextColouredBradatro(graphicsObj, s1, game.BradatroFont4, CInt(x + 120 + 70 - size.Width / 2), y - 10, System.Drawing.Color.White, False)

            Dim tempValue As Integer = possibleUnits
            possibleUnits = -1
            uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            If uc > 15 Then uc = 15


            ' Second pass over the same units; possibleUnits is now the running index of visible
            ' units and places each icon. Large icons: indices 0 to 3 on the first row, 84 pixels
            ' apart, from x + 22 = 864; index 5 goes to 864 + 84 = 948 on the second row at 534 +
            ' 25 + 84 = 643. Small icons: rows of six 48 pixels apart, rows 45 apart; index 13
            ' lands at 912, 649.
            For dd = 0 To uc
                h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(dd)
                If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then
                    possibleUnits += 1
                    If showIcons = True Then
                        If possibleUnits <= 3 Then
                            c = x + 22 + possibleUnits * 84
                            d2 = y + 25
                        Else
                            c = x + 22 + (possibleUnits - 4) * 84
                            d2 = y + 25 + 84
                        End If

                        Display = False
                        If game.EditObj.UnitSelected = h Then Display = True
                        game.CustomBitmapObj.DrawUnitBig(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False)

                        s = game.Data.UnitObj(h).Name

                        ' When recon minus hide gives x below 2 the unit's name is replaced in the
                        ' tip. The mouse area still carries 10000 plus the unit number, but
                        ' HandleMouseClick ignores it because the unit's regime is not the side to
                        ' move.
                        p = game.HandyFunctionsObj.GetReconMinusHide(h, game.Data.Turn, False)

                        If p.x < 2 Then
                            s = "Unknown Unit"
                        End If

                        AddMouse(New Rectangle(c, d2, 76, 76), "ENEMY UNIT: " & s & " (" & CStr(game.Data.UnitObj(h).X) & "," & CStr(game.Data.UnitObj(h).Y) & ")", "Left click to select / de-select in attack participation.", 10000 + h, -1)
                    Else
                        If possibleUnits <= 5 Then
                            c = x + 22 + possibleUnits * 48
                            d2 = y + 25
                        ElseIf possibleUnits <= 11 Then
                            c = x + 22 + (possibleUnits - 6) * 48
                            d2 = y + 25 + 45
                        ElseIf possibleUnits <= 17 Then
                            c = x + 22 + (possibleUnits - 12) * 48
                            d2 = y + 25 + 90
                        Else
                            c = x + 22 + (possibleUnits - 18) * 48
                            d2 = y + 25 + 135
                        End If

                        Display = False
                        If game.EditObj.UnitSelected = h Then Display = True
                        game.CustomBitmapObj.DrawUnit(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False, -1)
                        AddMouse(New Rectangle(c, d2, 37, 37), "ENEMY UNIT", "Click to see its troop details.", 10000 + h, -1)
                    End If
                End If

            Next
        End If


        ' Eligible box at the top left lists EL members that are not chosen yet; a chosen unit is
        ' listed in the Attacking Forces box drawn later instead.
        iconcount = 0
        x = 64
        y = 30
        If game.SelectX = -1 Then Exit Sub

        DrawMod.DrawBlock(graphicsObj, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x, y, 371, 212, 255, 255, 255, 255, 1)

        DrawMod.DrawBlock(graphicsObj, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

        s1 = "Eligible Forces"
        size = graphicsObj.MeasureString(s1, game.BradatroFont4)

        DrawMod.DrawTextColouredBradatro(graphicsObj, s1, game.BradatroFont4, CInt(x + 120 + 70 - size.Width / 2), y - 10, System.Drawing.Color.White, False)

        possibleUnits = -1

        For dd = 0 To EL.counter

            h = EL.unr(dd)

            If previewUnitList.CheckIfPresent(h) = False Then

                possibleUnits += 1
                If showIcons = True Then
                    If possibleUnits <= 3 Then
                        c = x + 22 + possibleUnits * 84
                        d2 = y + 25
                    Else
                        c = x + 22 + (possibleUnits - 4) * 84
                        d2 = y + 25 + 84
                    End If

                    Display = False
                    If game.EditObj.UnitSelected = h Then Display = True
                    game.CustomBitmapObj.DrawUnitBig(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False)

                    s = "Left click to select / de-select in attack participation."

                    ' EL.data between 1 and 99 marks a partial attack: the icon gets a badge with
                    ' the percentage and the tip an extra sentence. Example: 60 shows "60%"; -1
                    ' from a ranged EL, or 100, shows nothing.
                    If EL.data(dd) > 0 And EL.data(dd) < 100 Then

                        DrawMod.DrawRectangle(graphicsObj, c, d2, 75, 75, 0, 0, 0, 200, 1)
                        DrawMod.DrawBlock(graphicsObj, c + 36 - 19, d2 + 36 - 8, 38, 16, 0, 188, 200, 255)
                        DrawMod.DrawRectangle(graphicsObj, c + 36 - 19, d2 + 36 - 8, 38, 16, 0, 0, 0, 200, 1)

                        DrawMod.DrawTextColouredConsoleCenter(graphicsObj, EL.data(dd).ToString & "%", game.BradatroFont4, c + 36, d2 + 36 - 9, System.Drawing.Color.WhiteSmoke)
                        s = s & vbCrLf & "This Unit will only be able to do a partial attack with " & EL.data(dd).ToString & "% of its troops."

                    End If

                    AddMouse(New Rectangle(c, d2, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(h).Name & " (" & CStr(game.Data.UnitObj(h).X) & "," & CStr(game.Data.UnitObj(h).Y) & ")", s, 10000 + h, -1)
                Else
                    If possibleUnits <= 5 Then
                        c = x + 22 + possibleUnits * 48
                        d2 = y + 25
                    ElseIf possibleUnits <= 11 Then
                        c = x + 22 + (possibleUnits - 6) * 48
                        d2 = y + 25 + 45
                    ElseIf possibleUnits <= 17 Then
                        c = x + 22 + (possibleUnits - 12) * 48
                        d2 = y + 25 + 90
                    Else
                        c = x + 22 + (possibleUnits - 18) * 48
                        d2 = y + 25 + 135
                    End If

                    Display = False
                    If game.EditObj.UnitSelected = h Then Display = True
                    game.CustomBitmapObj.DrawUnit(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False, -1)
                    AddMouse(New Rectangle(c, d2, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(h).Name & " (" & CStr(game.Data.UnitObj(h).X) & "," & CStr(game.Data.UnitObj(h).Y) & ")", "Left click to select / de-select in attack participation.", 10000 + h, -1)
                End If
            End If
        Next


        ' The block is held from here until it is cleared after the odds panel; there is no return
        ' in between, so Go cannot swap preview while it is being read.
        AcquireOddsBlock()

        Dim runCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim standoffCount As Integer = 0

        Dim successCount As Integer = 0

        Dim totalExpectationTotalFailed As Integer = 0
        Dim totalExpectationTotalWon As Integer = 0

        Dim blindAttackMarker As Integer = 0

        Dim modf As Integer
        Dim modf2 As Integer
        Dim modf3 As Integer
        Dim modf4 As Integer
        Dim modf5 As Integer
        Dim modf6 As Integer

        ' Two passes over preview: c = 1 draws the offensive rows (Data3 = 1) in the left column
        ' at x 63, c = 0 the defensive rows (Data3 = 0) on the right at x 876. A row is drawn only
        ' with a non-zero Data2 and positive Data4; every other row goes to the Else branch, where
        ' the summary codes are read, so those are read on both passes with the same result.
        c = 1


        Do

            x = 63
            If c = 0 Then x = 876
            y = 255

            Dim s2a As String = ""
            Dim s3 As String = ""

            If c = 1 Then s2a = "Estimation of offensive mods"
            If c = 0 Then s2a = "Estimation of defensive mods"

            DrawMod.DrawTextColouredBradatro(graphicsObj, s2a, game.BradatroFont4, x, y, System.Drawing.Color.White, False)

            y = y + 25

            c3 = 1
            Dim c7 As Integer
            For cd = 0 To preview.Counter

                If preview.Data3(cd) = c And preview.Data2(cd) <> 0 AndAlso preview.Data4(cd) > 0 Then
                    c2 = preview.Data1(cd)

                    ' Id holds the tip title and text separated by '#': the part before becomes
                    ' the upper-cased title, the part after the text.
                    i = InStr(preview.Id(cd), "#")

                    s = Microsoft.VisualBasic.Left(preview.Id(cd), i - 1)
                    s2 = Microsoft.VisualBasic.Mid(preview.Id(cd), i + 1)

                    Dim bmp As Bitmap = BitmapStore.GetBitmap(game.COMBATICONS, 0)

                    ' Data1 picks a 32-pixel icon from the combat icon strip: code 1 is the
                    ' strip's first 32 pixels, code 3 starts at 64.
                    DrawMod.DrawSimplePart2(graphicsObj, bmp, New Rectangle(32 * (c2 - 1), 0, 32, 32), New Rectangle(x, y, 32, 32))
                    ' Codes 25 to 28 are totals shown as plain numbers, and 10000 or more is
                    ' shortened to thousands with one decimal, so 15300 reads "15.3K". Code 26 is
                    ' kept as totalExpectationTotalFailed and 28 as totalExpectationTotalWon for
                    ' the odds below.
                    If c2 >= 25 And c2 <= 28 Then
                        s2a = preview.Data2(cd).ToString
                        If preview.Data2(cd) >= 10000 Then
                            Dim facResult As Double
                            facResult = System.Math.Round(preview.Data2(cd) / 1000, 1)
                            s2a = facResult.ToString & "K"
                        End If

                        If c2 = 26 Then totalExpectationTotalFailed = preview.Data2(cd)
                        If c2 = 28 Then totalExpectationTotalWon = preview.Data2(cd)
                        DrawMod.DrawTextColouredBradatro(graphicsObj, s2a, game.BradatroFont4, x + 29, y + 6, System.Drawing.Color.White, False)
                    Else
                        ' Below 1000 the value is a percentage modifier with an explicit sign: 12
                        ' reads "+12%" in green, -8 reads "-8%" in red, 0 in white.
                        If c2 < 1000 Then
                            s2a = preview.Data2(cd).ToString & "%"
                            If preview.Data2(cd) > 0 Then s2a = "+" & s2a
                            If preview.Data4(cd) = 0 Then
                                DrawMod.DrawTextColouredBradatro(graphicsObj, "?", game.BradatroFont4, x + 29, y + 6, System.Drawing.Color.LightGray, False)
                            Else
                                If preview.Data2(cd) > 0 Then
                                    DrawMod.DrawTextColouredBradatro(graphicsObj, s2a, game.BradatroFont4, x + 29, y + 6, System.Drawing.Color.PaleGreen, False)
                                Else
                                    If preview.Data2(cd) < 0 Then
                                        DrawMod.DrawTextColouredBradatro(graphicsObj, s2a, game.BradatroFont4, x + 29, y + 6, System.Drawing.Color.PaleVioletRed, False)
                                    Else
                                        DrawMod.DrawTextColouredBradatro(graphicsObj, s2a, game.BradatroFont4, x + 29, y + 6, System.Drawing.Color.White, False)
                                    End If
                                End If
                            End If
                        End If

                    End If
                    AddMouse(New Rectangle(x, y, 70, 32), s.ToUpper, s2, -1, -1)

                    ' Four icons per row, 85 pixels apart; after the fourth the row wraps 32
                    ' pixels lower and back to the column's left edge.
                    If c3 = 1 Then
                        x = x + 85
                        c3 = 2
                    ElseIf c3 = 2 Then
                        x = x + 85
                        c3 = 3
                    ElseIf c3 = 3 Then
                        x = x + 85
                        c3 = 4
                    Else
                        c3 = 1
                        x = 63
                        If c = 0 Then
                            x = 881
                        End If
                        y = y + 32
                    End If
                Else
                    ' Summary codes: 1001 is runCount, which the tooltip uses as the number of
                    ' simulation runs. 1002 is failedCount, 1003 standoffCount, 1004
                    ' successCount and 2001 the blind-attack marker. Codes 3001 to
                    ' 3006 are loss weights, read from Weight rather than Data2.
                    c7 = preview.Data1(cd)
                    If c7 = 1001 Then runCount = preview.Data2(cd)
                    If c7 = 1002 Then failedCount = preview.Data2(cd)
                    If c7 = 1003 Then standoffCount = preview.Data2(cd)
                    If c7 = 1004 Then successCount = preview.Data2(cd)
                    If c7 = 2001 Then blindAttackMarker = preview.Data2(cd)
                    If c7 = 3001 Then modf = preview.Weight(cd)
                    If c7 = 3002 Then modf2 = preview.Weight(cd)
                    If c7 = 3003 Then modf3 = preview.Weight(cd)
                    If c7 = 3004 Then modf4 = preview.Weight(cd)
                    If c7 = 3005 Then modf5 = preview.Weight(cd)
                    If c7 = 3006 Then modf6 = preview.Weight(cd)

                End If
            Next
            c = c - 1
        Loop Until c < 0

        ' Any marker of 1 or more sets the flag, but the title only changes for OrderType 2.
        If blindAttackMarker < 1 Then
            isBlindAttack = False
        Else
            isBlindAttack = True
        End If

        ' Simulation counts replace the totals only when more than one run was reported and the
        ' attack is not ranged.
        Dim useRunCounts As Boolean = False
        If runCount > 1 Then useRunCounts = True

        If game.EditObj.OrderType = 11 Then
            useRunCounts = False
        End If

        Dim s4 As String = ""
        Dim odds As String

        Dim co As Integer = 0
        Dim ci As Integer = 0

        Dim s6 As String
        Dim s7 As String
        Dim s8 As String

        s6 = ""
        s7 = ""
        s8 = ""

        Dim fColor2 As Color

        ' While the worker runs only the waiting text in grey is shown; the verdict, cost text and
        ' three-column layout are skipped because s7 stays empty and the text contains no "odds".
        If game.EditObj.OddsCalcStarted Then
            odds = "calculating..."
            fColor = Color.FromArgb(255, 120, 120, 120)
        Else
            ' co and ci keep the 26 and 28 totals before the run-count branch overwrites the two
            ' variables; they feed the cost estimate and the ODDS column.
            co = totalExpectationTotalFailed
            ci = totalExpectationTotalWon

            ' The tooltip reads successCount as successful attacks, failedCount as failed
            ' ones and standoffCount as standoffs, each standoff counting half a failure
            ' here. Both sums get +1 so that zero successes can't divide by zero. Example: 6
            ' successes, 3 failures and 1 standoff give Won = 3000 + 500 + 1 = 3501 and Failed
            ' = 6000 + 1 = 6001, so winProb is 0.583.
            If useRunCounts Then
                totalExpectationTotalWon = 1000 * failedCount + 500 * standoffCount
                totalExpectationTotalFailed = 1000 * successCount
                totalExpectationTotalWon += 1
                totalExpectationTotalFailed += 1

                ' winProb is then reduced to a fixed ratio of Won to Failed by the bands below.
                ' The 0.583 case above falls under 0.7 and becomes 1 : 2; a winProb of 1.3 falls
                ' under 1.42 and becomes 2 : 1.
                Dim winProb = Math.Round(totalExpectationTotalWon / totalExpectationTotalFailed, 3)

                co += 1
                ci += 1

                Dim lossProb = Math.Round(ci / co, 3)

                'lowest 1
                If winProb < 0.01 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 40
                ElseIf winProb < 0.04 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 20
                ElseIf winProb < 0.1 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 10
                ElseIf winProb < 0.3 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 5
                ElseIf winProb < 0.5 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 3
                ElseIf winProb < 0.7 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 2
                ElseIf winProb < 0.9 Then
                    totalExpectationTotalWon = 2
                    totalExpectationTotalFailed = 3
                ElseIf winProb < 1.1 Then
                    totalExpectationTotalWon = 1
                    totalExpectationTotalFailed = 1
                ElseIf winProb < 1.25 Then
                    totalExpectationTotalWon = 3
                    totalExpectationTotalFailed = 2
                ElseIf winProb < 1.42 Then
                    totalExpectationTotalWon = 2
                    totalExpectationTotalFailed = 1
                ElseIf winProb < 1.66 Then
                    totalExpectationTotalWon = 3
                    totalExpectationTotalFailed = 1
                ElseIf winProb < 2.5 Then
                    totalExpectationTotalWon = 5
                    totalExpectationTotalFailed = 1
                ElseIf winProb < 5 Then
                    totalExpectationTotalWon = 10
                    totalExpectationTotalFailed = 1
                ElseIf winProb < 10 Then
                    totalExpectationTotalWon = 20
                    totalExpectationTotalFailed = 1
                Else
                    totalExpectationTotalWon = 40
                    totalExpectationTotalFailed = 1
                End If

            End If


            ' Scaled by 100 before the comparisons. Continuing the 1 : 2 case: Won 100 and Failed
            ' 200, so the Failed-greater branch computes lp3 = 0.5, inverts it to 2, which falls
            ' in the under-3 band, and gives "odds  2 : 1".
            totalExpectationTotalWon *= 100
            totalExpectationTotalFailed *= 100

            Dim odds1 As Integer
            Dim odds2 As Integer

            odds1 = totalExpectationTotalWon
            odds2 = totalExpectationTotalFailed

            odds = "odds " & totalExpectationTotalFailed.ToString & " : " & totalExpectationTotalWon.ToString
            ' An empty Won total with at least one preview row reads as no return fire; any other
            ' zero, including an empty preview after a failed calculation, reads as unknown odds.
            If totalExpectationTotalFailed >= 0 AndAlso totalExpectationTotalWon < 1 And preview.Counter > -1 Then
                odds = "No return fire"
            ElseIf totalExpectationTotalFailed < 1 OrElse totalExpectationTotalWon < 1 Then
                odds = "unknown odds"
            ElseIf totalExpectationTotalFailed > totalExpectationTotalWon Then
                Dim lp3 As Single
                lp3 = Math.Round(totalExpectationTotalWon / totalExpectationTotalFailed, 3)
                If lp3 > 5 Then lp3 = Math.Round(lp3, 0)
                s7 = "Victory likely"
                ' A ratio below 1 is inverted and rounded so the text shows a whole number against
                ' 1. Example: Won 100 against Failed 300 gives 0.333, then 3.003, rounded to 3,
                ' which falls in the under-5 band.
                If lp3 < 1 AndAlso lp3 > 0 Then
                    lp3 = 1 / lp3
                    lp3 = Math.Round(lp3)
                    If lp3 < 1.5 Then
                        s7 = "Small chance for failure"
                        fColor = Color.FromArgb(255, 210, 200, 50)
                    ElseIf lp3 < 2 Then
                        s7 = "Probable victory"
                        fColor = Color.FromArgb(255, 170, 200, 50)
                    ElseIf lp3 < 3 Then
                        s7 = "Victory  likely"
                        fColor = Color.FromArgb(255, 130, 200, 50)
                    ElseIf lp3 < 5 Then
                        s7 = "Victory very likely"
                        fColor = Color.FromArgb(255, 90, 200, 50)
                    ElseIf lp3 < 10 Then
                        s7 = "Victory extremly likely"
                        fColor = Color.FromArgb(255, 50, 200, 50)
                    Else
                        s7 = "Victory extremly likely"
                        fColor = Color.FromArgb(255, 0, 210, 50)
                    End If

                    odds = "odds  " & lp3.ToString & " : 1"
                ElseIf lp3 = 0 Then
                    odds = "Overwhelming"
                    s7 = "Victory extremly likely"
                    fColor = Color.FromArgb(255, 0, 210, 50)
                Else
                    If lp3 < 1.5 Then
                        s7 = "Small chance for victory"
                        fColor = Color.FromArgb(255, 220, 210, 50)
                    ElseIf lp3 < 2 Then
                        s7 = "Probable failure"
                        fColor = Color.FromArgb(255, 220, 170, 50)
                    ElseIf lp3 < 3 Then
                        s7 = "Failure likely"
                        fColor = Color.FromArgb(255, 220, 130, 50)
                    ElseIf lp3 < 5 Then
                        s7 = "Failure very likely"
                        fColor = Color.FromArgb(255, 220, 90, 50)
                    ElseIf lp3 < 10 Then
                        s7 = "Failure extremely likely"
                        fColor = Color.FromArgb(255, 220, 50, 50)
                    Else
                        s7 = "Failure extremely likely"
                        fColor = Color.FromArgb(255, 220, 10, 50)
                    End If

                    odds = "odds  1 : " & lp3.ToString
                End If
            ElseIf totalExpectationTotalWon > totalExpectationTotalFailed Then
                ' Mirror of the branch above with the two totals swapped and the verdict wording
                ' reversed; lp3 of 0 here reads as impossible.
                Dim lp3 As Single

                lp3 = Math.Round(totalExpectationTotalFailed / totalExpectationTotalWon, 3)

                If lp3 > 5 Then lp3 = CInt(Math.Round(lp3, 0))
                s7 = "Failure likely"
                If lp3 < 1 AndAlso lp3 > 0 Then
                    lp3 = 1 / lp3
                    lp3 = Math.Round(lp3)

                    If lp3 < 1.5 Then
                        s7 = "Small chance for victory"
                        fColor = Color.FromArgb(255, 220, 210, 50)
                    ElseIf lp3 < 2 Then
                        s7 = "Probable failure"
                        fColor = Color.FromArgb(255, 220, 170, 50)
                    ElseIf lp3 < 3 Then
                        s7 = "Failure likely"
                        fColor = Color.FromArgb(255, 220, 130, 50)
                    ElseIf lp3 < 5 Then
                        s7 = "Failure very likely"
                        fColor = Color.FromArgb(255, 220, 90, 50)
                    ElseIf lp3 < 10 Then
                        s7 = "Failure extremely likely"
                        fColor = Color.FromArgb(255, 220, 50, 50)
                    Else
                        s7 = "Failure extremely likely"
                        fColor = Color.FromArgb(255, 220, 10, 50)
                    End If

                    odds = "odds  1 : " & lp3.ToString
                ElseIf lp3 = 0 Then
                    odds = "Impossible"
                    fColor = Color.FromArgb(255, 220, 10, 50)
                Else
                    If lp3 < 1.5 Then
                        s7 = "Small chance for failure"
                        fColor = Color.FromArgb(255, 210, 200, 50)
                    ElseIf lp3 < 2 Then
                        s7 = "Probable victory"
                        fColor = Color.FromArgb(255, 170, 200, 50)
                    ElseIf lp3 < 3 Then
                        s7 = "Victory likely"
                        fColor = Color.FromArgb(255, 130, 200, 50)
                    ElseIf lp3 < 5 Then
                        s7 = "Victory very likely"
                        fColor = Color.FromArgb(255, 90, 200, 50)
                    ElseIf lp3 < 10 Then
                        s7 = "Victory extremely likely"
                        fColor = Color.FromArgb(255, 50, 200, 50)
                    Else
                        s7 = "Victory extremely likely"
                        fColor = Color.FromArgb(255, 0, 210, 50)
                    End If

                    odds = "odds  " & lp3.ToString & " : 1"
                End If

            ElseIf totalExpectationTotalWon = totalExpectationTotalFailed And totalExpectationTotalWon > 0 Then
                odds = "odds 1:1"
            End If


            totalExpectationTotalWon = odds1
            totalExpectationTotalFailed = odds2

            totalExpectationTotalWon = ci
            totalExpectationTotalFailed = co

            ' The cost estimate runs when a verdict was chosen or for any ranged attack. s7 is
            ' emptied first, so the verdict wording is replaced by the loss wording, and the cost
            ' bands set fColor again, replacing the verdict colour.
            If s7.Length > 0 OrElse game.EditObj.OrderType = 11 Then

                Dim f2 As Single
                f2 = 1

                If ci > 0 Then
                    f2 = co / ci
                Else
                    If co > 0 Then f2 = co / 1
                End If

                s7 = s7 & " - "

                Dim cost1 As Single
                Dim cost2 As Single

                cost1 = 0
                cost2 = 0

                s7 = ""

                Dim q As Integer

                ' q is the friendly loss weight (code 3001) and w the enemy one (3002), matching
                ' the friendly and enemy loss lines in the tooltip.
                q = modf
                Dim w As Integer
                w = modf2

                If w > 0 Then
                    cost2 = (w * 100) / (modf6 + modf4 + modf2)
                End If

                If q > 0 Then
                    cost1 = (q * 100) / (modf5 + modf3 + modf)
                End If

                ' When the enemy loses more, f2 is the ratio of the weights, capped by the enemy
                ' weight's size: under 42 at most 1.5, under 98 at most 2, under 210 at most 3,
                ' under 462 at most 5. Example: w 80, q 10 gives 8, capped to 2, which reads
                ' "light cost for enemy".
                If w > 0 AndAlso w > q Then
                    f2 = w / Math.Max(1, q)

                    If w < 42 Then f2 = Math.Min(f2, 1.5)
                    If w < 98 Then f2 = Math.Min(f2, 2)
                    If w < 210 Then f2 = Math.Min(f2, 3)
                    If w < 462 Then f2 = Math.Min(f2, 5)
                ElseIf q > 0 AndAlso q > w Then
                    ' When we lose more, f2 is the same ratio but with a floor that falls as our
                    ' weight grows. Example: q 120, w 10 gives 0.083, raised to 0.25 by the
                    ' 98-to-210 band, which reads "extreme extra cost (for us)" with s8 "+++".
                    f2 = w / Math.Max(1, q)

                    If f2 < 0 Then
                        f2 = 0
                    End If

                    If q < 42 Then f2 = Math.Max(f2, 0.8)
                    If q >= 42 AndAlso q < 98 Then f2 = Math.Max(f2, 0.5)
                    If q >= 98 AndAlso q < 210 Then f2 = Math.Max(f2, 0.25)
                    If q >= 210 AndAlso q < 462 Then f2 = Math.Max(f2, 0.125)
                    If q >= 462 Then f2 = Math.Max(f2, 0.062)

                ElseIf ci > 0 Then
                    ' With equal or zero weights the 26 and 28 totals decide instead, mapped to
                    ' fixed values: co/ci above 10 gives 3, above 1 gives 2, above 0.6 gives 0.75,
                    ' otherwise 0.5. With ci 0 the bands below use co alone, and with both 0 f2 is
                    ' 1.
                    f2 = co / ci
                    If f2 > 10 Then
                        f2 = 3
                    ElseIf f2 > 1 Then
                        f2 = 2
                    ElseIf f2 > 0.6 Then
                        f2 = 0.75
                    Else
                        f2 = 0.5
                    End If

                ElseIf co > 0 Then
                    f2 = co / 1
                    If f2 > 100 Then
                        f2 = 3
                    ElseIf f2 > 10 Then
                        f2 = 2
                    ElseIf f2 > 2 Then
                        f2 = 1.5
                    Else
                        f2 = 1
                    End If
                Else
                    f2 = 1

                End If
                ' f2 chooses the loss wording and colour; s6 collects plus signs for the enemy and
                ' s8 for our side, and one of them becomes the LOSSES column text. The bands are
                ' checked from the top, so f2 of exactly 2 reads "light cost for enemy".
                If f2 > 5 Then
                    s7 = s7 & "extreme cost for enemy"
                    fColor = Color.FromArgb(255, 0, 210, 50)
                    s6 = "++++"
                ElseIf f2 > 3 Then
                    s7 = s7 & "heavy cost for enemy"
                    fColor = Color.FromArgb(255, 50, 200, 50)
                    s6 = "+++"
                ElseIf f2 > 2 Then
                    s7 = s7 & "medium cost for enemy"
                    fColor = Color.FromArgb(255, 90, 200, 50)
                    s6 = "++"
                ElseIf f2 > 1.5 Then
                    s7 = s7 & "light cost for enemy"
                    fColor = Color.FromArgb(255, 130, 200, 50)
                    s6 = "+"
                ElseIf f2 > 1 Then
                    s7 = s7 & "equal losses"
                    fColor = Color.FromArgb(255, 150, 200, 50)
                    s6 = "+/-"
                ElseIf f2 > 0.9 Then
                    s7 = s7 & "equal losses"
                    fColor = Color.FromArgb(255, 170, 170, 50)
                    s6 = "+/-"
                ElseIf f2 > 0.8 Then
                    s7 = s7 & "light extra cost (for us)"
                    s8 = "+"
                    fColor = Color.FromArgb(255, 190, 150, 50)
                ElseIf f2 > 0.5 Then
                    s7 = s7 & "medium extra cost (for us)"
                    s8 = "++"
                    fColor = Color.FromArgb(255, 200, 130, 50)
                ElseIf f2 > 0.25 Then
                    s7 = s7 & "heavy extra cost (for us)"
                    s8 = "++"
                    fColor = Color.FromArgb(255, 210, 100, 50)
                ElseIf f2 > 0.125 Then
                    s7 = s7 & "extreme extra cost (for us)"
                    s8 = "+++"
                    fColor = Color.FromArgb(255, 220, 70, 50)
                ElseIf f2 >= 0 Then
                    s7 = s7 & "extreme extra cost (for us)"
                    fColor = Color.FromArgb(255, 220, 50, 50)
                    s8 = "++++"
                ElseIf game.EditObj.OrderType = 11 Then
                    s7 = s7 & "Unknown Odds"
                    s6 = "?"
                End If

            End If

        End If

        ' The panel is painted black and then tinted with fColor at alpha 155, so the verdict or
        ' cost colour shows as the panel's background.
        DrawMod.DrawBlock(graphicsObj, 468, 556, 344, 80, 0, 0, 0, 255)
        DrawMod.DrawBlock(graphicsObj, 468, 556, 344, 80, fColor.R, fColor.G, fColor.B, 155)
        DrawMod.DrawRectangle(graphicsObj, 468, 556, 344, 80, 255, 255, 255, 255, 2)

        size = graphicsObj.MeasureString(odds, game.introFont2)


        ' The three-column layout (ODDS, CHANCE, LOSSES) applies only when Product is 6,
        ' SubProduct is above 0 and the odds text is a real result, containing "odds" or "return
        ' fire" but not "unknown"; otherwise the odds text is drawn centred, in introFont1 when it
        ' measures wider than 300 pixels and introFont2 otherwise.
        If game.Data.SubProduct > 0 And game.Data.Product = 6 And (InStr(odds, "odds") > 0 Or InStr(odds, "return fire") > 0) And InStr(odds, "unknown") < 1 Then
            If s7 = "" Then s7 = "For a result in your favor"
            If useRunCounts = True Then

                DrawMod.DrawBlock(graphicsObj, 583, 556, 115, 80, 0, 0, 0, 65)
                DrawMod.DrawBlock(graphicsObj, 468, 556, 344, 25, 255, 255, 255, 255)

                DrawMod.drawLine(graphicsObj, 583, 556, 583, 636, Color.White, 1)
                DrawMod.drawLine(graphicsObj, 698, 556, 698, 636, Color.White, 1)

                Dim lp3 As Single
                ' ODDS column from the raw totals, clamped to 1 to 99 and rounded by CInt.
                ' Example: co 450, ci 89 gives 450 / 90 = 5, shown "5 : 1"; co 0 and ci 0 gives 0,
                ' clamped to 1, shown "1 : 1".
                If co > ci Then
                    lp3 = co / (ci + 1)
                    If lp3 > 99 Then lp3 = 99
                    If lp3 < 1 Then lp3 = 1
                    s4 = CInt(lp3).ToString & " : 1"
                Else
                    Dim lp4 As Single
                    lp4 = ci / (co + 1)
                    If lp4 > 99 Then lp4 = 99
                    If lp4 < 1 Then lp4 = 1
                    s4 = "1 : " & CInt(lp4).ToString
                End If

                Dim i2 As Integer = 0
                ' CHANCE is the share of successful runs, so 6 successes, 3 failures and 1
                ' standoff show 60%; with no successes it stays 0% and the division is skipped.
                If successCount > 0 Then i2 = CInt((100 * successCount) / (successCount + failedCount + standoffCount))

                Dim s5 As String
                s5 = i2.ToString & "%"

                Dim s6a As String

                If s6.Length > 0 Then
                    s6a = "Enemy" & s6
                ElseIf s8.Length > 0 Then
                    s6a = "Friendly" & s8
                End If

                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, "ODDS", game.BradatroFont4, 582 - 56, 559, System.Drawing.Color.Black, False)
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, s4, game.BradatroFont2, 582 - 56, 594, System.Drawing.Color.White, False)

                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, "CHANCE", game.BradatroFont4, 640, 559, System.Drawing.Color.Black, False)
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, s5, game.BradatroFont3, 640, 599, System.Drawing.Color.White, False)

                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, "LOSSES", game.BradatroFont4, 583 + 172, 559, System.Drawing.Color.Black, False)
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, s6a, game.BradatroFont4, 583 + 172, 599, System.Drawing.Color.White, False)

                Dim loss1 As Integer
                Dim loss2 As Integer

                ' Loss weights are scaled by 10/14 and shown in tenths: modf 35 gives 25, shown as
                ' 2.5 sub formations. Each is raised to at least 1, so the tooltip never shows
                ' less than 0.1.
                loss1 = CInt(modf * 10 / 14)
                loss2 = CInt(modf2 * 10 / 14)

                If loss1 < 1 Then loss1 = 1
                If loss2 < 1 Then loss2 = 1

                Dim tempStr As String
                tempStr = vbCrLf & "Friendly losses expected: " & (Math.Round(loss1 / 10, 1)).ToString & " sub formations." & vbCrLf & "Enemy losses expected: " & (Math.Round(loss2 / 10, 1)).ToString & " sub formations."
                AddMouse(New Rectangle(468, 556, 344, 80), "Odds", "Odds is based on combat strength odds. In this case " & CStr(co) & " versus " & CStr(ci) & "." & vbCrLf & vbCrLf & "Chance signifies the chance to 'take' the Hex. " & vbCrLf & "Of a total of " & CStr(runCount) & " simulation runs there was: " & CStr(successCount) & "x succesful attack, " & CStr(failedCount) & "x failed attacks and " & CStr(standoffCount) & "x standoffs." & vbCrLf & vbCrLf & "Losses signifies which side will incur more losses during the fighting. We expect the following losses: " & tempStr, -1, -1)
            Else

                ' Without run counts there is no CHANCE column and the tooltip leaves out the
                ' simulation line; ODDS and LOSSES are built as in the branch above.
                DrawMod.DrawBlock(graphicsObj, 468, 556, 344, 25, 255, 255, 255, 255)

                DrawMod.DrawBlock(graphicsObj, 583, 556, 115, 80, 0, 0, 0, 65)
                DrawMod.drawLine(graphicsObj, 583, 556, 583, 636, Color.White, 1)
                DrawMod.drawLine(graphicsObj, 698, 556, 698, 636, Color.White, 1)

                Dim lp3 As Single
                If co > ci Then
                    lp3 = co / (ci + 1)
                    If lp3 > 99 Then lp3 = 99
                    If lp3 < 1 Then lp3 = 1
                    s4 = CInt(lp3).ToString & " : 1"
                Else
                    Dim lp4 As Single
                    lp4 = ci / (co + 1)
                    If lp4 > 99 Then lp4 = 99
                    If lp4 < 1 Then lp4 = 1
                    s4 = "1 : " & CInt(lp4).ToString
                End If

                Dim i2 As Integer = 0
                If successCount > 0 Then i2 = CInt((100 * successCount) / (successCount + failedCount + standoffCount))

                Dim s5 As String
                s5 = "ATTACK"

                Dim s6a As String

                If s6.Length > 0 Then
                    s6a = "Enemy" & s6
                ElseIf s8.Length > 0 Then
                    s6a = "Friendly" & s8
                End If

                Dim loss1 As Integer
                Dim loss2 As Integer

                loss1 = CInt(modf * 10 / 14)
                loss2 = CInt(modf2 * 10 / 14)

                If loss1 < 1 Then loss1 = 1
                If loss2 < 1 Then loss2 = 1

                Dim tempStr As String
                tempStr = vbCrLf & "Friendly losses expected: " & (Math.Round(loss1 / 10, 1)).ToString & " sub formations." & vbCrLf & "Enemy losses expected: " & (Math.Round(loss2 / 10, 1)).ToString & " sub formations."
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, "ODDS", game.BradatroFont4, 582 - 56, 559, System.Drawing.Color.Black, False)
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, s4, game.BradatroFont2, 582 - 56, 594, System.Drawing.Color.White, False)

                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, "LOSSES", game.BradatroFont4, 583 + 172, 559, System.Drawing.Color.Black, False)
                DrawMod.DrawTextColouredBradatroCenter(graphicsObj, s6a, game.BradatroFont4, 583 + 172, 599, System.Drawing.Color.White, False)

                AddMouse(New Rectangle(468, 556, 344, 80), "Odds", "Odds is based on combat strength odds. In this case " & CStr(co) & " versus " & CStr(ci) & "." & vbCrLf & vbCrLf & "Losses signifies which side will incur more losses during the fighting. We expect the following losses: " & tempStr, -1, -1)

            End If
        ElseIf size.Width > 300 Then
            DrawMod.DrawTextColouredBradatroCenter(graphicsObj, odds, game.introFont1, 640, 578, System.Drawing.Color.White, False)
        Else
            DrawMod.DrawTextColouredBradatroCenter(graphicsObj, odds, game.introFont2, 640, 571, System.Drawing.Color.White, False)
        End If

        ' Releases the block taken before the odds section; preview is not read after this point.
        oddsThreadBlock = False


        ' Attacking box at the lower left lists every chosen unit. In large-icon mode a unit that
        ' is also in EL is drawn, with a cyan frame and percentage badge for a partial attack; one
        ' missing from EL gets no large icon. After the layout a 37-pixel mouse area is added for
        ' every attacker, so in large mode a tile has two areas carrying the same unit number.
        iconcount = 0
        x = 64
        y = 534

        If game.SelectX = -1 Then Exit Sub

        DrawMod.DrawBlock(graphicsObj, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x, y, 371, 212, 255, 255, 255, 255, 1)

        DrawMod.DrawBlock(graphicsObj, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

        s1 = "Attacking Forces"
        size = graphicsObj.MeasureString(s1, game.BradatroFont4)

        DrawMod.DrawTextColouredBradatro(graphicsObj, s1, game.BradatroFont4, CInt(x + 120 + 70 - size.Width / 2), y - 10, System.Drawing.Color.White, False)

        possibleUnits = -1

        For dd = 0 To previewUnitList.counter
            h = previewUnitList.unr(dd)

            possibleUnits += 1
            If showIcons = True Then
                If possibleUnits <= 3 Then
                    c = x + 22 + possibleUnits * 84
                    d2 = y + 25
                Else
                    c = x + 22 + (possibleUnits - 4) * 84
                    d2 = y + 25 + 84
                End If

                Display = False
                If game.EditObj.UnitSelected = h Then Display = True

                s = "Left click to select / de-select in attack participation."

                Dim eln As Integer = -1
                ' Linear search for the unit's EL index; -1 means it is not eligible under the
                ' current order type.
                For qq = 0 To EL.counter
                    If EL.unr(qq) = h Then eln = qq
                Next

                If eln > -1 Then
                    If EL.data(eln) > 0 And EL.data(eln) < 100 Then
                        DrawMod.DrawBlock(graphicsObj, c - 4, d2 - 4, 83, 83, 0, 188, 200, 255)
                        game.CustomBitmapObj.DrawUnitBig(h, Display, graphicsObj, c, d2, False, -1, -1, -1, False)
                    Else
                        game.CustomBitmapObj.DrawUnitBig(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False)
                    End If
                End If

                If eln > -1 AndAlso EL.data(eln) > 0 And EL.data(eln) < 100 Then
                    DrawMod.DrawRectangle(graphicsObj, c, d2, 75, 75, 0, 0, 0, 200, 1)
                    DrawMod.DrawBlock(graphicsObj, c + 36 - 19, d2 + 36 - 8, 38, 16, 0, 188, 200, 255)
                    DrawMod.DrawRectangle(graphicsObj, c + 36 - 19, d2 + 36 - 8, 38, 16, 0, 0, 0, 200, 1)

                    DrawMod.DrawTextColouredConsoleCenter(graphicsObj, EL.data(eln).ToString & "%", game.BradatroFont4, c + 36, d2 + 36 - 9, System.Drawing.Color.WhiteSmoke)
                    s = s & vbCrLf & "This Unit will only be able to do a partial attack with " & EL.data(eln).ToString & "% of its troops."

                End If

                If eln > -1 Then AddMouse(New Rectangle(c, d2, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(h).Name & " (" & CStr(game.Data.UnitObj(h).X) & "," & CStr(game.Data.UnitObj(h).Y) & ")", s, 10000 + h, -1)
            Else
                If possibleUnits <= 5 Then
                    c = x + 22 + possibleUnits * 48
                    d2 = y + 25
                ElseIf possibleUnits <= 11 Then
                    c = x + 22 + (possibleUnits - 6) * 48
                    d2 = y + 25 + 45
                ElseIf possibleUnits <= 17 Then
                    c = x + 22 + (possibleUnits - 12) * 48
                    d2 = y + 25 + 90
                Else
                    c = x + 22 + (possibleUnits - 18) * 48
                    d2 = y + 25 + 135
                End If

                Display = False
                If game.EditObj.UnitSelected = h Then Display = True
                game.CustomBitmapObj.DrawUnit(h, Display, graphicsObj, c, d2, True, -1, -1, -1, False, -1)
            End If


            AddMouse((New Rectangle(c, d2, 37, 37)), "FRIENDLY UNIT: " & game.Data.UnitObj(h).Name & " (" & CStr(game.Data.UnitObj(h).X) & "," & CStr(game.Data.UnitObj(h).Y) & ")", "Left click to select / de-select in attack participation.", 10000 + h, -1)
        Next

        ' Combat totals table at the top right, built as a list: one row per unit group with
        ' attacker and defender troop counts, then stack points, hidden troops and recon.
        iconcount = 0
        x = 842
        y = 30

        Dim tempListObj As ListClass
        ' Counters indexed by the sub-formation type's UnitGroup, 0 to 99; facingAttList marks
        ' directions 1 to 6 from which an attacker stands.
        Dim defenderList(99) As Integer
        Dim attackerList(99) As Integer

        tempListObj = New ListClass

        tempListObj.add("UNITGROUP", -1, "ATTACKER", "DEFENDER", "", "", -1, Nothing, -1)

        Dim sp1 As Integer = 0
        Dim atkStack As Integer = 0
        Dim defStack As Integer = 0

        Dim facingAttList(6) As Integer

        Dim defRegime As Integer
        ' When the target hex belongs to the side to move, defRegime is -1 and the defender's
        ' recon average is not collected.
        defRegime = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
        If defRegime = game.Data.Turn Then defRegime = -1

        Dim h3 As Integer
        Dim h4 As Coordinate

        Dim dist As Integer

        Dim dirr As Integer
        Dim limit1 As Integer
        Dim limit2 As Integer

        Dim inAttackRange As Boolean
        Dim reconDef As Integer
        Dim reconPts As Integer

        Dim qty As Integer
        Dim sfQty As Integer = 0

        For dd = 0 To previewUnitList.counter
            h = previewUnitList.unr(dd)

            ' For each attacking sub-formation, troops are Qty times the type's Ratio, with a
            ' Ratio of 0 or less counted as 1, so Qty 5 and Ratio 10 adds 50 to its group; stack
            ' points add Frontage times Qty. For a ranged attack a sub-formation whose artillery
            ' and direct ranges are both below the distance is left out.
            dist = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y, 0, 9)

            For h2 = 0 To game.Data.UnitObj(h).SFCount
                sp1 = game.Data.UnitObj(h).SFList(h2)
                If defRegime > -1 Then
                    reconDef += game.Data.SFObj(sp1).Qty
                    ' reconPts is a quantity-weighted sum of the defender's recon at each
                    ' attacker's hex, turned into an average below: 10 troops at recon 40 and 5 at
                    ' recon 10 give (400 + 50) / 15 = 30.
                    reconPts += game.Data.SFObj(sp1).Qty * game.Data.MapObj(0).HexObj(game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y).get_ReconPts(defRegime)
                End If
                limit1 = game.Data.SFObj(sp1).Type
                limit2 = game.Data.SFObj(sp1).Qty * If(game.Data.SFTypeObj(limit1).Ratio > 0, game.Data.SFTypeObj(limit1).Ratio, 1)
                h3 = game.Data.SFTypeObj(limit1).UnitGroup

                inAttackRange = True

                If game.EditObj.OrderType = 11 AndAlso game.Data.SFTypeObj(limit1).ArtRange < dist AndAlso game.Data.SFTypeObj(limit1).directRange < dist Then inAttackRange = False

                If inAttackRange = True Then
                    attackerList(h3) += limit2
                    atkStack += game.Data.SFTypeObj(limit1).Frontage * game.Data.SFObj(sp1).Qty
                End If

                ' Direction from the target to the attacker's hex; only values 1 to 6 are marked,
                ' and a direction used by several units is counted once.
                sp1 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, 0, game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y, 0)
                If sp1 >= 1 And sp1 <= 6 Then
                    facingAttList(sp1) = 1
                End If

            Next
        Next

        If reconDef > 0 Then
            reconPts = CInt(reconPts / reconDef)
        Else
            reconPts = 0
        End If
        If game.Data.UnitObj(h).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            h4.x = 3
        Else
            h4 = game.HandyFunctionsObj.GetReconMinusHide(h, game.Data.Turn, False)
        End If

        ' The target hex's existing stack for the side to move is added: the artillery stack for
        ' ranged attacks, the battle stack otherwise.
        If game.EditObj.OrderType = 11 Then
            atkStack += game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).get_BattleStackArt(game.Data.Turn)
        Else

            atkStack += game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).get_BattleStack(game.Data.Turn)

        End If


        Dim seenEnemyStack As Boolean = False
        Dim seenEnemy As Boolean = False

        ' Defenders: only units we can see count. Per sub-formation, recon minus hide above 1
        ' reveals its numbers; at most 1 leaves them out and marks the defender column as
        ' uncertain.
        For dd = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(dd)
            If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then
                seenEnemy = True
                For h2 = 0 To game.Data.UnitObj(h).SFCount
                    sp1 = game.Data.UnitObj(h).SFList(h2)
                    limit1 = game.Data.SFObj(sp1).Type
                    limit2 = game.Data.SFObj(sp1).Qty * If(game.Data.SFTypeObj(limit1).Ratio > 0, game.Data.SFTypeObj(limit1).Ratio, 1)
                    h3 = game.Data.SFTypeObj(limit1).UnitGroup
                    h4 = game.HandyFunctionsObj.GetReconMinusHide(h, game.Data.Turn, False)
                    If h4.x > 1 Then
                        sfQty = game.Data.SFObj(sp1).Qty
                        ' At exactly 2, with fog of war on and an enemy unit, the quantity is
                        ' shown with noise: fac1 is h4.y over the span RuleVar(56) - RuleVar(55),
                        ' and the factor is uniform between fac1 and 2 - fac1. Example: fac1 0.5
                        ' turns Qty 10 into something from 5 to 15, never below 1.
                        ' RandomizeForUnit runs just before Rnd, and Randomize() afterwards
                        ' reseeds from the system timer.
                        If h4.x < 3 AndAlso game.Data.FOWOn = True AndAlso game.Data.UnitObj(h).Regime <> game.Data.Turn AndAlso h4.x = 2 Then
                            game.HandyFunctionsObj.RandomizeForUnit(h, h2)
                            Dim fac1, fac2, fac3 As Single
                            fac1 = h4.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                            fac2 = (1 - fac1) * 2
                            fac3 = fac2 * Rnd() + fac1
                            sfQty = CInt(fac3 * sfQty)
                            If sfQty < 1 Then sfQty = 1
                            limit2 = sfQty * If(game.Data.SFTypeObj(limit1).Ratio > 0, game.Data.SFTypeObj(limit1).Ratio, 1)
                            Randomize()
                        End If
                        defenderList(h3) += limit2
                        defStack += game.Data.SFTypeObj(limit1).Frontage * sfQty
                    Else
                        seenEnemyStack = True
                    End If
                Next
            End If
        Next

        ' With no visible enemy at all, every defender cell is shown as unknown.
        If seenEnemy = False Then seenEnemyStack = True

        Dim lp As Integer

        lp = 0
        Dim grp As Integer

        ' A row is added for each group with troops on either side, named by TempString(400 +
        ' group). A defender count of 0 shows "?" when any defending troops were hidden. With no
        ' rows at all a single group 0 row is added so the table is never empty.
        For dd = 0 To 99
            If attackerList(dd) > 0 Or defenderList(dd) > 0 Then
                lp += 1
                If defenderList(dd) = 0 And seenEnemyStack = True Then
                    tempListObj.add(game.Data.TempString(400 + dd), -1, LTrim$(Str$(attackerList(dd))), "?", "", "", -1, Nothing, -1)
                Else
                    tempListObj.add(game.Data.TempString(400 + dd), -1, LTrim$(Str$(attackerList(dd))), LTrim$(Str$(defenderList(dd))), "", "", -1, Nothing, -1)
                End If
            End If
        Next
        If lp = 0 Then
            dd = 0

            tempListObj.add(game.Data.TempString(400 + dd), -1, LTrim$(Str$(attackerList(dd))), "?", "", "", -1, Nothing, -1)
        End If


        Dim facingCounter As Integer = 0

        For dd = 1 To 6
            If facingAttList(dd) > 0 Then
                facingCounter += 1
            End If
        Next

        ' The attacker stack limit is RuleVar(31) per direction attacked from, so attackers from 2
        ' directions get 2 × RuleVar(31); a ranged attack uses RuleVar(834) instead. The defender
        ' limit is RuleVar(30).
        Dim spval As Integer = CInt(game.Data.RuleVar(31) * facingCounter)
        Dim spval2 As Integer = CInt(game.Data.RuleVar(30))

        If game.EditObj.OrderType = 11 Then
            spval = CInt(game.Data.RuleVar(834))
        End If

        If defStack = 0 And seenEnemyStack = True Then
            tempListObj.add("Stack Points", -1, LTrim$(Str$(atkStack)) & " / " & LTrim$(Str$(spval)), "? / " & LTrim$(Str$(spval2)), "", "", -1, Nothing, -1)
        Else
            tempListObj.add("Stack Points", -1, LTrim$(Str$(atkStack)) & " / " & LTrim$(Str$(spval)), LTrim$(Str$(defStack)) & " / " & LTrim$(Str$(spval2)), "", "", -1, Nothing, -1)
        End If

        Dim ul2 As UnitList
        ul2 = New UnitList

        For dd = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(dd)
            If game.HandyFunctionsObj.CanWeSeeUnit(h, game.Data.Turn, -1, -1) > 0 Then ul2.add(h, -1, -1, -1)
        Next

        ' The hidden-troops percentage is computed over visible enemy units only, with the last
        ' argument True for anything other than a regular attack.
        If ul2.counter > -1 Then

            Dim result As Integer
            If game.EditObj.OrderType = 2 Then
                result = game.HandyFunctionsObj.GetUnitHiddenTroopsPercWhenCombat(ul2, False)
            Else
                result = game.HandyFunctionsObj.GetUnitHiddenTroopsPercWhenCombat(ul2, True)
            End If
            tempListObj.add("Init Trp Hidden", -1, "-", CStr(result) & "%", "", "", -1, Nothing, -1)
        End If


        ' Our effective recon on the target against the RuleVar(56) maximum; the enemy's value is
        ' shown only without fog of war, using the averaged reconPts from the attacker loop.
        If game.Data.FOWOn = True Then
            tempListObj.add("Recon Points", -1, LTrim$(Str$(game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon))) & " / " & LTrim$(Str$(game.Data.RuleVar(56))), "? / " & LTrim$(Str$(game.Data.RuleVar(56))), "", "", -1, Nothing, -1)
        Else
            tempListObj.add("Recon Points", -1, LTrim$(Str$(game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon))) & " / " & LTrim$(Str$(game.Data.RuleVar(56))), LTrim$(Str$(game.HandyFunctionsObj.GetEffectiveRecon(reconPts))) & " / " & LTrim$(Str$(game.Data.RuleVar(56))), "", "", -1, Nothing, -1)
        End If


        DrawMod.DrawBlock(graphicsObj, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x, y, 371, 212, 255, 255, 255, 255, 1)

        DrawMod.DrawBlock(graphicsObj, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(graphicsObj, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)


        s1 = "Combat Totals"
        size = graphicsObj.MeasureString(s1, game.BradatroFont4)

        DrawMod.DrawTextColouredBradatro(graphicsObj, s1, game.BradatroFont4, CInt(x + 120 + 70 - size.Width / 2), y - 10, System.Drawing.Color.White, False)

        possibleUnits = -1
        Dim nr As Integer = 7

        ' The table is painted once into a bitmap and copied; the list part is not registered with
        ' AddSubPart, so it takes no clicks or tooltips.
        Dim spo As ListSubPartClass = New ListSubPartClass(tempListObj, nr + 1, 330, -1, game, False, "", False, False, 0, True, 200, False, OwnBitmap, x + 20, y + 25, True, game.BradatroFont4, 20, False, False)
        Dim bmp2 As Bitmap = spo.Paint()


        DrawMod.DrawSimple(graphicsObj, bmp2, x + 20, y + 25)


        ' With RuleVar(482) above 0, at least one attacker and an order type other than 11 or 13,
        ' four variant buttons replace the single one. With no attackers the single button is
        ' built with a different flag and tooltip, and HandleMouseClick does nothing for it
        ' because it checks previewUnitList.counter.
        If game.Data.RuleVar(482) > 0 AndAlso previewUnitList.counter > -1 AndAlso game.EditObj.OrderType <> 11 AndAlso game.EditObj.OrderType <> 13 Then

            ok1id = AddSubPart(New TextButtonPartClass("Probe", 70, "Probe option. Hitpoints +150%, Att -66%, Max combat rounds = 2, Retreat always at 10% loss.", OwnBitmap, 468, 656, False, True, 65, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 468, 656, 70, 65, 1)
            ok2id = AddSubPart(New TextButtonPartClass("Recon", 70, "Recon-In-Force option. Hitpoints +66%, Att -50%, Max combat rounds = 4, Retreat always at 25% losses.", OwnBitmap, 548, 656, False, True, 65, 13, game.BradatroFont4, True, True, "In Force", game.BradatroFont4, False, 0, 0, 0, 0, ""), 548, 656, 70, 65, 1)
            ok3id = AddSubPart(New TextButtonPartClass("Attack", 110, "Regular Attack. Retreat always at 50% losses. No combat round maximum. Click to start an attack [Space]", OwnBitmap, 628, 656, False, True, 65, 13, game.BradatroFont2, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 628, 656, 110, 65, 1)
            ok4id = AddSubPart(New TextButtonPartClass("All-Out", 70, "All-Out Attack option. Hitpoints -50%, Attack + 66%, Retreat only at 75% or more.", OwnBitmap, 748, 656, False, True, 65, 13, game.BradatroFont4, True, True, "Attack", game.BradatroFont4, False, 0, 0, 0, 0, ""), 748, 656, 70, 65, 1)
        Else
            If previewUnitList.counter > -1 Then
                okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Click to start the attack [Space]", OwnBitmap, 468, 656, False, True, 65, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 468, 656, 350, 65, 1)
            Else
                okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Select some attackers in order to be able to attack [Space]", OwnBitmap, 468, 656, True, True, 65, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 468, 656, 350, 65, 1)
            End If

        End If

        ' Cancel, Switch and Map are added on every draw that gets this far.
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 160, "Click to return to main screen [Esc]", OwnBitmap, 670, 112, False, False, 65, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 670, 112, 160, 65, 1)
        switchId = AddSubPart(New TextButtonPartClass("Switch", 160, "Switch between Regular Attack and Ranged Attack preperation", OwnBitmap, 450, 112, False, False, 65, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 450, 112, 160, 65, 1)
        mapButId = AddSubPart(New TextButtonPartClass("Map", 80, "Select elgible Units on the Map instead.", OwnBitmap, 450, 182, False, False, 55, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 450, 182, 80, 55, 1)

        graphicsObj.Dispose()
        graphicsObj = Nothing

    End Sub


    ''' <summary>
    ''' Escape (27) cancels and Space (32) confirms, mirroring the Cancel and attack buttons. Any
    ''' exception is swallowed and an unset result returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim retval As New WindowReturnClass

        Try


            If nr = 27 Then
                'cancel
                BreakOff()

                ' Escape restores the order type from udsUnitOrderMode, clears every tempCanAttack
                ' flag and puts the cached matrices back, so the map returns to its state before
                ' the window.
                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                Dim c As Integer
                For c = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(c).tempCanAttack = False
                Next

                If IsNothing(cacheTempValue) = False Then
                    game.EditObj.TempValue(0) = cacheTempValue.Clone()
                End If

                If IsNothing(cacheTempValue2) = False Then
                    game.EditObj.TempValue2(0) = cacheTempValue2.Clone
                End If

                game.EditObj.TempUnitList = New UnitList
                game.EditObj.HideUnit = oldMode1
                game.EditObj.SpreadUnit = oldMode2
                game.EditObj.TempPossibleUnitList = Nothing
                retval.AddCommand(6, 0)
                retval.SetFlag(True)
                Return retval
            ElseIf nr = 32 Then
                BreakOff()

                ' The worker has been stopped even when no attacker is chosen; in that case
                ' nothing else changes and the result is unset, so the window stays open with no
                ' calculation running until the next redraw starts one.
                game.EditObj.attackTypeOption = 0

                ' Confirming copies the chosen attackers into TempUnitList and sets both
                ' TargetX/TargetY and OrderX/OrderY to the target hex before returning command 6,
                ' 0.
                If previewUnitList.counter > -1 Then
                    Dim c As Integer
                    For c = 0 To game.Data.UnitCounter
                        game.Data.UnitObj(c).tempCanAttack = False
                    Next

                    game.EditObj.HideUnit = oldMode1
                    game.EditObj.SpreadUnit = oldMode2

                    game.EditObj.TempUnitList = New UnitList
                    For c = 0 To previewUnitList.counter
                        game.EditObj.TempUnitList.add(previewUnitList.unr(c), previewUnitList.data(c), previewUnitList.data2(c), previewUnitList.data3(c))
                    Next

                    game.EditObj.TempPossibleUnitList = Nothing

                    game.EditObj.TargetX = game.SelectX
                    game.EditObj.TargetY = game.SelectY

                    game.EditObj.OrderX = game.SelectX
                    game.EditObj.OrderY = game.SelectY

                    retval.AddCommand(6, 0)
                    retval.SetFlag(True)
                    Return retval
                End If
            End If
        Catch e As Exception

        End Try

        Return retval

    End Function

    ''' <summary>
    ''' Clicks are handled in order: the six neighbour hexes of the small map, then unit icons, then
    ''' buttons. Every change to the attacker set calls BreakOff before the list changes and View
    ''' afterwards, which starts a new calculation.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim retval As New WindowReturnClass

        Dim dirr As Integer
        Dim wx As Integer
        Dim wy As Integer
        Dim jp As Coordinate
        Dim c As Integer

        Dim backUp As Integer
        Dim jp2 As Coordinate

        Dim jp3 As Integer
        Dim jp4 As Integer

        Dim lc As Integer
        lc = -1

        ' 574, 302 is where View draws the centre hex (bitmap at 438,150 plus 136,152); the
        ' neighbour offsets must match View's. The centre hex itself is not tested. Tiles are 128
        ' wide but only 106 apart, so they overlap, and the first direction whose rectangle
        ' contains the point wins.
        wx = 574
        wy = 302
        jp.x = game.SelectX
        jp.y = game.SelectY
        jp.onmap = True
        For dirr = 1 To 6
            jp2 = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, dirr)
            If jp2.onmap = True Then
                jp3 = wx
                jp4 = wy
                If dirr = 1 Then
                    jp4 -= 96
                End If
                If dirr = 2 Then
                    jp3 += 106
                    jp4 -= 48
                End If
                If dirr = 3 Then
                    jp3 += 106
                    jp4 += 48
                End If

                If dirr = 4 Then
                    jp4 += 96
                End If
                If dirr = 5 Then
                    jp3 -= 106
                    jp4 += 48
                End If
                If dirr = 6 Then
                    jp3 -= 106
                    jp4 -= 48
                End If

                If x >= jp3 And x < jp3 + 128 AndAlso y >= jp4 And y < jp4 + 96 Then

                    ' ClickOnHexGivesUnit receives coordinates local to the 128 by 96 tile, so
                    ' Zoom is forced to 1 for the call and then put back.
                    backUp = game.EditObj.Zoom
                    game.EditObj.Zoom = 1

                    lc = game.HandyFunctionsObj.ClickOnHexGivesUnit(jp2.x, jp2.y, game.EditObj.MapSelected, False, b, x - jp3, y - jp4, False, False)
                    game.EditObj.Zoom = backUp
                    If lc > -1 Then
                        ' Clicking a chosen unit removes it; clicking another unit adds it only if
                        ' it has at least RuleVar(307) power points and is in EL.
                        If previewUnitList.CheckIfPresent(lc) = True Then
                            BreakOff()

                            previewUnitList.remove(lc)

                            View()
                            retval.SetFlag(True)
                            Return retval
                        Else
                            If lc > -1 Then
                                If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(lc, False, True) Then
                                    If EL.CheckIfPresent(lc) Then
                                        'ok
                                    Else
                                        lc = -1
                                    End If
                                Else
                                    lc = -1
                                End If
                            End If
                            If lc > -1 Then
                                BreakOff()

                                previewUnitList.add(lc, -1, -1, -1)
                                View()
                                retval.SetFlag(True)
                                Return retval
                            End If
                        End If
                    End If
                End If
            End If
        Next


        ' Unit mouse areas carry 10000 plus the unit number, so h3 is the unit; modifier icons
        ' carry -1 and give a negative h3 that fails the range test. Only units of the side to
        ' move toggle, which excludes the enemy icons, and only while EL is non-empty.
        For c = 0 To MouseCounter
            If x > MouseRect(c).X And x < MouseRect(c).X + MouseRect(c).Width AndAlso y > MouseRect(c).Y And y < MouseRect(c).Y + MouseRect(c).Height Then

                Dim h3 As Integer
                h3 = MouseData(c) - 10000

                If h3 > -1 AndAlso h3 <= game.Data.UnitCounter AndAlso EL.counter > -1 AndAlso game.Data.UnitObj(h3).Regime = game.Data.Turn Then
                    If MouseData(c) >= 0 Then

                        BreakOff()


                        jp3 = MouseData(c) - 10000
                        If jp3 > -1 AndAlso jp3 <= game.Data.UnitCounter AndAlso game.Data.UnitObj(jp3).Regime = game.Data.Turn Then

                            ' A unit not chosen is added; a chosen unit is removed only if it is
                            ' still in EL.
                            If IsNothing(previewUnitList) = False AndAlso previewUnitList.CheckIfPresent(jp3) = False Then
                                previewUnitList.add(jp3, -1, -1, -1)
                            Else
                                If EL.CheckIfPresent(jp3) Then previewUnitList.remove(jp3)
                            End If
                            View()
                            retval.SetFlag(True)
                            Return retval
                        End If

                    End If
                End If
            End If
        Next c

        If SubPartCounter > -1 Then
            For c = 0 To SubPartCounter
                If x > SubPartX(c) And x < SubPartX(c) + SubPartW(c) AndAlso y > SubPartY(c) And y < SubPartY(c) + SubPartH(c) Then
                    Select Case SubPartID(c)
                        ' All attack buttons confirm the same way; ok1id to ok4id then set
                        ' attackTypeOption 1 to 4, while okid leaves 0. Nothing happens without a
                        ' chosen attacker.
                        Case okid, ok1id, ok2id, ok3id, ok4id
                            game.EditObj.attackTypeOption = 0
                            If previewUnitList.counter > -1 Then
                                BreakOff()
                                For d = 0 To game.Data.UnitCounter
                                    game.Data.UnitObj(d).tempCanAttack = False
                                Next d

                                game.EditObj.HideUnit = oldMode1
                                game.EditObj.SpreadUnit = oldMode2


                                game.EditObj.TargetX = game.SelectX
                                game.EditObj.TargetY = game.SelectY


                                game.EditObj.OrderX = game.SelectX
                                game.EditObj.OrderY = game.SelectY

                                If SubPartID(c) = ok1id Then
                                    game.EditObj.attackTypeOption = 1
                                End If

                                If SubPartID(c) = ok2id Then
                                    game.EditObj.attackTypeOption = 2
                                End If

                                If SubPartID(c) = ok3id Then
                                    game.EditObj.attackTypeOption = 3
                                End If

                                If SubPartID(c) = ok4id Then
                                    game.EditObj.attackTypeOption = 4
                                End If

                                game.EditObj.TempUnitList = New UnitList
                                For lp = 0 To previewUnitList.counter
                                    game.EditObj.TempUnitList.add(previewUnitList.unr(lp), previewUnitList.data(lp), previewUnitList.data2(lp), previewUnitList.data3(lp))
                                Next
                                game.EditObj.TempPossibleUnitList = Nothing

                                retval.AddCommand(6, 0)
                                retval.SetFlag(True)
                                Return retval
                            End If

                        ' Switch toggles between regular (2) and ranged (11); other order types
                        ' are left as they are, but Setup and View still run, rebuilding EL and
                        ' dropping attackers that are no longer eligible.
                        Case switchId

                            BreakOff()
                            If game.EditObj.OrderType = 2 Then
                                game.EditObj.OrderType = 11
                            ElseIf game.EditObj.OrderType = 11 Then
                                game.EditObj.OrderType = 2
                            End If

                            Setup()
                            View()
                            retval.SetFlag(True)
                            Return retval

                        ' Map hands selection to the map: PopupValue 30, TempUnitSelectable set
                        ' for EL members only, the chosen attackers copied into TempUnitList and
                        ' the cached matrices restored, then command 5, 14. TempPossibleUnitList
                        ' is left as EL.
                        Case mapButId
                            BreakOff()
                            game.EditObj.PopupValue = 30
                            game.EditObj.HideUnit = oldMode1
                            game.EditObj.SpreadUnit = oldMode2

                            For q = 0 To game.Data.UnitCounter
                                game.Data.UnitObj(q).TempUnitSelectable = False
                            Next

                            For q = 0 To EL.counter
                                game.Data.UnitObj(EL.unr(q)).TempUnitSelectable = True
                            Next

                            game.EditObj.TempUnitList = New UnitList
                            For lp = 0 To previewUnitList.counter
                                game.EditObj.TempUnitList.add(previewUnitList.unr(lp), previewUnitList.data(lp), previewUnitList.data2(lp), previewUnitList.data3(lp))
                            Next

                            If IsNothing(cacheTempValue) = False Then
                                game.EditObj.TempValue(0) = cacheTempValue.Clone()
                            End If

                            If IsNothing(cacheTempValue2) = False Then
                                game.EditObj.TempValue2(0) = cacheTempValue2.Clone
                            End If


                            retval.AddCommand(5, 14)
                            retval.SetFlag(True)
                            Return retval
                        ' Cancel restores the order type when udsUnitOrderMode is above 0,
                        ' otherwise the selection saved by the constructor, then restores the
                        ' matrices, flags and modes before stopping the worker.
                        Case cancelid
                            'cancel

                            If game.EditObj.udsUnitOrderMode > 0 Then
                                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                            Else
                                game.SelectX = oldSelectx
                                game.SelectY = oldSelecty
                            End If

                            If IsNothing(cacheTempValue) = False Then
                                game.EditObj.TempValue(0) = cacheTempValue.Clone()
                            End If

                            If IsNothing(cacheTempValue2) = False Then
                                game.EditObj.TempValue2(0) = cacheTempValue2.Clone
                            End If

                            Dim c2 As Integer
                            For c2 = 0 To game.Data.UnitCounter
                                game.Data.UnitObj(c2).tempCanAttack = False
                            Next

                            game.EditObj.HideUnit = oldMode1
                            game.EditObj.SpreadUnit = oldMode2

                            BreakOff()

                            game.EditObj.TempUnitList = New UnitList
                            game.EditObj.TempPossibleUnitList = Nothing
                            retval.AddCommand(6, 0)
                            retval.SetFlag(True)
                            Return retval

                    End Select


                End If
            Next c

            ' A click on no button, icon or hex returns an unset result, as does any click when
            ' there are no sub-parts.
            retval.SetFlag(False)
            Return retval
        End If

        retval.SetFlag(False)
        Return retval

    End Function

End Class
