' Resolves which tooltip to show under the cursor in this sidebar window and tidies up game state
' after a popup is answered. HandleToolTip tests the window's own mouse regions first, then its
' sub-parts, and writes the chosen title and text into game.EditObj. PopUpRefresh copies a changed
' intercept-fire or defend-percent setting from the selected unit to other units, based on
' AnswerChosen. It then restores any cached selection and either arms the battle timer for a
' pending order or clears order, target and area state before calling DoRefresh.
Partial Public Class RightSideBar
    Inherits WindowClass

    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        Dim Cnt As Integer
        ' Scans from the last region down to 0, so where regions overlap the one added last wins;
        ' the bounds are strict, so a point exactly on an edge misses.
        For Cnt = MouseCounter To 0 Step -1
            If x > MouseRect(Cnt).X And x < (MouseRect(Cnt).X + MouseRect(Cnt).Width) Then
                If y > MouseRect(Cnt).Y And y < (MouseRect(Cnt).Y + MouseRect(Cnt).Height) Then
                    ' A positive MouseData marks a button tip; otherwise TipButton keeps whatever
                    ' value it already had.
                    If MouseData(Cnt) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(Cnt)
                    game.EditObj.TipText = MouseText(Cnt)
                    ' When the tip text contains the "MX-ENTR" marker, the "<FIXEDSYS>" tag is
                    ' appended to the title.
                    If InStr(game.EditObj.TipText, "MX-ENTR") > 0 Then
                        game.EditObj.TipTitle &= "<FIXEDSYS>"
                    End If
                    Exit Sub
                End If
            End If
        Next Cnt
        If SubPartCounter > -1 Then
            For Cnt = SubPartCounter To 0 Step -1
                If x > SubPartX(Cnt) And x < (SubPartX(Cnt) + SubPartW(Cnt)) Then
                    If y > SubPartY(Cnt) And y < (SubPartY(Cnt) + SubPartH(Cnt)) Then
                        game.EditObj.TipButton = False
                        SubPartList(Cnt).HandleToolTip(x - SubPartX(Cnt), y - SubPartY(Cnt))
                        If game.EditObj.TipButton = True Then Exit Sub
                        ' Falls back to the sub-part's Descript. An empty Descript is not greater
                        ' than "", so the scan moves on to lower sub-parts.
                        If SubPartList(Cnt).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(Cnt).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next Cnt
        End If
    End Sub
    Public Sub PopUpRefresh()
        Dim Cnt As Integer
        ' The flag is cleared first, so the change spreads only once.
        If hqInterceptChange = True Then
            hqInterceptChange = False
            triggerOOBwindowRefresh = True
            For Cnt = 0 To game.Data.UnitCounter
                ' Answer 1 copies the setting to every unit in the selected HQ's chain. Answer 2
                ' copies it only to non-HQ units directly under the selected unit. Any other
                ' answer copies nothing, but the OOB refresh is still triggered.
                If game.EditObj.AnswerChosen = 1 Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(Cnt, game.EditObj.UnitSelected) Then
                        game.Data.UnitObj(Cnt).SOInterceptFire = game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire
                    End If
                ElseIf game.EditObj.AnswerChosen = 2 Then
                    If Not game.Data.UnitObj(Cnt).IsHQ And game.Data.UnitObj(Cnt).HQ = game.EditObj.UnitSelected Then
                        game.Data.UnitObj(Cnt).SOInterceptFire = game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire
                    End If
                End If
            Next Cnt
        End If
        ' Same propagation rules as above, applied to SODefendPercent.
        If hqRetreatChange = True Then
            hqRetreatChange = False
            triggerOOBwindowRefresh = True
            For Cnt = 0 To game.Data.UnitCounter
                If game.EditObj.AnswerChosen = 1 Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(Cnt, game.EditObj.UnitSelected) Then
                        game.Data.UnitObj(Cnt).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                    End If
                ElseIf game.EditObj.AnswerChosen = 2 Then
                    If Not game.Data.UnitObj(Cnt).IsHQ And game.Data.UnitObj(Cnt).HQ = game.EditObj.UnitSelected Then
                        game.Data.UnitObj(Cnt).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                    End If
                End If
            Next Cnt
        End If

        ' A value of -1 means no selection was cached before the popup.
        If cacheUnitSelected > -1 Then
            game.EditObj.UnitSelected = cacheUnitSelected
            cacheUnitSelected = -1
        End If

        ' With units pending, the battle timer fires one second (1000 ms) from now, and the method
        ' returns early, skipping the resets and DoRefresh below. An empty list drops the order.
        If game.EditObj.OrderType = 2 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = Nothing
                game.EditObj.BattleTimer = Date.Now + New System.TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If

        ' Order type 11 is handled the same way as type 2.
        If game.EditObj.OrderType = 11 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = Nothing
                game.EditObj.BattleTimer = Date.Now + New System.TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If

        ' Reselects the ordering unit and moves the map selection to its position; without an
        ' order unit the order is cancelled.
        If game.EditObj.OrderUnit > -1 Then
            game.EditObj.UnitSelected = game.EditObj.OrderUnit

            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
        Else
            game.EditObj.OrderType = 0
        End If
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        ' The udsReturnFromPopup flag is set only when RuleVar(701) is 1 or more, before the
        ' refresh runs.
        If game.Data.RuleVar(701) >= 1 Then game.EditObj.udsReturnFromPopup = True
        DoRefresh()
    End Sub

End Class
