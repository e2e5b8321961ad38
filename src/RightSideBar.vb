' A 320-pixel-wide sidebar window holds many integer control ids, hover and selection indexes, and
' a few flags, and redraws itself through dostuff whenever that state changes. Mouse moves over
' regions tagged 5000 to 8999 set cardhover, and leaving the window clears it. Each timer tick
' first handles a pending result from form3 (codes 35 and 36) by playing a sound and queuing a
' popup with a refresh delegate. It then redraws for special-move targeting and passes on any
' deferred OOB tab refresh. The flags shared with other methods are cardhover, specialMoveFlag,
' triggerOOBwindowRefresh and the form3_* values.
Imports SharpDX
Imports SharpDX.Direct2D1
Imports SharpDX.DXGI
Imports SharpDX.Mathematics.Interop
Imports SharpDX.Mathematics

Partial Public Class RightSideBar
    Inherits WindowClass
    Private attackButtonId As Integer
    Private artAttackButtonId As Integer


    Private attackButtonId2 As Integer
    Private artAttackButtonId2 As Integer


    Private expand1id As Integer
    Private expand1idB As Integer
    Private expand2id As Integer
    Private expand3id As Integer
    Private expand4id As Integer
    Private expand5id As Integer
    Private expand6id As Integer
    Private expand7id As Integer


    Private expand1id2 As Integer
    Private expand2id2 As Integer
    Private expand3id2 As Integer
    Private expand4id2 As Integer
    Private expand5id2 As Integer
    Private expand6id2 As Integer
    Private expand7id2 As Integer

    Private expand8id As Integer
    Private expand8id2 As Integer


    Private expand11id As Integer
    Private expand12id As Integer
    Private expand13id As Integer
    Private expand14id As Integer


    Private expand11id2 As Integer
    Private expand12id2 As Integer
    Private expand13id2 As Integer
    Private expand14id2 As Integer

    Private TransportButtonId As Integer
    Private TransportButtonId2 As Integer

    Private BattleGroupButtonId As Integer
    Private BattleGroupButtonId2 As Integer

    Private BlowBridgeButtonId As Integer
    Private BlowBridgeButtonId2 As Integer

    Private HqUnitButtonId As Integer
    Private HqUnitButtonId2 As Integer

    Private infraButtonId As Integer
    Private infraButtonId2 As Integer

    Private autoMoveButtonId As Integer
    Private autoMoveButtonId2 As Integer

    Private fwButtonId As Integer
    Private fwButtonId2 As Integer

    Dim dlmRemoveId As Integer
    Dim dlmPlusOneId As Integer
    Dim dlmPlusTwoId As Integer
    Dim dlmJoinId As Integer

    Dim dlmRemoveId2 As Integer
    Dim dlmPlusOneId2 As Integer
    Dim dlmPlusTwoId2 As Integer
    Dim dlmJoinId2 As Integer


    Dim offPoolId As Integer
    Dim offId As Integer
    Dim ModelChangeId As Integer

    Dim modelChangeId2 As Integer

    Dim fbmId As Integer
    Dim fbmId2 As Integer
    Dim exitFbmId As Integer
    Dim exitFbmId2 As Integer

    'retreat
    Dim SOretr(9) As Integer
    ''' <summary>
    ''' Each SO array is declared with upper bound 9, so it holds ten entries, indices 0 to 9.
    ''' </summary>
    Dim SOsup(9) As Integer
    Dim SOrepl(9) As Integer
    Dim SOintercept(9) As Integer
    Dim SOmode(9) As Integer
    Dim w As Integer
    Dim h As Integer
    Dim lastOpened As Integer = -1
    ''' <summary>
    ''' cardsel and cardhover use -1 for nothing selected or hovered; otherwise cardhover holds the
    ''' MouseData tag of the hovered region.
    ''' </summary>
    Dim cardsel As Integer
    Dim cardhover As Integer

    Dim cacheUnitSelected As Integer = -1
    Dim dynBmp As System.Drawing.Bitmap
    Dim dynG As System.Drawing.Graphics

    Dim delegateAuto As Integer
    Dim delegateAutoB As Integer
    Dim delegateAutoPartial As Integer
    Dim delegateAutoPartialB As Integer

    Dim reDel As Integer
    Dim reDelB As Integer

    Dim run As Integer
    Dim runB As Integer

    Dim clear As Integer
    Dim clearB As Integer

    Dim unitAdd As Integer
    Dim unitRemove As Integer
    Dim unitAddB As Integer
    Dim unitRemoveB As Integer


    Dim addArea As Integer
    Dim addAreaB As Integer
    Dim addHq As Integer
    Dim addHqB As Integer
    Dim removeHq As Integer
    Dim removeHqB As Integer


    Dim mergeId As Integer
    Dim mergeIdB As Integer
    Dim splitId As Integer
    Dim splitIdB As Integer

    Dim removeArea As Integer
    Dim removeAreaB As Integer
    Dim renameArea As Integer
    Dim recolorArea As Integer

    Dim addObjective As Integer
    Dim removeObjective As Integer
    Dim addObjectiveB As Integer
    Dim removeObjectiveB As Integer

    Dim addDefLine As Integer
    Dim addDefLineB As Integer

    Dim paint1 As Integer
    Dim paint2 As Integer
    Dim paint3 As Integer
    Dim paint4 As Integer

    Dim stance As Integer
    Dim stanceB As Integer
    Dim prio As Integer
    Dim prioB As Integer
    Dim higherHq As Integer
    Dim higherHqB As Integer
    ''' <summary>
    ''' Upper bound 50 gives 51 entries per array, indices 0 to 50.
    ''' </summary>
    Dim orderFlag(50) As Integer
    Dim orderFlagB(50) As Integer

    Dim specialMoveFlag As Boolean = False 'handles targeting of particular special moves


    Dim hqInterceptChange As Boolean = False
    Dim hqRetreatChange As Boolean = False


    Dim triggerOOBwindowRefresh As Boolean = False 'if set to true, triggers a lazy refresh of possibly open OOB tab


    ''' <summary>
    ''' The constructor passes width 320 to the base class and keeps the same width in w, with the
    ''' given height in h.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal theight As Integer, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As System.Drawing.Rectangle)
        MyBase.New(tGame, 320, theight, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        NewGfx = True

        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        w = 320
        h = theight
        BlockBlit = True
        ' Both indexes are reset before the first dostuff call, so the first draw shows no
        ' selection or hover.
        cardsel = -1
        cardhover = -1
        dostuff()
    End Sub

    ''' <summary>
    ''' The base handler runs first and its return object is reused, so flags it set are kept.
    ''' </summary>
    Public Overrides Function HandleMouseMove(x As Integer, y As Integer) As WindowReturnClass

        Dim ret As WindowReturnClass = MyBase.HandleMouseMove(x, y)
        Dim temppos As Integer = -1
        ' MouseCounter is an inclusive upper bound, and only regions with a positive tag are
        ' tested.
        For i = 0 To MouseCounter
            If MouseData(i) > 0 Then
                ' The bounds are strict, so edge pixels miss: for X=10 and Width=50, x=10 and x=60
                ' fall outside while 11 to 59 fall inside.
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    temppos = MouseData(i)
                    If MouseData(i) >= 7000 And MouseData(i) < 9000 Then
                        ' A redraw happens only when the hovered tag changes, so moving within one
                        ' card does not redraw on every move.
                        If cardhover = MouseData(i) Then
                        Else
                            cardhover = MouseData(i)
                            dostuff()
                            ret.SetFlag(True)
                        End If
                    ElseIf MouseData(i) >= 5000 And MouseData(i) < 7000 Then
                        If cardhover = MouseData(i) Then
                        Else
                            cardhover = MouseData(i)
                            dostuff()
                            ret.SetFlag(True)
                        End If
                    End If
                End If
            End If
        Next
        ' Leaving the window resets hover to -1 and redraws once. Later moves skip this because
        ' cardhover is already -1.
        If MouseInThisWindow = False And cardhover > -1 Then
            cardhover = -1
            dostuff()
            ret.SetFlag(True)
        End If
        ' When rightSideBarMode is below 1, other windows may also react to the same mouse-over.
        If game.EditObj.rightSideBarMode < 1 Then
            ret.allowOtherMouseOverWindow = True
        End If
        Return ret
    End Function
    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub


    Public Overrides Function handleTimer() As WindowReturnClass

        Dim ret As New WindowReturnClass
        ' The instruction flag is cleared before handling, so one form3 result is acted on only
        ' once.
        If form3_returnInstruction = True Then
            form3_returnInstruction = False
            ' On result code 35 the popup (value 5, command 5,14) is queued whether or not the
            ' order succeeded. Only success plays the sound, copies OrderMap into MapSelected and
            ' clears the temporary coordinate list.
            If form3_data1 = 35 Then

                Dim de As OrderResult = form3_orderResult
                If de.OK = True Then
                    PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj, False, 0)
                    TGame.EditObj.PopupValue = 5
                    ret.AddCommand(5, 14)
                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                    game.EditObj.MapSelected = game.EditObj.OrderMap
                    game.EditObj.TempCoordList = New CoordList
                Else
                    TGame.EditObj.PopupValue = 5
                    ret.AddCommand(5, 14)
                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                End If

                ret.SetFlag(True)
                ' Returning early leaves hover clearing, special-move redraws and the OOB refresh
                ' to the next tick.
                Return ret
            ElseIf form3_data1 = 36 Then
                Dim de As OrderResult = form3_orderResult
                ' For code 36 the sound depends on SoundOn and plays even when the order failed.
                If game.EditObj.SoundOn = True Then
                    PlayAWave(game.AppPath & "sound/building.wav", game.EditObj, False, 0)
                End If

                ' Only a successful code-36 order clears the coordinate list, recomputes the
                ' production prognosis and queues the popup. A failed one just returns with the
                ' refresh flag set.
                If de.OK = True Then
                    game.EditObj.TempCoordList = New CoordList
                    game.ProcessingObj.LocationProductionPrognosis()

                    TGame.EditObj.PopupValue = 5
                    ret.AddCommand(5, 14)

                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                End If

                ret.SetFlag(True)
                Return ret

            End If
        End If

        ' A mouse-move event may never arrive after the pointer leaves, so this check clears a
        ' stale hover on the next tick.
        If cardhover > -1 And MouseInThisWindow = False Then
            cardhover = -1
            dostuff()
            ret.SetFlag(True)
        End If

        'special moves
        If specialMoveFlag = True Then
            ' noFlag becomes true when the pointer is outside the map window or over this sidebar,
            ' the left sidebar, the resource window or the order window. If the map window is
            ' absent, its check adds nothing.
            Dim noFlag As Boolean = False
            Dim win As WindowClass = game.FormRef.Screeny.GetWindow(GetType(MapWindowClass2))
            If IsNothing(win) = False Then
                If win.MouseInThisWindow = False Then
                    noFlag = True
                End If
            End If

            win = game.FormRef.Screeny.GetWindow(GetType(RightSideBar))
            If IsNothing(win) = False Then
                If win.MouseInThisWindow = True Then
                    noFlag = True
                End If
            End If

            win = game.FormRef.Screeny.GetWindow(GetType(LeftSideBar))
            If IsNothing(win) = False Then
                If win.MouseInThisWindow = True Then
                    noFlag = True
                End If
            End If
            win = game.FormRef.Screeny.GetWindow(GetType(ResourceWindowClass2))
            If IsNothing(win) = False Then
                If win.MouseInThisWindow = True Then
                    noFlag = True
                End If
            End If
            win = game.FormRef.Screeny.GetWindow(GetType(OrderWindowClass2))
            If IsNothing(win) = False Then
                If win.MouseInThisWindow = True Then
                    noFlag = True
                End If
            End If
            ' While special-move targeting is active, this redraws on every tick that the pointer
            ' is off the map.
            If noFlag = True Then
                dostuff()
                ret.SetFlag(True)
            End If
        End If

        If triggerOOBwindowRefresh = True Then
            ' The flag is cleared before the lookup, so the request is used once. If the OOB tab
            ' window is not open, the request is dropped instead of kept for later.
            triggerOOBwindowRefresh = False
            Dim refreshThis As WindowClass = game.FormRef.Screeny.GetWindow(GetType(TabOOBWindowClass2))
            If IsNothing(refreshThis) = False Then
                ret.AddCommand(4, 9)
                ret.SetFlag(True)
            End If
        End If

        ' The returned object may carry no commands and no flag, which tells the caller nothing
        ' changed this tick.
        Return ret
    End Function


End Class
