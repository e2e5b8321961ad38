Option Strict Off
Imports System.Linq
Imports SharpDX

Partial Public Class RightSideBar
    Inherits WindowClass

    ''' <summary>
    ''' Handles a click in three passes. The first pass checks mouse regions from the highest index
    ''' down, so later-registered regions win. The second checks sub-parts in ascending order. The
    ''' third checks mouse regions again for the officer-pool and card clicks. The first handler
    ''' that matches returns. If none matches, the flag is False and only NoMouseClickBelow is set.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        ' One result object serves the whole click. Every branch that handles the click calls
        ' SetFlag(True) on it and returns it. The fall-through at the end calls SetFlag(False), so
        ' callers can tell a consumed click from an ignored one by the flag alone.
        Dim retval As New WindowReturnClass
        ' k indexes the current mouse region or sub-part in each pass. i, j and m are reused by
        ' several inner loops. Each branch that uses them returns before the outer loop resumes,
        ' so the reuse never disturbs the value of k.
        Dim i, j, k, m, n As Integer

        ' Holds the question or message text that a popup branch copies into EditObj.QuestionText
        ' before opening the popup.
        Dim tempstring As String

        ' While a tutorial order is active, every click is ignored and returned unflagged.
        If game.EditObj.TutOrder > -1 Then Return retval
        ' MouseCounter is the highest valid region index. When it is -1, the Do loop body never
        ' runs and the first pass does nothing.
        k = MouseCounter
        Do While k >= 0
            ' The bounds are strict, so a click exactly on a region's edge does not count.
            If x > MouseRect(k).X And x < MouseRect(k).X + MouseRect(k).Width And y > MouseRect(k).Y And y < MouseRect(k).Y + MouseRect(k).Height Then

                ' MouseData2 holds the area id to select.
                If MouseData(k) = 501 Then
                    'Change area via GUI
                    game.delegateAreaSelected = MouseData2(k)
                    ' dostuff is called only after delegateAreaSelected holds the new area id, and
                    ' before the commands are queued.
                    dostuff()
                    ' The flag is set before the commands are added. The same six kind-4 commands,
                    ' in the order 12, 68, 69, 67, 2, 9, are queued again after area and unit-list
                    ' edits further down.
                    retval.SetFlag(True)
                    retval.AddCommand(4, 12)
                    retval.AddCommand(4, 68)
                    retval.AddCommand(4, 69)
                    retval.AddCommand(4, 67)
                    retval.AddCommand(4, 2)
                    retval.AddCommand(4, 9)
                    Return retval
                End If


                ' Codes 600 to 699 carry a unit index in MouseData2. A value of -1 handles nothing
                ' here, and the scan goes on to lower regions.
                If (MouseData(k) >= 600 And MouseData(k) <= 699) Then
                    ' tempint, tempint2, retval4 and tempitem are local to this branch. Their
                    ' names are reused with other meanings in later branches.
                    Dim tempint As Integer
                    Dim tempint2 As Integer
                    Dim retval4 As MapWindowClass2
                    Dim tempitem As Integer
                    ' tempint serves as the map index for every hex lookup in this branch, so it
                    ' starts at 0.
                    tempint = 0
                    ' A unit index, not a historical id. It indexes game.Data.UnitObj directly.
                    tempint2 = MouseData2(k) 'unitid

                    ' With tempint2 at -1 the branch body is skipped, and k steps down to the next
                    ' lower region.
                    If tempint2 > -1 Then
                        ' An X of -1 means the unit is carried by the unit in OnBoard, so the
                        ' carrier's hex is selected. Only one level of carrying is followed.
                        If game.Data.UnitObj(tempint2).X > -1 Then
                            ' The selection hex becomes the unit's own position when the unit
                            ' stands on the map itself.
                            game.SelectX = game.Data.UnitObj(tempint2).X
                            game.SelectY = game.Data.UnitObj(tempint2).Y
                        Else
                            ' The carrier's index comes from OnBoard, and its X and Y become the
                            ' selection. If the carrier were itself carried, its X would be -1 as
                            ' well.
                            game.SelectX = game.Data.UnitObj(game.Data.UnitObj(tempint2).OnBoard).X
                            game.SelectY = game.Data.UnitObj(game.Data.UnitObj(tempint2).OnBoard).Y
                        End If
                        ' Rotates this hex's unit list until the chosen unit sits at index 0. Each
                        ' pass moves the last entry to the front and shifts the others up by one.
                        ' Example: with [A, B, C] and C chosen, one pass gives [C, A, B]. Only map
                        ' 0 is searched, and the unit must be in this hex's list, or the loop
                        ' never ends.
                        Do While game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitList(0) <> tempint2
                            ' The last entry, at index UnitCounter, is saved before the shift
                            ' overwrites it. Saved afterwards, it would already hold the copy of
                            ' its neighbour.
                            tempitem = game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitCounter)
                            ' tempint is set to 0 again inside the loop, so every lookup in the
                            ' rotation still goes to map 0.
                            tempint = 0
                            ' With UnitCounter at 0 there is nothing to shift, and the single
                            ' entry is written back to slot 0 unchanged.
                            If game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                                ' The copy runs from the top index down, so each slot is read
                                ' before it is overwritten. Running upward would smear slot 0 over
                                ' the whole list.
                                For j = game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                                    game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitList(j) = game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitList(j - 1)
                                Next
                            End If
                            ' Completes one rotation step. Example: [A, B, C, D] with D chosen
                            ' gives [D, A, B, C] after one pass.
                            game.Data.MapObj(tempint).HexObj(game.SelectX, game.SelectY).UnitList(0) = tempitem
                        Loop

                        ' The unit becomes the selected one only after the hex list has been
                        ' rotated to put it first.
                        game.EditObj.UnitSelected = tempint2

                        ' Called with -1, -1 and False each time this handler moves the selection
                        ' hex, here and in the objective branch.
                        game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)

                        ' Replacing TempCoordList with a fresh CoordList drops any coordinates
                        ' gathered for an earlier order.
                        game.EditObj.TempCoordList = New CoordList
                        ' Map-window unit handling runs only when RuleVar(701) is above zero.
                        ' Otherwise the map, this panel and the unit panel are redrawn.
                        If game.Data.RuleVar(701) > 0 Then
                            ' GetWindow returns Nothing when no MapWindowClass2 window is open. In
                            ' that case the generic refresh below is used instead.
                            retval4 = formref.Screeny.GetWindow(GetType(MapWindowClass2))


                            ' UdsClickUnit is given the selected unit's own X, Y and Map with
                            ' True.
                            If Not IsNothing(retval4) Then
                                ' retval is replaced by the map window's own result. The commands
                                ' below are added to that object.
                                retval = retval4.UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.Data.UnitObj(game.EditObj.UnitSelected).Map, True)

                                ' TempCoordList is renewed again after UdsClickUnit, so whatever
                                ' that call left in it is dropped before returning.
                                game.EditObj.TempCoordList = New CoordList
                                ' Five kind-4 commands are queued here. Unlike the area-selection
                                ' set, this set leaves out (4, 2).
                                retval.AddCommand(4, 12)
                                retval.AddCommand(4, 67)
                                retval.AddCommand(4, 68)
                                retval.AddCommand(4, 9)
                                retval.AddCommand(4, 69)
                                ' In this path dostuff runs after the commands are queued but
                                ' before the flag is set. The order only matters for what dostuff
                                ' reads from retval, if anything.
                                dostuff()
                                retval.SetFlag(True)
                                Return retval
                            End If
                        End If

                        ' This path is reached when RuleVar(701) is zero or below, or when no map
                        ' window exists. Only two commands are queued, and neither is (4, 12).
                        dostuff()
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 69)
                        retval.SetFlag(True)
                        Return retval
                    End If

                End If

                ' MouseData2 is an index into the selected area's objective list. The objective's
                ' hex becomes the selection, and no unit stays selected.
                If (MouseData(k) = 701) Then
                    ' tempwin2 is only checked for existence. The map window is not called in this
                    ' branch.
                    Dim tempwin2 As MapWindowClass2
                    Dim tempint As Integer
                    Dim tempint2 As Integer
                    tempint = 0
                    tempint2 = MouseData2(k)
                    ' A value of -1 leaves this branch, and the scan continues with lower regions.
                    If tempint2 > -1 Then


                        Dim selectedArea As SandAreaClass
                        Dim curstate As SandStateClass
                        ' The delegate state is read through sandAI without a Nothing test. This
                        ' region therefore works only while the current regime has a delegate AI,
                        ' which the clear button sets to Nothing.
                        curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        ' FindArea can return Nothing, for example when delegateAreaSelected is -1
                        ' after an area was removed. The test below covers that case.
                        selectedArea = curstate.FindArea(game.delegateAreaSelected)
                        If Not IsNothing(selectedArea) Then
                            ' The index is not range-checked here. It must come from the selected
                            ' area's current objective list.
                            game.SelectX = selectedArea.objective(tempint2).x
                            game.SelectY = selectedArea.objective(tempint2).y
                            game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
                            ' Clearing the unit selection keeps unit-based panels from showing a
                            ' unit that is unrelated to the objective hex.
                            game.EditObj.UnitSelected = -1
                            game.EditObj.TempCoordList = New CoordList
                            ' With RuleVar(701) above zero and a map window open, the full
                            ' five-command refresh is queued.
                            If game.Data.RuleVar(701) > 0 Then
                                tempwin2 = formref.Screeny.GetWindow(GetType(MapWindowClass2))
                                If Not IsNothing(tempwin2) Then
                                    retval.AddCommand(4, 12)
                                    retval.AddCommand(4, 67)
                                    retval.AddCommand(4, 68)
                                    retval.AddCommand(4, 9)
                                    retval.AddCommand(4, 69)
                                    dostuff()
                                    retval.SetFlag(True)
                                    Return retval
                                End If

                            End If
                        End If

                        ' This point is reached when no area is selected, RuleVar(701) is zero or
                        ' below, or no map window exists. The click is still consumed, but dostuff
                        ' is not called and no commands are queued, even though the selection may
                        ' already have moved.
                        retval.SetFlag(True)
                        Return retval
                    End If
                End If
            End If
            ' Moving to the next lower index keeps higher-numbered regions first in line, as the
            ' first-pass ordering requires.
            k = k - 1
        Loop

        ' SubPartCounter is the last valid sub-part index. When it is -1 the second pass is
        ' skipped entirely.
        If SubPartCounter > -1 Then

            ' If the click is inside a sub-part whose id matches no branch, or a matching branch
            ' does not return, the loop goes on to the next sub-part. Overlapping sub-parts are
            ' therefore tried in index order.
            For k = 0 To SubPartCounter
                ' Only sub-parts with an overlay above zero respond. Edges are exclusive, as with
                ' the mouse regions.
                If x > SubPartX(k) And x < SubPartX(k) + SubPartW(k) And y > SubPartY(k) And y < SubPartY(k) + SubPartH(k) And SubPartOverlay(k) > 0 Then

                    ' The first 40 order flags set the area stance directly to the button's index.
                    ' If no area is selected, the click falls through to the later checks.
                    For i = 1 To 40
                        ' j carries the stance value to write. It equals i here, so button 7
                        ' writes stance 7.
                        j = i
                        ' orderFlag maps button positions 1 to 43 to sub-part ids. One table
                        ' serves both the stance buttons and the priority buttons.
                        If orderFlag(i) = SubPartID(k) Then
                            'respond to subpart press
                            'set stance
                            Dim selectedArea As SandAreaClass
                            Dim curstate As SandStateClass
                            ' As in the objective click, sandAI is read without a Nothing test, so
                            ' a delegate AI must exist for these buttons.
                            curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                            selectedArea = curstate.FindArea(game.delegateAreaSelected)
                            If Not IsNothing(selectedArea) Then
                                ' The stance is written as given, 1 to 40, without the level-based
                                ' wrapping that the stance cycle button applies.
                                selectedArea.stance = j
                                dostuff()
                                retval.SetFlag(True)
                                Return retval
                            End If
                        End If
                    Next

                    ' Flags 41 to 43 set priority 50, 100 and 200 respectively.
                    For i = 41 To 43
                        ' Example: flag 42 gives j = 2, which selects priority 100 below.
                        j = i - 40
                        If orderFlag(i) = SubPartID(k) Then
                            'respond to subpart press
                            'set prio

                            Dim selectedArea As SandAreaClass
                            Dim curstate As SandStateClass
                            curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                            selectedArea = curstate.FindArea(game.delegateAreaSelected)
                            If Not IsNothing(selectedArea) Then
                                ' These three values are the same ones the prio cycle button steps
                                ' through, so both controls stay within one set.
                                If j = 1 Then selectedArea.priority = 50
                                If j = 2 Then selectedArea.priority = 100
                                If j = 3 Then selectedArea.priority = 200
                                dostuff()
                                retval.SetFlag(True)
                                Return retval
                            End If
                        End If
                    Next

                    ' One index i runs across five button arrays (mode, replacement, retreat,
                    ' supply, intercept). Each array's i-th entry selects that order's i-th value.
                    For i = 1 To 6
                        ' i is the button position 1 to 6 within each of the five arrays. The
                        ' first array whose i-th id matches handles the click, checked in the
                        ' order mode, replacement, retreat, supply, intercept.
                        If SOmode(i) = SubPartID(k) Then
                            Dim tempint4 As Integer
                            Dim tempint5 As Integer
                            ' The location is read from map 0 at the current selection hex.
                            tempint4 = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                            ' The location's Type is read into tempint5 before any mode is
                            ' written.
                            tempint5 = game.Data.LocObj(tempint4).Type
                            ' Supply-base modes 1 and 2 restore StructuralPts from the
                            ' start-of-turn value. Modes 3 to 5 set it to zero. Button 6 matches
                            ' but changes nothing before the refresh.
                            If i = 1 Then
                                game.Data.LocObj(tempint4).supplyBaseMode = 1
                                game.Data.LocObj(tempint4).StructuralPts = game.Data.LocObj(tempint4).startTurnStructuralPts
                            ElseIf i = 2 Then
                                game.Data.LocObj(tempint4).supplyBaseMode = 2
                                game.Data.LocObj(tempint4).StructuralPts = game.Data.LocObj(tempint4).startTurnStructuralPts
                            ElseIf i = 3 Then
                                game.Data.LocObj(tempint4).supplyBaseMode = 3
                                game.Data.LocObj(tempint4).StructuralPts = 0
                            ElseIf i = 4 Then
                                game.Data.LocObj(tempint4).supplyBaseMode = 4
                                game.Data.LocObj(tempint4).StructuralPts = 0
                            ElseIf i = 5 Then
                                game.Data.LocObj(tempint4).supplyBaseMode = 5
                                game.Data.LocObj(tempint4).StructuralPts = 0
                            End If

                            ' Every supply-base mode button, including 6, ends here and consumes
                            ' the click.
                            dostuff()
                            retval.SetFlag(True)
                            Return retval

                        End If

                        ' Replacement orders change only in round 0 or when the selected unit
                        ' belongs to the regime whose turn it is. The unit loop still touches only
                        ' the selected unit.
                        If SOrepl(i) = SubPartID(k) AndAlso (game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then
                            For m = 0 To game.Data.UnitCounter
                                If m = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(m).Regime = game.Data.Turn) Then
                                    ' Mapping of the six buttons: 1 stores 999, 2 stores 100, 3
                                    ' falls to the Else and stores 75, 4 stores 50, 5 stores 25
                                    ' and 6 stores 0.
                                    If i = 2 Then 'Full
                                        game.Data.UnitObj(m).SOReplacementPercent = 100
                                    ElseIf i = 6 Then 'No Repl
                                        game.Data.UnitObj(m).SOReplacementPercent = 0
                                    ElseIf i = 5 Then 'Low
                                        game.Data.UnitObj(m).SOReplacementPercent = 25
                                    ElseIf i = 4 Then 'Medium
                                        game.Data.UnitObj(m).SOReplacementPercent = 50
                                    ElseIf i = 1 Then
                                        game.Data.UnitObj(m).SOReplacementPercent = 999
                                    Else 'High
                                        game.Data.UnitObj(m).SOReplacementPercent = 75
                                    End If
                                End If
                            Next
                            ' (4, 9) is queued only while a TabOOBWindowClass2 window is open,
                            ' judged by GetWindow returning something other than Nothing.
                            dostuff()
                            If Not IsNothing(game.FormRef.Screeny.GetWindow(GetType(TabOOBWindowClass2))) Then retval.AddCommand(4, 9)
                            retval.SetFlag(True)
                            Return retval
                        End If

                        ' Unlike the replacement and intercept buttons, the retreat buttons carry
                        ' no round or regime condition.
                        If SOretr(i) = SubPartID(k) Then
                            Dim tempint2 As Integer
                            ' tempint2 holds the selected unit index so that each assignment below
                            ' targets the same unit.
                            tempint2 = game.EditObj.UnitSelected
                            ' Retreat buttons map 1 to 0, 2 to 25, 3 to 50 and 4 to 75. Buttons 5
                            ' and 6 leave SODefendPercent as it is but still go on to the HQ
                            ' question or the refresh.
                            If i = 2 Then
                                game.Data.UnitObj(tempint2).SODefendPercent = 25
                            ElseIf i = 3 Then
                                game.Data.UnitObj(tempint2).SODefendPercent = 50
                            ElseIf i = 4 Then
                                game.Data.UnitObj(tempint2).SODefendPercent = 75
                            ElseIf i = 1 Then
                                game.Data.UnitObj(tempint2).SODefendPercent = 0
                            End If

                            ' The HQ's own value is already written before the question is shown.
                            ' The answer only decides whether subordinates get it too.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then

                                ' The same three-answer question is used for the intercept buttons
                                ' further down.
                                tempstring = "Set the same standing order for subordinate units?"
                                game.EditObj.QuestionText = tempstring
                                ' AnswerCount matches the three answers filled in next. The answer
                                ' arrays are used from index 1, not 0.
                                game.EditObj.AnswerCount = 3
                                game.EditObj.AnswerText(1) = "Yes, all"
                                game.EditObj.AnswerTextMouseOver(1) = "Any unit in the chain of command of this HQ will get the same standing order."
                                game.EditObj.AnswerText(2) = "Yes, direct"
                                game.EditObj.AnswerTextMouseOver(2) = "Any non-HQ unit directly under this HQ will get the same standing order."
                                game.EditObj.AnswerText(3) = "No"
                                game.EditObj.AnswerTextMouseOver(3) = "Only change the standing order for the HQ unit itself."

                                ' Tells the popup callback which order the answer concerns. The
                                ' intercept branch sets hqInterceptChange instead.
                                hqRetreatChange = True

                                ' PopupValue 10 is used with QuestionText and AnswerText already
                                ' filled, here, in the intercept branch and for the fieldwork
                                ' message.
                                TGame.EditObj.PopupValue = 10
                                ' Every popup branch in this handler points MyDelegate at
                                ' PopUpRefresh before returning.
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                ' Every branch that opens a popup queues (5, 14). The other
                                ' branches queue kind-3 or kind-4 commands instead.
                                retval.AddCommand(5, 14)
                                retval.SetFlag(True)
                                Return retval
                            Else
                                ' A non-HQ unit gets only its own value. dostuff is called without
                                ' any extra commands.
                                dostuff()
                                retval.SetFlag(True)
                                Return retval
                            End If

                        End If

                        ' The supply buttons are checked only after the retreat buttons at the
                        ' same position failed to match.
                        If SOsup(i) = SubPartID(k) Then
                            ' For an HQ the supply request is set without the round or regime
                            ' check. For other units it applies only in round 0 or on the owner's
                            ' turn.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                ' Supply buttons map 1 to 100, 2 to 75 and 4 to 999. Every other
                                ' button, including 3, stores 50.
                                If i = 4 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 999
                                ElseIf i = 2 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                ElseIf i = 1 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                Else 'Medium
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                End If
                            Else
                                For j = 0 To game.Data.UnitCounter
                                    If j = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(j).Regime = game.Data.Turn) Then
                                        If i = 4 Then
                                            game.Data.UnitObj(j).SOSupReqPercent = 999
                                        ElseIf i = 2 Then
                                            game.Data.UnitObj(j).SOSupReqPercent = 75
                                        ElseIf i = 1 Then
                                            game.Data.UnitObj(j).SOSupReqPercent = 100
                                        Else 'Medium
                                            game.Data.UnitObj(j).SOSupReqPercent = 50
                                        End If
                                    End If
                                Next

                            End If

                            ' Both the HQ path and the non-HQ path end here, with the same
                            ' conditional (4, 9) as the replacement buttons.
                            dostuff()
                            If Not IsNothing(game.FormRef.Screeny.GetWindow(GetType(TabOOBWindowClass2))) Then retval.AddCommand(4, 9)
                            retval.SetFlag(True)
                            Return retval
                        End If

                        'intercept button
                        If SOintercept(i) = SubPartID(k) AndAlso (game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) Then
                            ' Intercept buttons map 1 to 100, 2 to 66, 3 to 33 and 4 to 0. Buttons
                            ' 5 and 6 change nothing but still reach the HQ question.
                            If i = 1 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                            ElseIf i = 2 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
                            ElseIf i = 3 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
                            ElseIf i = 4 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                            End If

                            ' The intercept value has already been written to the HQ before this
                            ' question. The answer only decides whether subordinates follow.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then

                                tempstring = "Set the same standing order for subordinate units?"
                                game.EditObj.QuestionText = tempstring
                                game.EditObj.AnswerCount = 3
                                game.EditObj.AnswerText(1) = "Yes, all"
                                game.EditObj.AnswerTextMouseOver(1) = "Any unit in the chain of command of this HQ will get the same standing order."
                                game.EditObj.AnswerText(2) = "Yes, direct"
                                game.EditObj.AnswerTextMouseOver(2) = "Any non-HQ unit directly under this HQ will get the same standing order."
                                game.EditObj.AnswerText(3) = "No"
                                game.EditObj.AnswerTextMouseOver(3) = "Only change the standing order for the HQ unit itself."

                                ' hqRetreatChange is not touched here. Only the intercept marker
                                ' is raised for the popup callback.
                                hqInterceptChange = True

                                TGame.EditObj.PopupValue = 10
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                retval.AddCommand(5, 14)
                                retval.SetFlag(True)
                                Return retval
                            Else

                                ' A non-HQ unit gets only its own value, and no question is asked.
                                dostuff()
                                retval.SetFlag(True)
                                Return retval
                            End If
                        End If


                    Next

                    'expand button
                    If SubPartID(k) = expand1id Then
                        ' Each expand button flips its own section flag. lastOpened changes only
                        ' when a section is opened, so closing one leaves lastOpened naming
                        ' whichever section was opened last.
                        game.EditObj.Dc4_RightWindow_Expand1 = Not game.EditObj.Dc4_RightWindow_Expand1
                        If game.EditObj.Dc4_RightWindow_Expand1 = True Then lastOpened = 1
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = expand2id Then
                        game.EditObj.Dc4_RightWindow_Expand2 = Not game.EditObj.Dc4_RightWindow_Expand2
                        If game.EditObj.Dc4_RightWindow_Expand2 = True Then lastOpened = 2
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = expand3id Then
                        game.EditObj.Dc4_RightWindow_Expand3 = Not game.EditObj.Dc4_RightWindow_Expand3
                        If game.EditObj.Dc4_RightWindow_Expand3 = True Then lastOpened = 3
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If


                    If SubPartID(k) = expand4id Then
                        game.EditObj.Dc4_RightWindow_Expand4 = Not game.EditObj.Dc4_RightWindow_Expand4
                        If game.EditObj.Dc4_RightWindow_Expand4 = True Then lastOpened = 4
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    ' The sections numbered 11 to 13 and 5 to 7 follow the same pattern.
                    ' lastOpened takes the section's number, so its values are 1 to 7 and 11 to
                    ' 13.
                    If SubPartID(k) = expand11id Then
                        game.EditObj.Dc4_RightWindow_Expand11 = Not game.EditObj.Dc4_RightWindow_Expand11
                        If game.EditObj.Dc4_RightWindow_Expand11 = True Then lastOpened = 11
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = expand12id Then
                        game.EditObj.Dc4_RightWindow_Expand12 = Not game.EditObj.Dc4_RightWindow_Expand12
                        If game.EditObj.Dc4_RightWindow_Expand12 = True Then lastOpened = 12
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = expand13id Then
                        game.EditObj.Dc4_RightWindow_Expand13 = Not game.EditObj.Dc4_RightWindow_Expand13
                        If game.EditObj.Dc4_RightWindow_Expand13 = True Then lastOpened = 13
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = expand5id Then
                        game.EditObj.Dc4_RightWindow_Expand5 = Not game.EditObj.Dc4_RightWindow_Expand5
                        If game.EditObj.Dc4_RightWindow_Expand5 = True Then lastOpened = 5
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = expand6id Then
                        game.EditObj.Dc4_RightWindow_Expand6 = Not game.EditObj.Dc4_RightWindow_Expand6
                        If game.EditObj.Dc4_RightWindow_Expand6 = True Then lastOpened = 6
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = expand7id Then
                        game.EditObj.Dc4_RightWindow_Expand7 = Not game.EditObj.Dc4_RightWindow_Expand7
                        If game.EditObj.Dc4_RightWindow_Expand7 = True Then lastOpened = 7
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    ' After clear, sandAI stays Nothing until delegateAuto or delegateAutoPartial
                    ' creates a new SandAIClass. The higherHq and auto buttons test for Nothing;
                    ' the other delegate buttons read sandAI directly.
                    If SubPartID(k) = clear Then
                        'Clear
                        game.Data.RegimeObj(game.Data.Turn).sandAI = Nothing

                        ' Resets delegate fields only for the regime whose turn it is. Group and
                        ' sub-front become 0 and the target becomes (-1, -1).
                        For i = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                                game.Data.UnitObj(i).sandAIGroup = 0

                                game.Data.UnitObj(i).sandAISubfront = 0
                                game.Data.UnitObj(i).sandAItargetX = -1
                                game.Data.UnitObj(i).sandAItargetY = -1
                            End If
                        Next

                        ' Clear, run, split, merge, the objective edits and the auto buttons all
                        ' end with the same three steps: an empty TempCoordList, a (3, 11) command
                        ' and OrderType 0.
                        game.EditObj.TempCoordList = New CoordList
                        ' These structural delegate changes queue (3, 11) instead of the kind-4
                        ' set that the unit-list edits use.
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If
                    ' Run is the only place in this handler where PrepareExecuteDelegate is called
                    ' with True.
                    If SubPartID(k) = run Then
                        'RUN
                        game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(True)
                        ' The run itself is only requested through delegateRunRequest. It does not
                        ' happen inside this handler.
                        game.delegateRunRequest = True
                        ' Setting rightSideBarMode to 0 also changes the NoMouseClickBelow rule at
                        ' the end of this handler for later clicks.
                        game.EditObj.rightSideBarMode = 0

                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = unitRemove Then
                        'UNITREMOVE
                        Dim areaNr As Integer
                        Dim targetArea As SandAreaClass
                        Dim unitNr As Integer
                        Dim targetu As Integer
                        Dim targetsubu As Integer
                        Dim targetareaid As Integer
                        Dim listedUnit As Integer

                        ' -1 stays when the selected unit is listed in no area. The removal step
                        ' below then skips the area lookup.
                        targetareaid = -1

                        Dim curstate As SandStateClass
                        curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState

                        'find area to get unit from
                        For areaNr = 0 To curstate.sandAreaCounter
                            ' unitCounter is the last valid index of each area's unit list. An
                            ' area with unitCounter -1 is skipped.
                            For unitNr = 0 To curstate.sandArea(areaNr).unitCounter
                                ' Area lists store the historical ID and sub-part. These two
                                ' lookups turn them into a live unit index, which is -1 when no
                                ' unit matches. If a unit is listed in several areas, the last
                                ' area scanned wins.
                                targetu = curstate.sandArea(areaNr).unitListHisID(unitNr)
                                targetsubu = curstate.sandArea(areaNr).unitListHisSubPart(unitNr)
                                targetu = game.HandyFunctionsObj.GetHistoricalUnitByID(targetu)
                                listedUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetu, targetsubu)
                                If listedUnit > -1 Then
                                    ' The match compares live unit indices, so a listing whose
                                    ' historical unit no longer resolves (listedUnit -1) never
                                    ' matches.
                                    If listedUnit = game.EditObj.UnitSelected Then
                                        targetareaid = curstate.sandArea(areaNr).id
                                    End If
                                End If
                            Next
                        Next

                        ' Area lists key units by historical ID plus sub-part. removeUnr is given
                        ' the same pair, not the unit index.
                        targetu = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).ID
                        ' targetu is overwritten here. It now holds the selected unit's historical
                        ' ID, not the scan's last lookup.
                        targetsubu = game.Data.UnitObj(game.EditObj.UnitSelected).HistoricalSubPart
                        ' The unit's group is cleared even when no listing area is found.
                        game.Data.UnitObj(game.EditObj.UnitSelected).sandAIGroup = -1


                        ' Only area ids above 0 are looked up. -1 means not found, and a zero in
                        ' the area matrix marks cells that belong to no area.
                        If targetareaid > 0 Then
                            ' FindArea is asked by id, not by list position, because areaNr and
                            ' the id differ once areas have been removed.
                            targetArea = curstate.FindArea(targetareaid)

                            ' If the area has vanished, the unit's group has still been set to -1
                            ' above.
                            If Not IsNothing(targetArea) Then

                                targetArea.removeUnr(targetu, targetsubu)
                            End If
                        End If

                        ' dostuff runs before the flag and the six kind-4 commands, the same order
                        ' that addArea, removeArea and the HQ buttons use.
                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval

                    End If
                    'DELEGATE END
                    '-----------------------------------------------------

                    If SubPartID(k) = paint1 Then
                        ' The four paint buttons set delegatePaintMode to -1, 0, 1 and 2 in turn.
                        ' Each only changes the mode and calls dostuff.
                        game.delegatePaintMode = -1
                        dostuff()
                        retval.SetFlag(True)
                        Return retval

                    End If

                    If SubPartID(k) = paint2 Then
                        game.delegatePaintMode = 0
                        dostuff()
                        retval.SetFlag(True)
                        Return retval

                    End If
                    If SubPartID(k) = paint3 Then
                        game.delegatePaintMode = 1
                        dostuff()
                        retval.SetFlag(True)
                        Return retval

                    End If
                    If SubPartID(k) = paint4 Then
                        game.delegatePaintMode = 2
                        dostuff()
                        retval.SetFlag(True)
                        Return retval

                    End If

                    ' The stance button cycles through values. The stance flags above jump
                    ' straight to one value instead.
                    If SubPartID(k) = stance Then
                        Dim selectedArea As SandAreaClass
                        Dim curstate As SandStateClass
                        curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        ' selectedArea is used right away without a Nothing test, so this button
                        ' needs an area to be selected.
                        selectedArea = curstate.FindArea(game.delegateAreaSelected)

                        ' Steps to the next stance, then wraps it into the set allowed for this
                        ' area's level. At level 5 or below the cycle is 1 to 8, then 21, then
                        ' back to 1 (8 becomes 9 and then 21; 21 becomes 22 and then 1). Above
                        ' level 5 only 21 and 31 are used (21 becomes 22 and then 31; 31 becomes
                        ' 32 and then 21). selectedArea is not checked, so an area must be selected.
                        selectedArea.stance += 1
                        If selectedArea.level <= 5 Then
                            If selectedArea.stance = 9 Then selectedArea.stance = 21
                            If selectedArea.stance = 22 Then selectedArea.stance = 1

                        Else
                            ' An area above level 5 whose stance is below 20 is lifted to 21 on
                            ' its first click. Example: stance 5 steps to 6 and then becomes 21;
                            ' stance 20 steps to 21 and stays.
                            If selectedArea.stance < 21 Then selectedArea.stance = 21
                            If selectedArea.stance > 21 And selectedArea.stance < 31 Then selectedArea.stance = 31
                            If selectedArea.stance > 31 Then selectedArea.stance = 21
                        End If
                        dostuff()
                        retval.SetFlag(True)
                        Return retval

                    End If

                    If SubPartID(k) = prio Then
                        Dim curstate As SandStateClass
                        Dim selectedArea As SandAreaClass
                        curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState

                        ' As with the stance button, selectedArea is used without a Nothing test,
                        ' so an area must be selected.
                        selectedArea = curstate.FindArea(game.delegateAreaSelected)

                        ' Priority cycles 100 to 200 to 50 and back to 100. A zero counts as 100,
                        ' and any value outside the cycle resets to 100.
                        If selectedArea.priority = 0 Or selectedArea.priority = 100 Then
                            selectedArea.priority = 200
                        ElseIf selectedArea.priority = 200 Then
                            selectedArea.priority = 50
                        ElseIf selectedArea.priority = 50 Then
                            selectedArea.priority = 100
                        Else
                            selectedArea.priority = 100
                        End If

                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    ' The toggle works on game.delegateHigherHQ. The AI state only receives a copy
                    ' of the new value.
                    If SubPartID(k) = higherHq Then
                        'higherHqbutton
                        If game.delegateHigherHQ < 1 Then
                            ' Any value below 1, including negative ones, becomes 1. Any value of
                            ' 1 or more becomes 0.
                            game.delegateHigherHQ = 1
                        Else
                            game.delegateHigherHQ = 0

                        End If
                        ' Without a delegate AI or state, the toggle is kept only in
                        ' game.delegateHigherHQ. No state is updated.
                        If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                            Dim curstate As SandStateClass
                            curstate = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                            If Not IsNothing(curstate) Then
                                curstate.delegateHigherHQ = game.delegateHigherHQ
                            End If
                        End If
                        dostuff()
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = addArea Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        Dim Ar As Integer
                        Dim found As Boolean

                        ' sandAI is read without a Nothing test, so adding an area requires an
                        ' existing delegate AI.
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempAr = New SandAreaClass
                        ' New area ids start at 2. The search takes the smallest id at 2 or above
                        ' that no existing area uses. Example: with ids 2, 3 and 5 present, the
                        ' new area gets 4.
                        Ar = 2
                        found = False
                        ' Each colour channel is drawn from RandyNumber.Next(100, 255). addHq may
                        ' later replace these colours with the HQ's own.
                        tempAr.red = RandyNumber.Next(100, 255)
                        tempAr.green = RandyNumber.Next(100, 255)
                        tempAr.blue = RandyNumber.Next(100, 255)

                        Dim idTaken As Integer
                        ' Each pass scans every area for the candidate id. idTaken is 1 when
                        ' an area already uses it.
                        While Not found

                            ' idTaken is reset on every pass, so each candidate id is judged only
                            ' by the scan made for it.
                            idTaken = 0

                            For i = 0 To tempA.sandAreaCounter
                                If tempA.sandArea(i).id = Ar Then idTaken = 1
                            Next
                            If idTaken = 0 Then found = True
                            ' The loop always ends, because each pass raises Ar by one and there
                            ' are only sandAreaCounter + 1 ids that can be taken.
                            If idTaken = 1 Then found = False : Ar = Ar + 1
                        End While


                        ' The id is assigned before AddArea, so the area enters the state already
                        ' carrying its unique id.
                        tempAr.id = Ar
                        tempA.AddArea(tempAr)
                        ' The matrix cell is written before the delegate is prepared. It is
                        ' written again after the objective sweep, so the cell ends naming the new
                        ' area.
                        tempA.sandAreaMatrix.Value(game.SelectX, game.SelectY) = Ar

                        ' The new area becomes the selected one before its first objective is
                        ' added.
                        game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        game.delegateAreaSelected = Ar
                        ' The new area's first objective is the current selection hex, the same
                        ' hex its matrix cell was set to.
                        tempAr.AddObjective(game.SelectX, game.SelectY)

                        For i = 0 To tempA.sandAreaCounter
                            ' The new area is skipped in the sweep, so the objective it was just
                            ' given is not removed again.
                            If tempA.sandArea(i).id <> tempAr.id Then
                                ' Runs from the last objective to the first. Removals by
                                ' coordinate during the walk then leave the unvisited indices in
                                ' place, so each hex stays an objective of only one area.
                                For j = tempA.sandArea(i).objectiveCounter To 0 Step -1
                                    If tempA.sandArea(i).objective(j).x = game.SelectX Then
                                        If tempA.sandArea(i).objective(j).y = game.SelectY Then
                                            tempA.sandArea(i).removeObjective(game.SelectX, game.SelectY)
                                        End If
                                    End If

                                Next

                            End If
                        Next

                        tempA.sandAreaMatrix.Value(game.SelectX, game.SelectY) = tempAr.id
                        ' Mode 0 rebuilds the whole delegate setup and then prepares it. In other
                        ' modes no rebuild happens here.
                        If game.EditObj.delegateMode = 0 Then
                            ' The message is shown before ReSetup and PrepareExecuteDelegate,
                            ' which run in the same call and can take time.
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If
                        ' The area id chosen above is left as the selected area when dostuff runs.
                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If

                    If SubPartID(k) = offId Then
                        ' The original selection is cached before it may be replaced by the HQ.
                        ' The popup callback can use it to restore the selection.
                        cacheUnitSelected = game.EditObj.UnitSelected
                        m = game.EditObj.UnitSelected

                        ' The officer dialog works on the HQ. A non-HQ with an HQ switches the
                        ' selection to that HQ, and cacheUnitSelected keeps the original choice.
                        If m > -1 Then
                            ' An HQ stays selected as it is. A non-HQ whose HQ field is -1 also
                            ' stays itself.
                            If game.Data.UnitObj(m).IsHQ = False Then
                                If game.Data.UnitObj(m).HQ > -1 Then m = game.Data.UnitObj(m).HQ
                            End If
                            game.EditObj.UnitSelected = m
                        End If

                        ' m is -1 only when no unit was selected, because the HQ replacement above
                        ' never sets it to -1.
                        If m > -1 Then
                            game.EditObj.PopupValue = 4
                            game.EditObj.HandCard = 0
                            retval.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            retval.SetFlag(True)
                            Return retval
                        End If

                        ' With no unit selected, this returns unflagged at once and skips every
                        ' remaining check.
                        Return retval
                    End If
                    If SubPartID(k) = offPoolId Then
                        ' Unlike the officer button, this one leaves UnitSelected alone and passes
                        ' the target through OrderUnit instead.
                        game.EditObj.PopupValue = 38
                        ' OfficerHisOverrule is reset to -1 here and in the model-change branch
                        ' before their popups open.
                        game.EditObj.OfficerHisOverrule = -1
                        game.EditObj.OrderUnit = game.EditObj.UnitSelected
                        ' A non-HQ is replaced by its HQ field without a -1 check, so OrderUnit
                        ' may become -1 for a unit without an HQ.
                        If game.Data.UnitObj(game.EditObj.OrderUnit).IsHQ = False Then
                            game.EditObj.OrderUnit = game.Data.UnitObj(game.EditObj.OrderUnit).HQ
                        End If
                        game.EditObj.HandCard = 0
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = ModelChangeId Then


                        ' The model-change popup receives the selected unit itself in OrderUnit,
                        ' without the HQ replacement used by the officer pool.
                        game.EditObj.PopupValue = 39
                        game.EditObj.OfficerHisOverrule = -1
                        game.EditObj.OrderUnit = game.EditObj.UnitSelected

                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = removeArea Then
                        Dim tempA As SandStateClass
                        Dim tempArea As SandAreaClass
                        Dim tempMatrix As AIMatrix
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        ' FindArea returns Nothing when no area is selected. The unit loop below
                        ' reads tempArea.id before that is tested.
                        tempArea = tempA.FindArea(game.delegateAreaSelected)
                        ' Units are released from the area before the null check on tempArea, so
                        ' an area must be selected.
                        For i = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(i).sandAIGroup = tempArea.id Then game.Data.UnitObj(i).sandAIGroup = -1
                            End If
                        Next

                        If Not IsNothing(tempArea) Then
                            ' The area's cells are set to 0 in both the working matrix and
                            ' sandAreaMatrixOrig through an AIMatrix copy. Only then is the area
                            ' record removed.
                            tempMatrix = New AIMatrix(game.DC2AIObj)
                            ' The AIMatrix is a working copy. Values are imported from the area
                            ' matrix, rewritten, then exported back into the same matrix.
                            tempMatrix.MapMatrix2import(tempA.sandAreaMatrix)
                            ' Every cell holding this area's id becomes 0, the value that marks
                            ' cells belonging to no area.
                            tempMatrix.SetValueXToValueY(tempArea.id, 0)
                            tempMatrix.MapMatrix2export(tempA.sandAreaMatrix)

                            ' The same AIMatrix object is reused for the second matrix. The import
                            ' replaces the values left from the first pass.
                            tempMatrix.MapMatrix2import(tempA.sandAreaMatrixOrig)
                            tempMatrix.SetValueXToValueY(tempArea.id, 0)
                            tempMatrix.MapMatrix2export(tempA.sandAreaMatrixOrig)

                            ' The record is removed only after both matrices are cleared, while
                            ' tempArea.id is still at hand.
                            tempA.RemoveArea(tempArea.id)
                        End If
                        ' No area stays selected after removal.
                        game.delegateAreaSelected = -1

                        ' Unlike addArea, the delegate is prepared in every mode. Only mode 0 also
                        ' runs ReSetup.
                        If game.EditObj.delegateMode = 0 Then
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        Else
                            ' Outside mode 0, PrepareExecuteDelegate still runs after a removal,
                            ' but ReSetup does not.
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If


                        ' dostuff runs with delegateAreaSelected already at -1.
                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If

                    If SubPartID(k) = splitId Then

                        Dim tempA As SandStateClass
                        Dim tempArea As SandAreaClass
                        ' As in the other area buttons, sandAI is read directly, so a delegate AI
                        ' must exist for split.
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempArea = tempA.FindArea(game.delegateAreaSelected)

                        Dim tempint As Integer
                        ' tempint is read as an index into UnitObj, so a unit must be selected.
                        tempint = game.EditObj.UnitSelected
                        ' Splitting works from the HQ. A non-HQ selection passes its HQ field.
                        If game.Data.UnitObj(tempint).IsHQ = False Then tempint = game.Data.UnitObj(tempint).HQ
                        ' SplitArea receives the selected area object and the HQ's unit index, not
                        ' a historical ID.
                        game.Data.RegimeObj(game.Data.Turn).sandAI.SplitArea(tempArea, tempint)

                        ' As with the other area edits, the full re-delegation runs only in mode
                        ' 0.
                        If game.EditObj.delegateMode = 0 Then
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If
                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = mergeId Then
                        Dim tempA As SandStateClass
                        Dim tempArea As SandAreaClass
                        Dim tempint As Integer
                        Dim areaNr As Integer
                        Dim targetArea As SandAreaClass
                        Dim unitNr As Integer
                        Dim targetu As Integer
                        Dim targetsubu As Integer
                        Dim targetareaid As Integer
                        Dim listedUnit As Integer
                        Dim targetareaid2 As Integer

                        ' The merge starts from the area selected in the panel, and the target
                        ' area is found through the HQ's units.
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempArea = tempA.FindArea(game.delegateAreaSelected)
                        tempint = game.EditObj.UnitSelected
                        ' A non-HQ is replaced by its HQ, so the chain walked below is the HQ's.
                        If game.Data.UnitObj(tempint).IsHQ = False Then tempint = game.Data.UnitObj(tempint).HQ
                        targetareaid = -1
                        targetareaid2 = -1
                        ' Visits the HQ and every unit in its command chain, and records the area
                        ' each one is listed in. targetareaid2 ends as the area of the last HQ met
                        ' in unit-index order, and that area is joined with the selected one.
                        For i = 0 To game.Data.UnitCounter
                            If i = tempint Or game.HandyFunctionsObj.IsUnitInHQChain(i, tempint) = True Then
                                ' targetareaid is reset for each visited unit. Only an HQ's match
                                ' is copied into targetareaid2.
                                targetareaid = -1

                                For areaNr = 0 To tempA.sandAreaCounter
                                    For unitNr = 0 To tempA.sandArea(areaNr).unitCounter
                                        targetu = tempA.sandArea(areaNr).unitListHisID(unitNr)
                                        targetsubu = tempA.sandArea(areaNr).unitListHisSubPart(unitNr)
                                        targetu = game.HandyFunctionsObj.GetHistoricalUnitByID(targetu)
                                        listedUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetu, targetsubu)
                                        If listedUnit > -1 Then
                                            If listedUnit = i Then

                                                targetareaid = tempA.sandArea(areaNr).id
                                                If game.Data.UnitObj(i).IsHQ = True Then
                                                    targetareaid2 = targetareaid
                                                End If

                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next

                        ' When targetareaid2 is still -1, FindArea is asked for -1 and the test
                        ' below skips the join.
                        targetArea = tempA.FindArea(targetareaid2)

                        ' If no HQ in the chain is listed in any area, no join happens. The click
                        ' still clears TempCoordList and queues (3, 11).
                        If Not IsNothing(targetArea) Then
                            ' The selected area comes first and the HQ's area second.
                            game.Data.RegimeObj(game.Data.Turn).sandAI.JoinArea(tempArea, targetArea)
                            If game.EditObj.delegateMode = 0 Then
                                game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                                game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                                game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                            End If

                        End If

                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    ' An objective hex can belong to only one area. It is added to the selected
                    ' area and removed from all others.
                    If SubPartID(k) = addObjective Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempAr = tempA.FindArea(game.delegateAreaSelected)

                        If Not IsNothing(tempAr) Then

                            ' The objective is added before the sweep, and the sweep skips this
                            ' area's id, so the new entry survives.
                            tempAr.AddObjective(game.SelectX, game.SelectY)

                            For i = 0 To tempA.sandAreaCounter
                                ' Areas are matched by id, so the sweep leaves the selected area
                                ' untouched even if it sits at a different list position.
                                If tempA.sandArea(i).id <> tempAr.id Then
                                    For j = tempA.sandArea(i).objectiveCounter To 0 Step -1
                                        If tempA.sandArea(i).objective(j).x = game.SelectX Then
                                            If tempA.sandArea(i).objective(j).y = game.SelectY Then
                                                tempA.sandArea(i).removeObjective(game.SelectX, game.SelectY)
                                            End If
                                        End If

                                    Next

                                End If
                            Next

                            ' The hex is marked in the area matrix as belonging to this area,
                            ' whatever area held it before.
                            tempA.sandAreaMatrix.Value(game.SelectX, game.SelectY) = tempAr.id

                            If game.EditObj.delegateMode = 0 Then
                                game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                                game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                                game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)

                            End If
                        End If
                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = addDefLine Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        ' coordtype is filled field by field without New. Fields not set here keep
                        ' their default values.
                        Dim coordtype As Coordinate

                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempAr = tempA.FindArea(game.delegateAreaSelected)


                        If Not IsNothing(tempAr) Then


                            ' The defensive-line objective uses the current selection hex, like
                            ' addObjective.
                            coordtype.x = game.SelectX
                            coordtype.y = game.SelectY
                            ' This branch differs from addObjective only in data1 = 1 on the
                            ' objective.
                            coordtype.data1 = 1
                            ' This call passes a whole Coordinate so that data1 travels with x and
                            ' y. addObjective passes x and y only.
                            tempAr.AddObjective(coordtype)

                            For i = 0 To tempA.sandAreaCounter
                                If tempA.sandArea(i).id <> tempAr.id Then
                                    For j = tempA.sandArea(i).objectiveCounter To 0 Step -1
                                        If tempA.sandArea(i).objective(j).x = game.SelectX Then
                                            If tempA.sandArea(i).objective(j).y = game.SelectY Then
                                                tempA.sandArea(i).removeObjective(game.SelectX, game.SelectY)
                                            End If
                                        End If

                                    Next

                                End If
                            Next

                            ' As with addObjective, the matrix cell is set to the selected area's
                            ' id after the sweep.
                            tempA.sandAreaMatrix.Value(game.SelectX, game.SelectY) = tempAr.id

                            If game.EditObj.delegateMode = 0 Then
                                game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                                game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                                game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)

                            End If
                        End If
                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = removeObjective Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        ' Without a selected area nothing is removed, but the click still clears
                        ' TempCoordList and queues (3, 11).
                        tempAr = tempA.FindArea(game.delegateAreaSelected)

                        If Not IsNothing(tempAr) Then
                            ' Removing an objective leaves the area matrix cell unchanged.
                            tempAr.removeObjective(game.SelectX, game.SelectY)
                            If game.EditObj.delegateMode = 0 Then
                                game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                                game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                                game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                            End If

                        End If
                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    If SubPartID(k) = addHq Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        Dim targetArea As SandAreaClass
                        Dim areaNr As Integer
                        Dim unitNr As Integer
                        Dim targetu As Integer
                        Dim targetsubu As Integer
                        Dim targetareaid As Integer
                        Dim listedUnit As Integer
                        Dim tempint As Integer
                        Dim found As Boolean


                        ' targetareaid is set to -1 here, before the unit loop.
                        targetareaid = -1
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        tempint = game.EditObj.UnitSelected
                        ' A non-HQ selection passes its HQ field, so the moved chain is always
                        ' headed by an HQ index.
                        If game.Data.UnitObj(tempint).IsHQ = False Then tempint = game.Data.UnitObj(tempint).HQ
                        ' tempAr is the destination. When it is Nothing, units are still removed
                        ' from their old areas but added nowhere.
                        tempAr = tempA.FindArea(game.delegateAreaSelected)
                        ' found stays False unless at least one unit is added to an area that has
                        ' no name of its own yet.
                        found = False

                        For i = 0 To game.Data.UnitCounter
                            ' Every unit in the HQ's chain, and the HQ itself, is taken out of
                            ' whatever area lists it and added to the selected area. sandAIGroup
                            ' follows the move.
                            If i = tempint Or game.HandyFunctionsObj.IsUnitInHQChain(i, tempint) = True Then

                                For areaNr = 0 To tempA.sandAreaCounter
                                    For unitNr = 0 To tempA.sandArea(areaNr).unitCounter
                                        targetu = tempA.sandArea(areaNr).unitListHisID(unitNr)
                                        targetsubu = tempA.sandArea(areaNr).unitListHisSubPart(unitNr)
                                        targetu = game.HandyFunctionsObj.GetHistoricalUnitByID(targetu)
                                        listedUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetu, targetsubu)
                                        If listedUnit > -1 Then
                                            If listedUnit = i Then

                                                targetareaid = tempA.sandArea(areaNr).id
                                            End If
                                        End If
                                    Next
                                Next
                                ' The pair passed to removeUnr and AddUnit is the unit's
                                ' historical ID plus its sub-part, the same keys the area lists
                                ' store.
                                targetu = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).ID
                                targetsubu = game.Data.UnitObj(i).HistoricalSubPart

                                If targetareaid > 0 Then
                                    ' Area ids of 0 or less are never looked up, matching the rule
                                    ' used by unitRemove.
                                    targetArea = tempA.FindArea(targetareaid)

                                    If Not IsNothing(targetArea) Then

                                        targetArea.removeUnr(targetu, targetsubu)
                                        ' The group is cleared when the unit leaves its old area,
                                        ' then overwritten with the new id when it is added below.
                                        game.Data.UnitObj(i).sandAIGroup = -1
                                    End If
                                End If

                                If Not IsNothing(tempAr) Then

                                    ' AddUnit runs for every unit in the chain. For a chain of an
                                    ' HQ and three subordinates, four entries are added.
                                    tempAr.AddUnit(targetu, targetsubu)
                                    game.Data.UnitObj(i).sandAIGroup = tempAr.id

                                    ' found marks an area that is still unnamed ("New Area",
                                    ' case-insensitive) or whose unit counter is still -1 after
                                    ' the add. Only such an area takes over the HQ's level, names
                                    ' and colours below. An area already named keeps its own.
                                    If tempAr.unitCounter = -1 Or tempAr.name.ToLower = "New Area".ToLower Then

                                        found = True
                                    End If
                                End If
                            End If
                        Next

                        If found = True Then
                            ' i is reused after the loop to point at the HQ, so the fields below
                            ' come from the HQ and not from the last unit visited.
                            i = tempint
                            ' The level comes from the HQ's historical Type. The stance cycle
                            ' reads it, so an HQ with level above 5 limits the area to stances 21
                            ' and 31.
                            tempAr.level = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type
                            ' The area takes the HQ's name. Because the area is then no longer
                            ' named "New Area", a later addHq on it keeps these values.
                            tempAr.name = game.Data.UnitObj(i).Name
                            tempAr.shortname = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).CounterString
                            ' The HQ's colours replace the random colours the area was given when
                            ' it was created.
                            tempAr.red = game.Data.UnitObj(i).Red
                            tempAr.green = game.Data.UnitObj(i).Green
                            tempAr.blue = game.Data.UnitObj(i).Blue
                        End If

                        If game.EditObj.delegateMode = 0 Then
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If
                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If

                    If SubPartID(k) = removeHq Then
                        Dim tempA As SandStateClass
                        Dim tempAr As SandAreaClass
                        Dim targetArea As SandAreaClass
                        Dim areaNr As Integer
                        Dim unitNr As Integer
                        Dim targetu As Integer
                        Dim targetsubu As Integer
                        Dim targetareaid As Integer
                        Dim listedUnit As Integer
                        Dim i2 As Integer


                        targetareaid = -1
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
                        ' i2 must be a valid unit index before its IsHQ field is read, so a unit
                        ' must be selected.
                        i2 = game.EditObj.UnitSelected
                        ' Only an HQ index is used further down. A non-HQ selection is replaced by
                        ' its HQ.
                        If game.Data.UnitObj(i2).IsHQ = False Then i2 = game.Data.UnitObj(i2).HQ
                        tempAr = tempA.FindArea(game.delegateAreaSelected)

                        For i = 0 To game.Data.UnitCounter
                            ' Unlike addHq, this visits only the HQ and units whose HQ field is
                            ' this HQ directly, not the whole chain below it.
                            If i = i2 Or game.Data.UnitObj(i).HQ = i2 Then

                                For areaNr = 0 To tempA.sandAreaCounter
                                    For unitNr = 0 To tempA.sandArea(areaNr).unitCounter
                                        targetu = tempA.sandArea(areaNr).unitListHisID(unitNr)
                                        targetsubu = tempA.sandArea(areaNr).unitListHisSubPart(unitNr)
                                        targetu = game.HandyFunctionsObj.GetHistoricalUnitByID(targetu)
                                        listedUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetu, targetsubu)
                                        If listedUnit > -1 Then
                                            If listedUnit = i Then

                                                targetareaid = tempA.sandArea(areaNr).id
                                            End If
                                        End If
                                    Next
                                Next


                                targetu = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).ID
                                targetsubu = game.Data.UnitObj(i).HistoricalSubPart
                                ' The group is cleared for every visited unit, whether or not it
                                ' was listed in any area.
                                game.Data.UnitObj(i).sandAIGroup = -1

                                ' Area ids of 0 or less are not looked up, so a unit marked with
                                ' -1 causes no removal.
                                If targetareaid > 0 Then
                                    targetArea = tempA.FindArea(targetareaid)

                                    If Not IsNothing(targetArea) Then
                                        targetArea.removeUnr(targetu, targetsubu)
                                    End If
                                End If

                            End If
                        Next


                        If game.EditObj.delegateMode = 0 Then
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If
                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If

                    If SubPartID(k) = unitAdd Then
                        Dim tempA As SandStateClass
                        Dim unitNr As Integer
                        Dim tempAr As SandAreaClass
                        Dim areaNr As Integer
                        Dim targetareaid As Integer
                        Dim targetu As Integer
                        Dim targetsubu As Integer
                        Dim listedUnit As Integer
                        Dim targetArea As SandAreaClass

                        ' -1 means the selected unit is listed in no area. The removal step below
                        ' is then skipped.
                        targetareaid = -1
                        tempA = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState

                        'find current area
                        For areaNr = 0 To tempA.sandAreaCounter
                            ' If the unit is listed in several areas, the last area scanned wins,
                            ' and only that listing is removed below.
                            For unitNr = 0 To tempA.sandArea(areaNr).unitCounter
                                targetu = tempA.sandArea(areaNr).unitListHisID(unitNr)
                                targetsubu = tempA.sandArea(areaNr).unitListHisSubPart(unitNr)
                                targetu = game.HandyFunctionsObj.GetHistoricalUnitByID(targetu)
                                listedUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetu, targetsubu)
                                If listedUnit > -1 Then
                                    If listedUnit = game.EditObj.UnitSelected Then
                                        targetareaid = tempA.sandArea(areaNr).id

                                    End If
                                End If
                            Next
                        Next

                        ' As in unitRemove, the stored keys are the historical ID and sub-part,
                        ' not the unit index.
                        targetu = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).ID
                        targetsubu = game.Data.UnitObj(game.EditObj.UnitSelected).HistoricalSubPart

                        ' The unit leaves its current area before joining the selected one, so it
                        ' is listed in at most the selected area afterwards.
                        If targetareaid > 0 Then
                            targetArea = tempA.FindArea(targetareaid)

                            If Not IsNothing(targetArea) Then

                                targetArea.removeUnr(targetu, targetsubu)
                                game.Data.UnitObj(game.EditObj.UnitSelected).sandAIGroup = -1
                            End If
                        End If

                        ' The destination is looked up only after the removal, so re-adding a unit
                        ' to its own area leaves it listed once.
                        tempAr = tempA.FindArea(game.delegateAreaSelected)

                        If Not IsNothing(tempAr) Then
                            tempAr.AddUnit(targetu, targetsubu)
                            ' sandAIGroup is set to the destination id only when the add happened.
                            ' Otherwise it stays -1 from the removal.
                            game.Data.UnitObj(game.EditObj.UnitSelected).sandAIGroup = tempAr.id
                        End If

                        dostuff()
                        retval.SetFlag(True)
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval

                    End If

                    If SubPartID(k) = dlmJoinId Then
                        ' DefensiveLineJoin is given the selected unit index. The handler itself
                        ' changes no selection for a join.
                        game.HandyFunctionsObj.DefensiveLineJoin(game.EditObj.UnitSelected)
                        dostuff()
                        retval.SetFlag(True)
                        ' The same refresh set is queued for all defensive-line and FBM actions,
                        ' with udsReturnFromPopup raised.
                        game.EditObj.udsReturnFromPopup = True
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If
                    If SubPartID(k) = fbmId Then
                        ' Entering and leaving FBM differ only in the HandyFunctions call. Both
                        ' queue the same refresh set.
                        game.HandyFunctionsObj.GoIntoFBM(game.EditObj.UnitSelected)
                        dostuff()
                        retval.SetFlag(True)
                        game.EditObj.udsReturnFromPopup = True
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If
                    If SubPartID(k) = exitFbmId Then
                        ' GoOutOfFBM receives the same selected unit index that GoIntoFBM used.
                        game.HandyFunctionsObj.GoOutOfFBM(game.EditObj.UnitSelected)
                        dostuff()
                        retval.SetFlag(True)
                        game.EditObj.udsReturnFromPopup = True
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If
                    If SubPartID(k) = dlmPlusOneId Then
                        game.HandyFunctionsObj.DefensiveLineSplit(game.EditObj.UnitSelected, 1)
                        ' After a split, selection moves to index UnitCounter, the highest unit
                        ' index.
                        game.EditObj.UnitSelected = game.Data.UnitCounter
                        dostuff()
                        retval.SetFlag(True)
                        game.EditObj.udsReturnFromPopup = True
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval
                    End If
                    If SubPartID(k) = dlmPlusTwoId Then

                        game.HandyFunctionsObj.DefensiveLineSplit(game.EditObj.UnitSelected, 2)
                        ' Splitting by 2 moves the selection to the highest unit index, as
                        ' splitting by 1 does.
                        game.EditObj.UnitSelected = game.Data.UnitCounter
                        dostuff()
                        retval.SetFlag(True)
                        game.EditObj.udsReturnFromPopup = True
                        retval.AddCommand(4, 12)
                        retval.AddCommand(4, 68)
                        retval.AddCommand(4, 69)
                        retval.AddCommand(4, 67)
                        retval.AddCommand(4, 2)
                        retval.AddCommand(4, 9)
                        Return retval

                    End If
                    ' Unlike delegateAuto, this button runs setup every time. The existing AI is
                    ' set up again partially when it already has areas.
                    If SubPartID(k) = delegateAutoPartial Then
                        Dim tempint2 As Integer
                        tempint2 = game.EditObj.UnitSelected
                        Dim newit As Boolean
                        newit = False
                        ' A new AI is created when none exists or it has no areas. An existing one
                        ' with areas is kept and set up partially from the selected unit.
                        If IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then newit = True
                        If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                            If game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.sandAreaCounter < 0 Then newit = True
                        End If
                        ' SandAIClass(False) replaces an AI that exists but has no areas.
                        If newit = True Then game.Data.RegimeObj(game.Data.Turn).sandAI = New SandAIClass(False)

                        ' The message is shown before the partial setup, which runs in this same
                        ' call.
                        game.FormRef.SuperImposeMessage("Auto Delegate Partial", "Please hold on... analyzing...")

                        ' The selected unit index is passed here. delegateAuto passes -1 in the
                        ' same position.
                        game.Data.RegimeObj(game.Data.Turn).sandAI.AutoSetupPartial(5, False, game.EditObj.UnitSelected)

                        ' ReSetup(True) and preparation run only in delegate mode 0.
                        If game.EditObj.delegateMode = 0 Then
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(True)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If

                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = delegateAuto Then
                        Dim newit As Boolean
                        newit = False
                        ' newit is True both when there is no AI and when the existing AI has a
                        ' sandAreaCounter below 0.
                        If IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then newit = True
                        If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                            If game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.sandAreaCounter < 0 Then newit = True
                        End If
                        If newit = True Then game.Data.RegimeObj(game.Data.Turn).sandAI = New SandAIClass(False)
                        ' Auto setup runs only on a fresh AI. An existing setup with areas is left
                        ' as it is, and the click only refreshes.
                        If newit = True Then

                            game.FormRef.SuperImposeMessage("Auto Delegate", "Please hold on... analyzing...")

                            ' delegateAuto passes -1 as the unit. The partial button passes the
                            ' selected unit.
                            game.Data.RegimeObj(game.Data.Turn).sandAI.AutoSetup(5, False, -1)
                            ' In this branch ReSetup(True) and PrepareExecuteDelegate run for a
                            ' fresh AI in every delegate mode, not only mode 0.
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(True)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If


                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = reDel Then
                        Dim newit As Boolean
                        ' newit starts True and is cleared by either failing test, the reverse of
                        ' the auto buttons' logic.
                        newit = True
                        ' Re-delegation needs an AI with at least one area. Otherwise only the
                        ' refresh commands are queued.
                        If IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then newit = False
                        If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
                            If game.Data.RegimeObj(game.Data.Turn).sandAI.sandState.sandAreaCounter < 0 Then newit = False
                        End If
                        ' Re-delegation runs in every delegate mode here, unlike the area edits,
                        ' which run it only in mode 0.
                        If newit = True Then
                            game.FormRef.SuperImposeMessage("Re-Delegate", "Please hold on... analyzing...")
                            game.Data.RegimeObj(game.Data.Turn).sandAI.ReSetup(False)
                            game.Data.RegimeObj(game.Data.Turn).sandAI.PrepareExecuteDelegate(False)
                        End If
                        game.EditObj.TempCoordList = New CoordList
                        retval.AddCommand(3, 11)
                        game.EditObj.OrderType = 0
                        retval.SetFlag(True)
                        Return retval
                    End If

                    'basic order buttons
                    If SubPartID(k) = attackButtonId Then

                        ' TempUnitList is emptied before the attack popup opens, so units gathered
                        ' for an earlier order are not carried over.
                        game.EditObj.TempUnitList = New UnitList
                        ' Order type 2 is the plain attack and 11 the artillery attack. Both open
                        ' popup 22 with the order and target set to the selected hex on the
                        ' selected map.
                        game.EditObj.OrderType = 2
                        ' The order hex and the target hex both start at the selection. Only
                        ' MapSelected fixes the map.
                        game.EditObj.OrderX = game.SelectX
                        game.EditObj.OrderY = game.SelectY
                        game.EditObj.OrderMap = game.EditObj.MapSelected
                        game.EditObj.TargetX = game.SelectX
                        game.EditObj.TargetY = game.SelectY
                        game.EditObj.TargetMap = game.EditObj.MapSelected

                        ' Both attack buttons set PopupValue 22 and differ only in OrderType.
                        game.EditObj.PopupValue = 22
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval

                    End If
                    If SubPartID(k) = artAttackButtonId Then

                        ' The artillery attack resets TempUnitList in the same way before its
                        ' popup.
                        game.EditObj.TempUnitList = New UnitList
                        game.EditObj.OrderType = 11
                        game.EditObj.OrderX = game.SelectX
                        game.EditObj.OrderY = game.SelectY
                        game.EditObj.OrderMap = game.EditObj.MapSelected
                        game.EditObj.TargetX = game.SelectX
                        game.EditObj.TargetY = game.SelectY
                        game.EditObj.TargetMap = game.EditObj.MapSelected

                        game.EditObj.PopupValue = 22
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval


                    End If
                    If SubPartID(k) = TransportButtonId Then
                        ' The transport and battle-group buttons only choose popups 26 and 27. No
                        ' order coordinates are prepared, unlike for the attack buttons.
                        TGame.EditObj.PopupValue = 26
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval

                    End If
                    If SubPartID(k) = BattleGroupButtonId Then
                        TGame.EditObj.PopupValue = 27
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval

                    End If

                    If SubPartID(k) = HqUnitButtonId Then

                        ' The HQ unit and auto-move buttons set PopupValue 31 and 35 with no other
                        ' state change.
                        game.EditObj.PopupValue = 31

                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.AddCommand(5, 14)
                        retval.SetFlag(True)
                        Return retval

                    End If

                    If SubPartID(k) = autoMoveButtonId Then


                        game.EditObj.PopupValue = 35

                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.AddCommand(5, 14)
                        retval.SetFlag(True)
                        Return retval

                    End If

                    If SubPartID(k) = fwButtonId Then
                        ' foundlib is the library variable index used to read and write the hex
                        ' value below.
                        Dim foundlib As Integer


                        ' When the library variable is missing, this click is not handled and the
                        ' checks go on.
                        foundlib = game.Data.FindLibVar("FieldWorkPoints", "")
                        ' When FindLibVar returns -1, this button is not handled, and the later
                        ' checks and sub-parts still get the click.
                        If foundlib > -1 Then
                            Dim tempx As Integer
                            Dim tempy As Integer
                            Dim tempi As Integer
                            Dim tempu As Integer
                            Dim tempsf As Integer
                            Dim tempint As Integer
                            ' The unit's own X and Y are used here, not the selection hex,
                            ' together with map 0.
                            tempx = game.Data.UnitObj(game.EditObj.UnitSelected).X
                            tempy = game.Data.UnitObj(game.EditObj.UnitSelected).Y
                            ' tempi is the hex's current fieldwork total before this click adds
                            ' anything.
                            tempi = game.Data.MapObj(0).HexObj(tempx, tempy).GetHexLibVarValue(foundlib)

                            ' tempint collects the points added by all contributing subformations.
                            tempint = 0
                            ' SFCount is the last valid index, so the loop includes it.
                            For tempsf = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).SFCount
                                ' SFList holds indices into SFObj. tempu is a subformation index,
                                ' not a type.
                                tempu = game.Data.UnitObj(game.EditObj.UnitSelected).SFList(tempsf)
                                If game.Data.SFObj(tempu).EP > 0 Then
                                    ' Fieldwork points from one subformation with EP above zero:
                                    ' EntrenchPower divided by RuleVar(721), taken as a percent of
                                    ' Rdn, plus 5 per EP. Example: EntrenchPower 200, RuleVar(721)
                                    ' 10, Rdn 50, EP 3 gives 20, then 10, then 25. Each division
                                    ' is floating point and is rounded into the Integer i.
                                    ' RuleVar(721) must be nonzero, because an infinite or
                                    ' undefined quotient cannot be converted to Integer and the
                                    ' assignment throws.
                                    i = (game.Data.SFTypeObj(game.Data.SFObj(tempu).Type).EntrenchPower / game.Data.RuleVar(721))
                                    i = (i * game.Data.SFObj(tempu).Rdn) / 100
                                    i = i + (game.Data.SFObj(tempu).EP * 5)

                                    ' Example: two subformations yielding 25 and 12 give tempint =
                                    ' 37.
                                    tempint = tempint + i
                                    ' Contributing subformations lose all EP and AP, and the
                                    ' unit's AP reserve is zeroed.
                                    game.Data.SFObj(tempu).EP = 0
                                    ' EP and Ap are zeroed after their value has been used, so a
                                    ' second click right away adds only what the other
                                    ' subformations still have.
                                    game.Data.SFObj(tempu).Ap = 0

                                    ' The reserve is zeroed once per contributing subformation,
                                    ' with the same result as zeroing it once. A unit whose
                                    ' subformations all have EP 0 keeps its reserve.
                                    game.Data.UnitObj(game.EditObj.UnitSelected).apReserve = 0
                                End If
                            Next

                            ' Example: an old total of 40 plus 37 added gives 77, and the message
                            ' reads "added 37 ... Total now 77".
                            tempi = tempi + tempint

                            ' The message is built before the hex is written, from the same
                            ' tempint and tempi values that are stored.
                            tempstring = "Engineers added " & tempint.ToString & " Fieldwork Points to Hex. (Total now " & tempi.ToString & ")."
                            ' Stores the new total. Nothing else in this branch reads the value
                            ' back.
                            game.Data.MapObj(0).HexObj(tempx, tempy).SetHexLibVarValue(foundlib, tempi)

                            ' The fieldwork report reuses the question popup with one OK answer.
                            game.EditObj.QuestionText = tempstring
                            game.EditObj.AnswerCount = 1
                            game.EditObj.AnswerText(1) = "OK"
                            game.EditObj.AnswerTextMouseOver(1) = "Close dialogue"
                            ' PopupValue 10 is set through TGame.EditObj, while the answer texts
                            ' go through game.EditObj.
                            TGame.EditObj.PopupValue = 10
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            retval.AddCommand(5, 14)
                            retval.SetFlag(True)
                            Return retval

                        End If
                    End If
                    If SubPartID(k) = BlowBridgeButtonId Then
                        ' The bridge and infrastructure popups are given this window through
                        ' form3windowClass.
                        game.EditObj.form3windowClass = Me
                        ' Blow-bridge and infrastructure differ only in PopupValue, 32 and 33.
                        game.EditObj.PopupValue = 32
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.AddCommand(5, 14)
                        retval.SetFlag(True)
                        Return retval
                    End If
                    If SubPartID(k) = infraButtonId Then
                        game.EditObj.form3windowClass = Me
                        ' form3windowClass is set again here, so the infrastructure popup also
                        ' receives this window.
                        game.EditObj.PopupValue = 33
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.AddCommand(5, 14)
                        retval.SetFlag(True)
                        Return retval
                    End If

                End If
            Next
        End If


        'cardborders and right clicks

        k = MouseCounter
        ' The third pass starts again from the highest region index, like the first.
        Do While k >= 0

            ' The bounds are strict, as in the first pass, so edge pixels do not count.
            If x > MouseRect(k).X And x < MouseRect(k).X + MouseRect(k).Width And y > MouseRect(k).Y And y < MouseRect(k).Y + MouseRect(k).Height Then
                ' Same officer-pool handling as the sidebar button, reached through mouse region
                ' code 50.
                If MouseData(k) = 50 Then
                    Dim tempint As Integer
                    'open officer pool
                    cacheUnitSelected = game.EditObj.UnitSelected

                    ' tempint starts as the current selection and may be replaced by its HQ below.
                    tempint = game.EditObj.UnitSelected

                    ' With no unit selected, tempint stays -1 and UnitSelected is not written.
                    If tempint > -1 Then
                        If game.Data.UnitObj(tempint).IsHQ = False Then
                            If game.Data.UnitObj(tempint).HQ > -1 Then tempint = game.Data.UnitObj(tempint).HQ
                        End If
                        game.EditObj.UnitSelected = tempint
                    End If
                    ' Unlike the offId button, a click here with no unit selected does not return.
                    ' The scan goes on to lower regions.
                    If tempint > -1 Then
                        game.EditObj.PopupValue = 4
                        game.EditObj.HandCard = 0
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval
                    End If
                End If

                ' Card codes 5000 to 6999 index the HQ's hand directly. Example: 5003 opens
                ' HandCard(3). This works only with RuleVar(701) above zero and the left/right
                ' click mode on.
                If MouseData(k) >= 5000 And MouseData(k) < 7000 Then
                    ' When either condition fails, the click is not handled here and the scan
                    ' continues.
                    If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
                        Dim tempint As Integer
                        Dim tempint2 As Integer

                        ' cardsel keeps the raw region code. The hand index is found by
                        ' subtracting 5000 each time it is used.
                        cardsel = MouseData(k)

                        ' tempint is used as an index into UnitObj, so a unit must be selected for
                        ' a card click.
                        tempint = game.EditObj.UnitSelected
                        'if subordinate then use hq
                        If game.Data.UnitObj(tempint).IsHQ = False Then tempint = game.Data.UnitObj(tempint).HQ

                        ' tempint2 holds the historical index of the unit or its HQ, which owns
                        ' the hand being read.
                        tempint2 = game.Data.UnitObj(tempint).Historical

                        ' Reads the card from the selected unit's HQ. The selection then moves to
                        ' that HQ, and cacheUnitSelected keeps the original.
                        game.EditObj.HandCard = game.Data.HistoricalUnitObj(tempint2).HandCard(cardsel - 5000)

                        cacheUnitSelected = game.EditObj.UnitSelected
                        game.EditObj.UnitSelected = tempint
                        ' The same card is read again after the selection moved to the HQ. From
                        ' here on, tempint2 holds the card value, not a historical index.
                        tempint2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                        ' The card popup opens with HandCard already set to the chosen card.
                        game.EditObj.PopupValue = 2
                        retval.AddCommand(5, 14)
                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                        retval.SetFlag(True)
                        Return retval

                    End If
                End If

            End If
            ' The third pass also runs from high indices down, so overlapping card regions resolve
            ' toward later registrations.
            k = k - 1
        Loop

        ' With the sidebar in a mode above 0, clicks left of x = 22 pass to windows below. In mode
        ' 0 only the rightmost 30 pixels block them.
        If game.EditObj.rightSideBarMode > 0 Then
            ' x is measured from the window's left edge. Example: x = 10 lets the click through,
            ' and x = 22 blocks it.
            If x < 22 Then
                retval.NoMouseClickBelow = False
            Else
                retval.NoMouseClickBelow = True
            End If
        Else
            ' Example: with OwnBitmap.Width at 300, clicks at x 271 or more block the windows
            ' below, and x 270 or less passes through.
            If x > OwnBitmap.Width - 30 Then
                retval.NoMouseClickBelow = True
            Else
                retval.NoMouseClickBelow = False
            End If
        End If


        ' Reaching here means no control took the click.
        retval.SetFlag(False)
        ' Only NoMouseClickBelow differs between unhandled clicks. No commands are ever queued on
        ' this path.
        Return retval

    End Function

End Class
