' Handles a left click on a unit detail panel. It changes the selected unit, subformation, hand
' card, standing orders, view tabs or location supply mode, or opens a popup. Two hit tests run in
' order. First come the MouseRect regions: their MouseData code, read in numeric bands from
' highest to lowest, picks the action. Then come the registered sub-parts: their IDs are matched
' against the standing-order option arrays and the fixed part IDs. Most handled branches change
' game.EditObj or unit data, call dostuff() to redraw, and return a WindowReturnClass with its
' flag set and command pairs added. Popups are opened by setting PopupValue, adding a command
' whose first value is 5, and assigning PopUpRefresh to MyDelegate.
Partial Public Class PlayExtraWindowClass2
	Inherits WindowClass

	''' <summary>
	''' Only the MouseRect phase requires b = 1. The sub-part phase reacts to any button value. The
	''' result's flag tells the caller whether the click was consumed.
	''' </summary>
	Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass

		' The result is created first so that every early Exit Function returns an object. Some
		' branches replace it with the object returned by MapWindowClass2.UdsClickUnit.
		HandleMouseClick = New WindowReturnClass
		' While the battle timer is active, clicks are ignored and an empty result with no flag
		' set is returned.
		If game.EditObj.BattleTimerActive = True Then Exit Function

		Dim a, b2, i, i2, tx As Integer
		Dim tstr As String
		Dim win As MapWindowClass2
		Dim intx As Integer
		' Regions with MouseData 0 or below are inert. The bands below must stay in this order
		' because they are open-ended upward. For example, 9999003 also satisfies the 99000 and
		' 10000 tests, so the highest band has to be checked first.
		For i = 0 To MouseCounter
			If MouseData(i) > 0 Then
				' The comparisons are strict, so a click exactly on a region's left or top edge
				' misses it.
				If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
					If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height And b = 1 Then
						' The 9999000 band encodes a subformation index: 9999003 selects index 3,
						' and clicking the same index again clears the selection to -1. It is
						' allowed only in round 0 or when the selected unit belongs to the side to
						' move or an ally. Otherwise the code matches nothing below and scanning
						' moves on to the next region.
						If MouseData(i) >= 9999000 Then
							If game.Data.Round = 0 Or game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(game.EditObj.UnitSelected).Regime, False) = True Then
								HandleMouseClick.AddCommand(4, 68)
								If game.EditObj.SFSelected = MouseData(i) - 9999000 Then
									game.EditObj.SFSelected = -1
								Else
									game.EditObj.SFSelected = MouseData(i) - 9999000
								End If
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							End If
						ElseIf MouseData(i) >= 99000 Then
							' The 99000 band encodes a subformation list value, not a position.
							' The loop scans SFList from 0 to SFCount inclusive and keeps the last
							' position whose entry equals MouseData - 99000. If no entry matches,
							' SFSelected keeps its previous value. Popup 6 then opens.
							Dim i2b As Integer = 0
							For tx = i2b To game.Data.UnitObj(game.EditObj.UnitSelected).SFCount
								If game.Data.UnitObj(game.EditObj.UnitSelected).SFList(tx) = MouseData(i) - 99000 Then
									game.EditObj.SFSelected = tx
								End If
							Next
							' This popup pattern is used throughout the method: a PopupValue, a
							' command starting with 5, and PopUpRefresh assigned as the delegate.
							' Returning at once lets the popup take over.
							TGame.EditObj.PopupValue = 6
							HandleMouseClick.AddCommand(5, 14)
							game.EditObj.MyDelegate = AddressOf PopUpRefresh
							HandleMouseClick.SetFlag(True)
							Exit Function
						ElseIf MouseData(i) >= 10000 Then
							' The 10000 band encodes a unit index, so 10012 selects unit 12.
							' Clicking the unit that is already selected does nothing, and
							' scanning continues.
							Dim newmilu As Integer = MouseData(i) - 10000
							If newmilu > -1 Then
								If newmilu <> game.EditObj.UnitSelected Then
									' When RuleVar(701) is above 0, selection goes through the map
									' window's UdsClickUnit, using the new unit's X, Y and map,
									' and that call's result becomes this method's result. OldUnit
									' is saved before the change. If no MapWindowClass2 is open,
									' nothing happens and scanning continues.
									If game.Data.RuleVar(701) > 0 Then
										win = CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
										If IsNothing(win) = False Then
											game.EditObj.OldUnit = game.EditObj.UnitSelected
											game.EditObj.UnitSelected = newmilu
											HandleMouseClick = win.UdsClickUnit(game.Data.UnitObj(newmilu).X, game.Data.UnitObj(newmilu).Y, game.Data.UnitObj(newmilu).Map, True)
											' After any change of selected unit, this method
											' appends the same four command pairs (4,12), (4,67),
											' (4,68) and (4,9).
											HandleMouseClick.AddCommand(4, 12)
											HandleMouseClick.AddCommand(4, 67)
											HandleMouseClick.AddCommand(4, 68)
											HandleMouseClick.AddCommand(4, 9)
											dostuff()
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
									Else
										' Without RuleVar(701), the unit is selected directly. The
										' temporary coordinate list is reset and the view is
										' centred on the unit's hex.
										game.EditObj.UnitSelected = newmilu
										game.EditObj.TempCoordList = New CoordList
										game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, False, -1, -1)
										HandleMouseClick.AddCommand(4, 12)
										HandleMouseClick.AddCommand(4, 67)
										HandleMouseClick.AddCommand(4, 68)
										HandleMouseClick.AddCommand(4, 9)
										dostuff()
										HandleMouseClick.SetFlag(True)
										Exit Function
									End If
								End If
							End If

						ElseIf MouseData(i) >= 9000 And MouseData(i) < 9999 Then
							' The 9000 to 9998 band encodes a hand card slot of the selected
							' unit's historical unit: 9002 reads HandCard(2). Popup 2 then shows
							' that card. The value 9999 is outside this band and matches nothing.
							game.EditObj.PopupValue = 2
							b2 = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
							game.EditObj.HandCard = game.Data.HistoricalUnitObj(b2).HandCard(MouseData(i) - 9000)

							HandleMouseClick.AddCommand(5, 14)
							game.EditObj.MyDelegate = AddressOf PopUpRefresh
							HandleMouseClick.SetFlag(True)
							Exit Function
						ElseIf MouseData(i) >= 7000 And MouseData(i) < 9000 Then
							'selecting a card
							If cardsel = MouseData(i) Then
								' The 7000 to 8999 band stores the raw code in cardsel, not the
								' slot number. Clicking the same code again clears cardsel to -1.
								cardsel = -1
							Else
								cardsel = MouseData(i)
							End If
							dostuff()
							HandleMouseClick.SetFlag(True)
							Exit Function
						ElseIf MouseData(i) >= 5000 And MouseData(i) < 7000 Then
							'viewing a card
							If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
								' The 5000 to 6999 band views a card. With RuleVar(701) and
								' left/right click mode on, the card opens in popup 2 immediately:
								' cardsel 5003 means slot 3. Otherwise the click toggles cardsel
								' like the 7000 band, and the playcardid button later reads slot
								' cardsel - 5000.
								cardsel = MouseData(i)
								b2 = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
								game.EditObj.HandCard = game.Data.HistoricalUnitObj(b2).HandCard(cardsel - 5000)
								a = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)

								game.EditObj.PopupValue = 2
								HandleMouseClick.AddCommand(5, 14)
								game.EditObj.MyDelegate = AddressOf PopUpRefresh
								HandleMouseClick.SetFlag(True)
								Exit Function
							Else
								If cardsel = MouseData(i) Then
									cardsel = -1
								Else
									cardsel = MouseData(i)
								End If
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							End If


						ElseIf MouseData(i) = 50 Then
							'view tempcards
							game.EditObj.PopupValue = 4
							' Code 50 opens popup 4 with HandCard reset to 0.
							game.EditObj.HandCard = 0
							HandleMouseClick.AddCommand(5, 14)
							game.EditObj.MyDelegate = AddressOf PopUpRefresh
							HandleMouseClick.SetFlag(True)
							Exit Function
						ElseIf MouseData(i) = 40 Then
							'rename unit
							If MsgBox("Renaming might cause double names or other confusion. Are you sure you want to rename the unit?", vbYesNo, "Rename a Unit") = vbYes Then

								' Renaming happens only after the Yes/No confirmation. The
								' historical index is read into b2 first so that the second prompt
								' can be prefilled with the current counter text.
								b2 = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
								tstr = InputBox("Give New Name for Unit", "Rename a Unit", game.Data.UnitObj(game.EditObj.UnitSelected).Name)

								' Names are capped at 35 characters, so a 40-character entry keeps
								' its first 35.
								If Len(tstr) > 35 Then tstr = Left(tstr, 35)

								' Input that is empty or only whitespace leaves the name
								' unchanged. Cancelling InputBox returns an empty string, so
								' cancelling also keeps the old name. The new name goes to the
								' historical unit, when the index is above -1, and to the unit
								' itself.
								If Trim(tstr) <> "" Then
									If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
										game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Name = tstr
									End If
									game.Data.UnitObj(game.EditObj.UnitSelected).Name = tstr
								End If

								' The counter text prompt is prefilled from the historical unit
								' when one exists. Otherwise it starts empty.
								tstr = InputBox("Give New Counter Text (max 5 characters)", "Rename a Unit", If(b2 > -1, game.Data.HistoricalUnitObj(b2).CounterString, ""))

								' Counter text is capped at 5 characters, so "ABCDEFG" becomes
								' "ABCDE". It is stored only on the historical unit, and only when
								' that unit exists.
								If Len(tstr) > 5 Then tstr = Left(tstr, 5)
								If Trim(tstr) <> "" Then
									If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
										game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).CounterString = tstr
									End If
								End If

								' The refresh commands are added only when the rename was
								' confirmed.
								HandleMouseClick.AddCommand(4, 12)
								HandleMouseClick.AddCommand(4, 67)
								HandleMouseClick.AddCommand(4, 68)
								HandleMouseClick.AddCommand(4, 9)
							End If
							' Redraw and the handled flag happen even when the confirmation was
							' declined.
							dostuff()
							HandleMouseClick.SetFlag(True)
							Exit Function
						End If
						' Only small codes reach this Select. A code with no matching Case, or a
						' Case whose guard fails, drops out, and scanning continues with the next
						' region.
						Select Case MouseData(i)
							Case 1
								'activate prev/next selected unit/platoon hierarchy in HQ chain
								If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Or game.Data.Round = 0 Then
									' The default target is the selected unit's HQ, but MouseData2
									' overrides it when that value is -1 or above.
									a = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
									If MouseData2(i) > -1 Then a = MouseData2(i)
									If a > -1 Then
										' A unit with X of -1 is carried by another unit, so the
										' carrier's position gives the hex to select.
										If game.Data.UnitObj(a).X > -1 Then
											game.SelectX = game.Data.UnitObj(a).X : game.SelectY = game.Data.UnitObj(a).Y
										Else
											game.SelectX = game.Data.UnitObj(game.Data.UnitObj(a).OnBoard).X : game.SelectY = game.Data.UnitObj(game.Data.UnitObj(a).OnBoard).Y
										End If
										' The hex's unit list is rotated right one step at a time.
										' The last entry at index UnitCounter moves to index 0 and
										' the others shift up. The loop ends only when a reaches
										' index 0, so a must be in that hex's UnitList on map 0.
										' Example: a list of 5, 8, a with UnitCounter 2 becomes a,
										' 5, 8 after one pass.
										Do While game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(0) <> a
											tx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter)
											If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
												For b2 = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
													game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(b2) = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(b2 - 1)
												Next
											End If
											game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(0) = tx
										Loop
										' Selection changes only after the stack is reordered, so
										' the target is also the top unit in its hex.
										game.EditObj.UnitSelected = a
										game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
										game.EditObj.TempCoordList = New CoordList

										' This uses the same RuleVar(701) split as the unit-index
										' band.
										If game.Data.RuleVar(701) > 0 Then
											win = CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
											If IsNothing(win) = False Then
												HandleMouseClick = win.UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.Data.UnitObj(game.EditObj.UnitSelected).Map, True)
												game.EditObj.TempCoordList = New CoordList
												HandleMouseClick.AddCommand(4, 12)
												HandleMouseClick.AddCommand(4, 67)
												HandleMouseClick.AddCommand(4, 68)
												HandleMouseClick.AddCommand(4, 9)
												dostuff()
												HandleMouseClick.SetFlag(True)
												Exit Function
											End If
										Else
											HandleMouseClick.AddCommand(4, 12)
											HandleMouseClick.AddCommand(4, 67)
											HandleMouseClick.AddCommand(4, 68)
											HandleMouseClick.AddCommand(4, 9)
											dostuff()
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
										' This is reached only when RuleVar(701) is on but no map
										' window is open.
										HandleMouseClick.SetFlag(True)
										Exit Function
									End If
								End If
							Case 2
								' The loop finds the selected unit and changes it only in round 0
								' or when its regime is the side to move. The defend percentage
								' cycles 0, 25, 50, 75, then back to 0. Any other value also
								' resets to 0.
								For a = 0 To game.Data.UnitCounter
									If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
										If game.Data.UnitObj(a).SODefendPercent = 0 Then
											game.Data.UnitObj(a).SODefendPercent = 25
										ElseIf game.Data.UnitObj(a).SODefendPercent = 25 Then
											game.Data.UnitObj(a).SODefendPercent = 50
										ElseIf game.Data.UnitObj(a).SODefendPercent = 50 Then
											game.Data.UnitObj(a).SODefendPercent = 75
										Else
											game.Data.UnitObj(a).SODefendPercent = 0
										End If
									End If
								Next
								' Every unit in the selected unit's HQ chain is given the selected
								' unit's defend value. This happens even if the first loop changed
								' nothing.
								For a = 0 To game.Data.UnitCounter
									If game.HandyFunctionsObj.IsUnitInHQChain(a, game.EditObj.UnitSelected) = True Then
										game.Data.UnitObj(a).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
									End If
								Next

								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 3
								' HQ units cycle supply request 50, 75, 100, then 50 without any
								' turn check. Other units change only under the round/turn guard.
								' Values outside the cycle reset to 50.
								If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
									If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
									ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
									Else
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
									End If
								Else
									For a = 0 To game.Data.UnitCounter
										If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
											If game.Data.UnitObj(a).SOSupReqPercent = 50 Then
												game.Data.UnitObj(a).SOSupReqPercent = 75
											ElseIf game.Data.UnitObj(a).SOSupReqPercent = 75 Then
												game.Data.UnitObj(a).SOSupReqPercent = 100
											Else
												game.Data.UnitObj(a).SOSupReqPercent = 50
											End If
										End If
									Next
								End If
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 4

								' This applies only to units with an air subformation, in round 0
								' or on the owner's turn. The value runs downward: 75, 50, 25,
								' then 100, then 75 again, and any other value becomes 75. If
								' either check fails there is no exit, and scanning goes on.
								If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
									If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then
										If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25 Then
											game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100
										ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50 Then
											game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25
										ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75 Then
											game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50
										Else
											game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75
										End If

										dostuff()
										HandleMouseClick.SetFlag(True)
										Exit Function

									End If
								End If


							Case 7
								' Intercept fire steps up by 20 from 0 to 100, then wraps to 0. A
								' value off the 20-step grid also resets to 0.
								If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
									If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
									ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
									ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
									ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
									ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
									Else
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
									End If
									dostuff()
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If
							Case 6
								' Replacement percentage runs 100, 999, 75, 50, 25, 0, then back
								' to 100. Any value outside these six becomes 75.
								If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
									For a = 0 To game.Data.UnitCounter
										If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
											If game.Data.UnitObj(a).SOReplacementPercent = 0 Then
												game.Data.UnitObj(a).SOReplacementPercent = 100
											ElseIf game.Data.UnitObj(a).SOReplacementPercent = 25 Then
												game.Data.UnitObj(a).SOReplacementPercent = 0
											ElseIf game.Data.UnitObj(a).SOReplacementPercent = 50 Then
												game.Data.UnitObj(a).SOReplacementPercent = 25
											ElseIf game.Data.UnitObj(a).SOReplacementPercent = 75 Then
												game.Data.UnitObj(a).SOReplacementPercent = 50
											ElseIf game.Data.UnitObj(a).SOReplacementPercent = 100 Then
												game.Data.UnitObj(a).SOReplacementPercent = 999
											Else
												game.Data.UnitObj(a).SOReplacementPercent = 75
											End If

											' When RuleVar(977) is above 0, the value 0 is
											' skipped, so 25 goes straight to 100.
											If game.Data.RuleVar(977) > 0 Then
												If game.Data.UnitObj(a).SOReplacementPercent = 0 Then game.Data.UnitObj(a).SOReplacementPercent = 100
											End If
										End If
									Next
									dostuff()
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If
							Case 5
								' Only an HQ's colour can be edited. The dialog starts from the
								' unit's current RGB with full alpha, and the colour is written
								' back only when the user confirms with OK. Non-HQ units drop
								' through to the next region.
								If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
									Dim cdlg As New ColorDialog
									cdlg.Color = Color.FromArgb(255, game.Data.UnitObj(game.EditObj.UnitSelected).Red, game.Data.UnitObj(game.EditObj.UnitSelected).Green, game.Data.UnitObj(game.EditObj.UnitSelected).Blue)
									If cdlg.ShowDialog() = DialogResult.OK Then
										game.Data.UnitObj(game.EditObj.UnitSelected).Blue = cdlg.Color.B
										game.Data.UnitObj(game.EditObj.UnitSelected).Green = cdlg.Color.G
										game.Data.UnitObj(game.EditObj.UnitSelected).Red = cdlg.Color.R
									End If
									dostuff()
									HandleMouseClick.AddCommand(4, 12)
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If

							' Codes 101 to 104 select SetSubViewMode 0 to 3 in order.
							Case 101
								'a tab is pressed
								game.EditObj.SetSubViewMode = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 102
								'a tab is pressed
								game.EditObj.SetSubViewMode = 1
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 103
								'a tab is pressed
								game.EditObj.SetSubViewMode = 2
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 104
								'a tab is pressed
								game.EditObj.SetSubViewMode = 3
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 201
								' Codes 201 to 205 set supplyBaseMode to the code minus 200 for
								' the location in the selected hex on map 0. Modes 1 and 2 restore
								' StructuralPts to the turn-start value, and modes 3 to 5 zero
								' them. The loop variable i is overwritten, which is harmless only
								' because the method returns right after.
								i = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
								b2 = game.Data.LocObj(i).Type
								game.Data.LocObj(i).supplyBaseMode = 1
								game.Data.LocObj(i).StructuralPts = game.Data.LocObj(i).startTurnStructuralPts
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 202
								i = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
								b2 = game.Data.LocObj(i).Type
								game.Data.LocObj(i).supplyBaseMode = 2
								game.Data.LocObj(i).StructuralPts = game.Data.LocObj(i).startTurnStructuralPts
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 203
								i = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
								tx = game.Data.LocObj(i).Type
								game.Data.LocObj(i).supplyBaseMode = 3
								game.Data.LocObj(i).StructuralPts = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 204
								i = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
								a = game.Data.LocObj(i).Type
								game.Data.LocObj(i).supplyBaseMode = 4
								game.Data.LocObj(i).StructuralPts = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case 205
								i = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
								b2 = game.Data.LocObj(i).Type
								game.Data.LocObj(i).supplyBaseMode = 5
								game.Data.LocObj(i).StructuralPts = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
						End Select
					End If
				End If
			End If
		Next
		' The second phase hit-tests registered sub-parts with the same strict bounds. Because
		' every matched branch returns, the first hit sub-part in index order decides the outcome.
		If SubPartCounter > -1 Then
			For i = 0 To SubPartCounter
				If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
					If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
						' The five arrays SOmode, SOretr, SOsup, SOintercept and SOrepl each hold
						' one sub-part ID per option position. The matching position i2 selects
						' the value written. A match whose guard fails lets the loop try the next
						' i2.
						For i2 = 0 To 9
							If SOmode(i2) = SubPartID(i) Then
								' Position 1 of SOmode switches to combat move when moveMode is
								' not 0. The first time, tracked by dc4_temp_warning1done, a
								' Yes/No popup 10 asks for confirmation. On later clicks no popup
								' appears: AnswerChosen is set to 1 and PopUpRefresh is called
								' directly, as if Yes had been picked. goToCombatMove and
								' goToMarchMove tell PopUpRefresh which direction to apply.
								If i2 = 1 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode <> 0 Then
									If game.EditObj.dc4_temp_warning1done = False Then
										game.EditObj.dc4_temp_warning1done = True
										tstr = "GO TO COMBAT MOVE MODE" + vbCrLf
										tstr = tstr + "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
										game.EditObj.PopupValue = 10
										game.EditObj.QuestionText = tstr
										game.EditObj.AnswerCount = 2
										game.EditObj.AnswerText(1) = "Yes"
										game.EditObj.AnswerTextMouseOver(1) = ""
										game.EditObj.AnswerText(2) = "No"
										game.EditObj.AnswerTextMouseOver(2) = ""
										game.EditObj.warningshown = True
										goToCombatMove = True
										goToMarchMove = False

										HandleMouseClick.AddCommand(5, 10)
										game.EditObj.MyDelegate = AddressOf PopUpRefresh

										HandleMouseClick.SetFlag(True)
										Exit Function
									Else
										game.EditObj.AnswerChosen = 1
										goToCombatMove = True
										goToMarchMove = False
										PopUpRefresh()
										HandleMouseClick.SetFlag(True)
										Exit Function
									End If

								End If
								' Position 2 switches to march move when moveMode is not 1, and
								' only if the unit's lowest AP is at least 25. With 24 AP, nothing
								' is asked and the code falls through to the plain refresh below.
								If i2 = 2 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode <> 1 Then
									If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
										If game.EditObj.dc4_temp_warning2done = False Then
											game.EditObj.dc4_temp_warning2done = True
											tstr = "GO TO MARCH MOVE MODE" + vbCrLf
											tstr = tstr + "Switching to March Move Mode costs 25AP. Are you sure?"
											game.EditObj.PopupValue = 10
											game.EditObj.QuestionText = tstr
											game.EditObj.AnswerCount = 2
											game.EditObj.AnswerText(1) = "Yes"
											game.EditObj.AnswerTextMouseOver(1) = ""
											game.EditObj.AnswerText(2) = "No"
											game.EditObj.AnswerTextMouseOver(2) = ""
											game.EditObj.warningshown = True
											goToCombatMove = False
											goToMarchMove = True

											HandleMouseClick.AddCommand(5, 10)
											game.EditObj.MyDelegate = AddressOf PopUpRefresh

											HandleMouseClick.SetFlag(True)
											Exit Function
										Else
											game.EditObj.AnswerChosen = 1
											goToCombatMove = False
											goToMarchMove = True
											PopUpRefresh()
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If

									End If
								End If

								' This is reached for other SOmode positions, or when the mode
								' already matches, or when AP is short.
								HandleMouseClick.AddCommand(4, 12)
								HandleMouseClick.AddCommand(4, 9)

								game.EditObj.udsReturnFromPopup = True

								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function

							ElseIf SOretr(i2) = SubPartID(i) Then
								' SOretr positions map to defend percentages: 1 gives 0, 2 gives
								' 25, 3 gives 50 and 4 gives 75. Any other position leaves the
								' value unchanged but still copies it down the HQ chain.
								For a = 0 To game.Data.UnitCounter
									If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
										If i2 = 2 Then
											game.Data.UnitObj(a).SODefendPercent = 25
										ElseIf i2 = 3 Then
											game.Data.UnitObj(a).SODefendPercent = 50
										ElseIf i2 = 4 Then
											game.Data.UnitObj(a).SODefendPercent = 75
										ElseIf i2 = 1 Then
											game.Data.UnitObj(a).SODefendPercent = 0
										End If
									End If
								Next
								For a = 0 To game.Data.UnitCounter
									If game.HandyFunctionsObj.IsUnitInHQChain(a, game.EditObj.UnitSelected) = True Then
										game.Data.UnitObj(a).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
									End If
								Next


								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function

							ElseIf SOsup(i2) = SubPartID(i) Then
								' SOsup position 1 gives 100, position 2 gives 75, and any other
								' position gives 50. As in Case 3, HQ units skip the round/turn
								' check.
								If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
									If i2 = 2 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
									ElseIf i2 = 1 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
									Else
										game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
									End If
								Else
									For a = 0 To game.Data.UnitCounter
										If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
											If i2 = 2 Then
												game.Data.UnitObj(a).SOSupReqPercent = 75
											ElseIf i2 = 1 Then
												game.Data.UnitObj(a).SOSupReqPercent = 100
											Else
												game.Data.UnitObj(a).SOSupReqPercent = 50
											End If
										End If
									Next
								End If
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							ElseIf SOintercept(i2) = SubPartID(i) Then
								' SOintercept positions 2 to 6 give 80, 60, 40, 20 and 0. Every
								' other position, including 1, gives 100.
								If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
									If i2 = 2 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
									ElseIf i2 = 3 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
									ElseIf i2 = 4 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
									ElseIf i2 = 5 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
									ElseIf i2 = 6 Then
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
									Else
										game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
									End If
									dostuff()
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If
							ElseIf SOrepl(i2) = SubPartID(i) Then
								' SOrepl positions map as follows: 1 gives 999, 2 gives 100, 4
								' gives 50, 5 gives 25 and 6 gives 0. The rest, including 3, give
								' 75. Unlike Case 6, RuleVar(977) is not consulted here, so 0 can
								' be set.
								If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
									For a = 0 To game.Data.UnitCounter
										If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
											If i2 = 2 Then
												game.Data.UnitObj(a).SOReplacementPercent = 100
											ElseIf i2 = 6 Then
												game.Data.UnitObj(a).SOReplacementPercent = 0
											ElseIf i2 = 5 Then
												game.Data.UnitObj(a).SOReplacementPercent = 25
											ElseIf i2 = 4 Then
												game.Data.UnitObj(a).SOReplacementPercent = 50
											ElseIf i2 = 1 Then
												game.Data.UnitObj(a).SOReplacementPercent = 999
											Else
												game.Data.UnitObj(a).SOReplacementPercent = 75
											End If

										End If
									Next
									dostuff()
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If

							End If

						Next i2
						' This runs when no option array matched this sub-part. It dispatches on
						' the fixed sub-part IDs, and Case Else ends the method without setting
						' the flag.
						Select Case SubPartID(i)
							Case stand1
								' This acts only on the owner's turn, with no round-0 exception.
								' When moveMode is 1 it proposes combat move. An HQ gets a third
								' answer that also covers its subordinates. A unit whose
								' historical unit has more than one sub-unit gets an "All Parts"
								' answer. Both of these always show the popup. A single unit is
								' asked only the first time and afterwards switches immediately.
								If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
									Exit Function
								End If
								If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
									tstr = "GO TO COMBAT MOVE MODE" + vbCrLf
									tstr = tstr + "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
									game.EditObj.PopupValue = 10
									game.EditObj.QuestionText = tstr
									If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
										game.EditObj.AnswerCount = 3
										game.EditObj.AnswerText(1) = "Yes"
										game.EditObj.AnswerTextMouseOver(1) = ""
										game.EditObj.AnswerText(2) = "No"
										game.EditObj.AnswerTextMouseOver(2) = ""
										game.EditObj.AnswerText(3) = "Also subordinates"
										game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates."
										game.EditObj.warningshown = True
									ElseIf game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
										game.EditObj.AnswerCount = 3
										game.EditObj.AnswerText(1) = "Yes"
										game.EditObj.AnswerTextMouseOver(1) = ""
										game.EditObj.AnswerText(2) = "No"
										game.EditObj.AnswerTextMouseOver(2) = ""
										game.EditObj.AnswerText(3) = "All Parts"
										game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit."
										game.EditObj.warningshown = True
									Else
										If game.EditObj.dc4_temp_warning1done = False Then
											game.EditObj.dc4_temp_warning1done = True
											game.EditObj.AnswerCount = 2
											game.EditObj.AnswerText(1) = "Yes"
											game.EditObj.AnswerTextMouseOver(1) = ""
											game.EditObj.AnswerText(2) = "No"
											game.EditObj.AnswerTextMouseOver(2) = ""
											game.EditObj.warningshown = True
										Else
											game.EditObj.AnswerChosen = 1
											goToCombatMove = True
											goToMarchMove = False
											PopUpRefresh()
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
									End If
									goToCombatMove = True
									goToMarchMove = False
									HandleMouseClick.AddCommand(5, 10)
									game.EditObj.MyDelegate = AddressOf PopUpRefresh
									HandleMouseClick.SetFlag(True)
									Exit Function
								Else
									' The march proposal mirrors the combat proposal but needs
									' moveMode 0 and at least 25 AP. Any other moveMode, or too
									' little AP, skips to the plain refresh below.
									If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 AndAlso game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
										tstr = "GO TO MARCH MOVE MODE" + vbCrLf
										tstr = tstr + "Switching to March Move Mode costs 25AP. Are you sure?"
										game.EditObj.PopupValue = 10
										game.EditObj.QuestionText = tstr
										If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
											game.EditObj.AnswerCount = 3
											game.EditObj.AnswerText(1) = "Yes"
											game.EditObj.AnswerTextMouseOver(1) = ""
											game.EditObj.AnswerText(2) = "No"
											game.EditObj.AnswerTextMouseOver(2) = ""
											game.EditObj.AnswerText(3) = "Also subordinates"
											game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates. If they have the AP."
											game.EditObj.warningshown = True
										ElseIf game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
											game.EditObj.AnswerCount = 3
											game.EditObj.AnswerText(1) = "Yes"
											game.EditObj.AnswerTextMouseOver(1) = ""
											game.EditObj.AnswerText(2) = "No"
											game.EditObj.AnswerTextMouseOver(2) = ""
											game.EditObj.AnswerText(3) = "All Parts"
											game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit. If they have the AP."
											game.EditObj.warningshown = True
										Else
											If game.EditObj.dc4_temp_warning2done = False Then
												game.EditObj.dc4_temp_warning2done = True
												game.EditObj.AnswerCount = 2
												game.EditObj.AnswerText(1) = "Yes"
												game.EditObj.AnswerTextMouseOver(1) = ""
												game.EditObj.AnswerText(2) = "No"
												game.EditObj.AnswerTextMouseOver(2) = ""
												game.EditObj.warningshown = True
											Else
												game.EditObj.AnswerChosen = 1
												goToCombatMove = False
												goToMarchMove = True
												PopUpRefresh()
												HandleMouseClick.SetFlag(True)
												Exit Function
											End If
										End If
										goToCombatMove = False
										goToMarchMove = True
										HandleMouseClick.AddCommand(5, 10)
										game.EditObj.MyDelegate = AddressOf PopUpRefresh
										HandleMouseClick.SetFlag(True)
										Exit Function
									End If
								End If
								game.EditObj.udsReturnFromPopup = True
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case stand2
								If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
									Exit Function
								End If
								' This is a coarser three-step intercept cycle using thresholds:
								' 100 or more gives 66, 66 to 99 gives 33, 33 to 65 gives 0, and 0
								' to 32 gives 100. For example, 80 set through SOintercept becomes
								' 33. Negative values are left unchanged.
								If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
									game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
								ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
									game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
								ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
									game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
								ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
									game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
								End If

								game.EditObj.udsReturnFromPopup = True
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case stand3
								If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
									Exit Function
								End If

								' This uses the same defend cycle as Case 2 but does not copy the
								' value to the HQ chain.
								For a = 0 To game.Data.UnitCounter
									If a = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(a).Regime = game.Data.Turn) Then
										If game.Data.UnitObj(a).SODefendPercent = 0 Then
											game.Data.UnitObj(a).SODefendPercent = 25
										ElseIf game.Data.UnitObj(a).SODefendPercent = 25 Then
											game.Data.UnitObj(a).SODefendPercent = 50
										ElseIf game.Data.UnitObj(a).SODefendPercent = 50 Then
											game.Data.UnitObj(a).SODefendPercent = 75
										Else
											game.Data.UnitObj(a).SODefendPercent = 0
										End If
									End If

								Next

								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case leftTab1
								' The left tabs select SetViewModeExtraNr 0, 101 and 102.
								game.EditObj.SetViewModeExtraNr = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case leftTab2
								game.EditObj.SetViewModeExtraNr = 101
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case leftTab3
								game.EditObj.SetViewModeExtraNr = 102
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case sfid1
								' sfid1 flips the subformation list mode. sfid3 and sfid2 below
								' move pageNr up and down by one.
								game.EditObj.SubformationListMode = Not (game.EditObj.SubformationListMode)
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case sfid3
								pageNr += 1
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case sfid2
								pageNr -= 1
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab1
								' Clicking midTab1 while view mode 0 is already shown toggles the
								' subformation list mode. From any other view it only switches to
								' view 0.
								If game.EditObj.SetViewMode = 0 Then
									game.EditObj.SubformationListMode = Not (game.EditObj.SubformationListMode)
								End If
								game.EditObj.SetViewMode = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab2
								game.EditObj.SetViewMode = 1
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab3
								game.EditObj.SetViewMode = 2
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab4
								game.EditObj.SetViewMode = 3
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab5
								' midTab5 and midTab6 set the separate SetViewMode4 to 0 and 1.
								game.EditObj.SetViewMode4 = 0
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case midTab6
								game.EditObj.SetViewMode4 = 1
								dostuff()
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case extraTabId
								'01-12-2020 uds
								If game.Data.RuleVar(440) = 1 Then
									' This applies only when RuleVar(440) is 1; otherwise the
									' method ends unflagged. The sub-part's Click receives
									' coordinates relative to the part and returns an event
									' number, and only values above 0 run an event.
									a = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
									If a > 0 Then
										' UDSpopupText is cleared before the event, so the length
										' check further down sees only text that the event wrote.
										game.EditObj.UDSpopupText = ""
										formref.Cursor = Cursors.WaitCursor
										' i2 and tx are reused to save AreaX and AreaY. The event
										' runs with the area set to the selected hex, and the old
										' values are restored right after. The wait cursor covers
										' only the event call.
										i2 = game.EditObj.AreaX : tx = game.EditObj.AreaY
										game.EditObj.AreaX = game.SelectX
										game.EditObj.AreaY = game.SelectY
										game.EventRelatedObj.DoCheckSpecificEvent(a, 0, 0, 0, 0, 0, 0, 0, 0, False)
										game.EditObj.AreaX = i2
										game.EditObj.AreaY = tx
										formref.Cursor = Cursors.Default
										' The POPUP key decides the follow-up. Val turns a
										' non-numeric value into 0. The interface cues below are
										' honoured only when this value is below 1, and each cue
										' resets interfaceCue to 0.
										b2 = Val(game.EventRelatedObj.CheckUDSKey("POPUP", "", 0, 0))
										If game.EditObj.interfaceCue = 2 And b2 < 1 Then
											game.EditObj.interfaceCue = 0
											' Cue 2 adds the refresh commands. When SetViewMode4
											' is above 100, (4,114) and (4,116) are added as well.
											If game.EditObj.SetViewMode4 > 100 Then
												HandleMouseClick.AddCommand(4, 12)
												HandleMouseClick.AddCommand(4, 114)
												HandleMouseClick.AddCommand(4, 116)
												HandleMouseClick.AddCommand(4, 9)
												HandleMouseClick.SetFlag(True)
												Exit Function
											End If
											HandleMouseClick.AddCommand(4, 12)
											HandleMouseClick.AddCommand(4, 9)
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
										If game.EditObj.interfaceCue = 3 And b2 < 1 Then
											game.EditObj.interfaceCue = 0
											RemoveSubPart(extraTabId)
											' Cue 3 rebuilds the bottom UDS part. intx centres a
											' 1024-wide area, so with w of 1280, intx is 128 and
											' the part starts at x 0. VB's / returns a Double that
											' is rounded when stored in the Integer.
											intx = (w - 1024) / 2
											extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, intx - 128, 7, True, False, False, False, False, False), intx - 128, 7, 1280, 210, 1)
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
										If game.EditObj.interfaceCue = 4 And b2 < 1 Then
											game.EditObj.interfaceCue = 0
											' Cue 4 also centres the view on the selected hex
											' before rebuilding, then adds the unit-change command
											' set.
											game.HandyFunctionsObj.CenterOnXY(game.SelectX, game.SelectY, True, -1, -1)
											RemoveSubPart(extraTabId)
											intx = (w - 1024) / 2
											extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, intx - 128, 7, True, False, False, False, False, False), intx - 128, 7, 1280, 210, 1)
											HandleMouseClick.SetFlag(True)
											HandleMouseClick.AddCommand(4, 12)
											HandleMouseClick.AddCommand(4, 67)
											HandleMouseClick.AddCommand(4, 68)
											HandleMouseClick.AddCommand(4, 9)
											Exit Function
										End If
										' A POPUP value of 2 opens popup 1 asking where a road
										' should go, with no card slot or hand card attached.
										If b2 = 2 Then
											game.EditObj.QuestionText = "Road to where?"
											game.EditObj.DoCardSlot = -1
											game.EditObj.HandCard = -1
											game.EditObj.PopupValue = 1
											HandleMouseClick.AddCommand(5, 14)
											game.EditObj.MyDelegate = AddressOf PopUpRefresh
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
										' Popup 21 opens only when the event left more than one
										' character of popup text. A single character is ignored.
										If game.EditObj.UDSpopupText.Length > 1 Then
											game.EditObj.PopupValue = 21
											HandleMouseClick.AddCommand(5, 14)
											game.EditObj.MyDelegate = AddressOf PopUpRefresh
											HandleMouseClick.SetFlag(True)
											Exit Function
										End If
										game.EditObj.interfaceCue = 0

									End If
									' The part is flagged whenever the rule is on, even if Click
									' returned 0 and no event ran.
									SubPartFlag(i) = True
									HandleMouseClick.SetFlag(True)
									Exit Function
								End If
								Exit Function
							Case rlistid
								' rlistid, rlist4id and rlist5id share this logic. -1 means no row
								' was hit, and 99999 is turned into -1 to clear detailnr. The
								' detail changes only while the troop tab is being viewed. The
								' click is reported as handled in every case.
								b2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
								If b2 > -1 Then
									If b2 = 99999 Then b2 = -1
									If viewingtrooptab = True Then
										detailnr = b2
										DoRefresh()
									End If
								End If
								HandleMouseClick.SetFlag(True)

								Exit Function
							Case rlist4id
								b2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
								If b2 > -1 Then
									If b2 = 99999 Then b2 = -1
									If viewingtrooptab = True Then
										detailnr = b2
										DoRefresh()
									End If
								End If
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case rlist5id
								b2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
								If b2 > -1 Then
									If b2 = 99999 Then b2 = -1
									If viewingtrooptab = True Then
										detailnr = b2
										DoRefresh()
									End If
								End If
								HandleMouseClick.SetFlag(True)
								Exit Function
							Case rlist2id
								' On the troop tab, a row hit selects that subformation, stores it
								' in detailnr2 and opens popup 6. The list's TopItem is recorded
								' after every click, which requires this part to be a
								' ListSubPartClass.
								b2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
								If viewingtrooptab = True And b2 > -1 Then
									game.EditObj.SFSelected = b2
									detailnr2 = b2
									TGame.EditObj.PopupValue = 6
									HandleMouseClick.AddCommand(5, 14)
									game.EditObj.MyDelegate = AddressOf PopUpRefresh
									HandleMouseClick.SetFlag(True)
								End If
								detailnr2Top = (CType(SubPartList(i), ListSubPartClass)).TopItem
								HandleMouseClick.SetFlag(True)

								Exit Function
							Case rlist3id
								' This is the same as rlistid but writes detailnr3.
								b2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
								If b2 > -1 Then
									If b2 = 99999 Then b2 = -1
									If viewingtrooptab = True Then
										detailnr3 = b2
										DoRefresh()
									End If
								End If
								HandleMouseClick.SetFlag(True)

								Exit Function
							Case playcardid
								' Play Card reads slot cardsel - 5000 from the selected unit's
								' historical hand. cardsel 5004 plays slot 4.
								b2 = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
								game.EditObj.HandCard = game.Data.HistoricalUnitObj(b2).HandCard(cardsel - 5000)
								a = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
								game.EditObj.PopupValue = 2
								HandleMouseClick.AddCommand(5, 14)
								game.EditObj.MyDelegate = AddressOf PopUpRefresh
								HandleMouseClick.SetFlag(True)
								Exit Function
							' A hit sub-part with no handler ends the method unflagged. Later
							' sub-parts are not checked.
							Case Else
								Exit Function
						End Select

					End If
				End If
			Next i

		End If
		' This is reached only when no region or sub-part handled the click, so the caller sees it
		' as not consumed.
		HandleMouseClick.SetFlag(False)
		Exit Function
	End Function
End Class
