' Reacts to popup answers, tooltip queries and mouse movement for this window, sharing the state
' fields cardsel, cardhover, goToCombatMove, goToMarchMove and timerRefreshMap. PopUpRefresh
' clears the hand card and drops a stale card selection. It then applies any pending combat-mode
' or march-mode answer to the selected unit, its carried units and optionally its sibling units,
' and finally calls DoRefresh. HandleToolTip looks for a tip in sub-parts first and in mouse
' rectangles second. HandleMouseMove tracks which card rectangle is hovered and calls dostuff and
' flags the return object only when that hover code changes.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub PopUpRefresh()

        ' The hand card is reset on every refresh, whether or not a unit is selected.
        game.EditObj.HandCard = -1
        If game.EditObj.UnitSelected > -1 Then
            ' Selection codes 5000 to 6999 encode a card index as cardsel minus 5000. If the index
            ' is above the unit's HandCardCounter, the selection is cleared. For example, cardsel
            ' 5003 with a counter of 2 gives 3 > 2, so cardsel becomes -1, while 5002 is kept.
            If cardsel >= 5000 And cardsel < 7000 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCardCounter < (cardsel - 5000) Then
                    cardsel = -1
                End If
            End If
        End If
        Dim unitNr As Integer
        Dim carriedUnit As Integer
        Dim transportNr As Integer

        'specialaction call back
        If goToCombatMove = True Then
            ' The flag is cleared before the answer is applied, so one popup answer is acted on
            ' only once.
            goToCombatMove = False
            Dim gofight As Boolean = False
            Dim [goSub] As Boolean = False
            ' Answer 1 affects only the selected unit, and answer 3 also affects its subordinate
            ' units. Any other answer leaves every unit unchanged.
            If game.EditObj.AnswerChosen = 1 Then gofight = True
            If game.EditObj.AnswerChosen = 3 Then gofight = True : [goSub] = True
            If gofight = True Then
                game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0
                ' Carried units get the same moveMode as their transporter. The loop runs from 0
                ' to TransportCounter inclusive, so a counter of -1 skips it.
                For transportNr = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter
                    carriedUnit = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(transportNr)
                    game.Data.UnitObj(carriedUnit).moveMode = 0
                Next
                If [goSub] = True Then
                    For unitNr = 0 To game.Data.UnitCounter
                        ' For an HQ, the sub units are those whose HQ is the selected unit.
                        ' Otherwise they are the units sharing its Historical, which is used only
                        ' when that historical has more than one sub unit. Both cases require
                        ' PreDef -1 and the regime whose turn it is.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            If game.Data.UnitObj(unitNr).HQ = game.EditObj.UnitSelected And unitNr <> game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                                    game.Data.UnitObj(unitNr).moveMode = 0
                                    For transportNr = 0 To game.Data.UnitObj(unitNr).TransportCounter
                                        carriedUnit = game.Data.UnitObj(unitNr).TransportList(transportNr)
                                        game.Data.UnitObj(carriedUnit).moveMode = 0
                                    Next
                                End If
                            End If
                        Else
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                If game.Data.UnitObj(unitNr).Historical > -1 Then
                                    If game.Data.UnitObj(unitNr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And unitNr <> game.EditObj.UnitSelected Then
                                        If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                                            game.Data.UnitObj(unitNr).moveMode = 0
                                            For transportNr = 0 To game.Data.UnitObj(unitNr).TransportCounter
                                                carriedUnit = game.Data.UnitObj(unitNr).TransportList(transportNr)
                                                game.Data.UnitObj(carriedUnit).moveMode = 0
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' Raising timerRefreshMap lets the map be redrawn after move modes change.
                timerRefreshMap = True
            End If
        End If

        'specialaction call back
        If goToMarchMove = True Then
            goToMarchMove = False
            Dim gofight As Boolean = False
            Dim [goSub] As Boolean = False
            If game.EditObj.AnswerChosen = 1 Then gofight = True
            If game.EditObj.AnswerChosen = 3 Then gofight = True : [goSub] = True
            If gofight = True Then
                ' The selected unit goes through GoToMarchMode, while its carried units only have
                ' moveMode set to 1 directly.
                game.ProcessingObj.GoToMarchMode(game.EditObj.UnitSelected)
                For transportNr = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter
                    carriedUnit = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(transportNr)
                    game.Data.UnitObj(carriedUnit).moveMode = 1
                Next
                If [goSub] = True Then
                    For unitNr = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            ' In the HQ case, only subordinates still in moveMode 0 are switched.
                            ' The historical case further down does not test moveMode.
                            If game.Data.UnitObj(unitNr).HQ = game.EditObj.UnitSelected And game.Data.UnitObj(unitNr).moveMode = 0 Then
                                If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                                    If unitNr <> game.EditObj.UnitSelected Then
                                        ' A sub unit is put into march mode only when
                                        ' GetLowestAp(unitNr, False) returns at least 25.
                                        If game.HandyFunctionsObj.GetLowestAp(unitNr, False) >= 25 Then
                                            game.ProcessingObj.GoToMarchMode(unitNr)
                                            For transportNr = 0 To game.Data.UnitObj(unitNr).TransportCounter
                                                carriedUnit = game.Data.UnitObj(unitNr).TransportList(transportNr)
                                                game.Data.UnitObj(carriedUnit).moveMode = 1
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then

                                If game.Data.UnitObj(unitNr).Historical > -1 Then
                                    If game.Data.UnitObj(unitNr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And unitNr <> game.EditObj.UnitSelected Then
                                        If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                                            If game.HandyFunctionsObj.GetLowestAp(unitNr, False) >= 25 Then
                                                game.ProcessingObj.GoToMarchMode(unitNr)
                                                For transportNr = 0 To game.Data.UnitObj(unitNr).TransportCounter
                                                    carriedUnit = game.Data.UnitObj(unitNr).TransportList(transportNr)
                                                    game.Data.UnitObj(carriedUnit).moveMode = 1
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Next

                End If
                timerRefreshMap = True
            End If
        End If

        ' DoRefresh runs on every call, even when no popup flag was pending.
        DoRefresh()
    End Sub

    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        If SubPartCounter > -1 Then
            ' Hit tests use strict comparisons, so a point on a rectangle's edge does not count as
            ' inside it.
            For D1 = 0 To SubPartCounter
                If x > SubPartX(D1) And x < SubPartX(D1) + SubPartW(D1) Then
                    If y > SubPartY(D1) And y < SubPartY(D1) + SubPartH(D1) Then
                        ' TipButton is cleared before delegating so that the code can tell whether
                        ' the sub-part supplied its own tip.
                        game.EditObj.TipButton = False
                        ' Coordinates are passed to the sub-part relative to its own top-left
                        ' corner.
                        SubPartList(D1).HandleToolTip(x - SubPartX(D1), y - SubPartY(D1))
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        Else
                            If game.EditObj.TipButton = False Then
                                ' When the sub-part set no tip, its Descript is used as the tip
                                ' text with an empty title. When Descript is empty too, the scan
                                ' continues with later sub-parts and then with the mouse
                                ' rectangles.
                                If SubPartList(D1).Descript > "" Then
                                    game.EditObj.TipButton = True
                                    game.EditObj.TipTitle = ""
                                    game.EditObj.TipText = SubPartList(D1).Descript
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            Next D1
        End If

        ' The first rectangle containing the point wins. Its title and text are copied even when
        ' MouseData is 0 or less, but TipButton is set only for positive data.
        For D1 = 0 To MouseCounter
            If x > MouseRect(D1).X And x < MouseRect(D1).X + MouseRect(D1).Width Then
                If y > MouseRect(D1).Y And y < MouseRect(D1).Y + MouseRect(D1).Height Then
                    If MouseData(D1) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(D1)
                    game.EditObj.TipText = MouseText(D1)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Public Overrides Function HandleMouseMove(x As Integer, y As Integer) As WindowReturnClass

        Dim nowinner As Boolean
        Dim ReturnObj As New WindowReturnClass

        ' The base class handles the move first, and its return object carries any flag added
        ' below.
        ReturnObj = MyBase.HandleMouseMove(x, y)

        nowinner = False
        ' Every rectangle is checked, from the last to the first, without exiting early. Where
        ' card rectangles overlap, the lowest-indexed match is the last to assign cardhover.
        For D1 = MouseCounter To 0 Step -1
            If MouseData(D1) > 0 Then

                If x > MouseRect(D1).X And x < MouseRect(D1).X + MouseRect(D1).Width Then
                    If y > MouseRect(D1).Y And y < MouseRect(D1).Y + MouseRect(D1).Height Then


                        ' Codes 7000 to 8999 and 5000 to 6999 are handled the same way. dostuff
                        ' and SetFlag run only when the hovered code differs from cardhover.
                        If MouseData(D1) >= 7000 And MouseData(D1) < 9000 Then
                            If cardhover = MouseData(D1) Then
                                nowinner = True
                            Else
                                cardhover = MouseData(D1)
                                dostuff()
                                ReturnObj.SetFlag(True)
                                nowinner = True
                            End If
                        Else
                            If MouseData(D1) >= 5000 And MouseData(D1) < 7000 Then
                                If cardhover = MouseData(D1) Then
                                    nowinner = True
                                Else
                                    cardhover = MouseData(D1)
                                    dostuff()
                                    ReturnObj.SetFlag(True)
                                    nowinner = True
                                End If
                            End If
                        End If

                    End If
                End If

            End If
        Next
        ' When the pointer is over no card rectangle, cardhover returns to -1. The refresh runs
        ' once, and repeated moves off the cards do nothing further.
        If nowinner = False Then
            If cardhover > -1 Then
                cardhover = -1
                dostuff()
                ReturnObj.SetFlag(True)
            End If
        End If
        Return ReturnObj


    End Function

End Class
