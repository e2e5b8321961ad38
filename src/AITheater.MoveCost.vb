' Fills per-unit grids of movement and attack AP costs over this theater's window, for each unit
' in the front's three lists (units, artUnits, orgUnits). Each grid is copied from the game's
' shared EditObj temp grids right after a MakeMovePrediction3 call, so a prediction and its copy
' must stay paired and in that order. Regular units also get a grid of six per-side attack costs
' and a direct-fire line-of-sight grid; artillery gets attack and move grids; org units get a move
' grid only. A unit that may not act has every cell set to 9999 with no came-from hex. When an
' earlier AITheater is passed whose remembered inputs still match, its grids are reused and only
' units whose first subformation AP changed are rebuilt; the remember_ fields written here let
' this instance serve as that earlier one on a later call.
Partial Public Class AITheater

    Public Sub SetMoveCost(Optional ByVal extraAP As Integer = 0, Optional ByVal front2mode As Boolean = False, Optional ByVal prevAiNoMove As AITheater = Nothing)
        Dim x2 As Integer
        Dim dx, sfno As Integer
        Dim SameAsBefore As Boolean
        Dim dy As Integer
        Dim dx2 As Integer
        Dim dy2 As Integer
        Dim ApCost As Integer
        Dim unr As Integer
        Dim cd As Integer
        Dim enemyInSameArea As Boolean
        Dim unitArtSame As Boolean()
        Dim unitSame As Boolean()
        Dim unitOrgSame As Boolean()
        Dim iu As Integer
        Dim i As Integer
        Dim u As Integer
        Dim x As Integer
        Dim y As Integer
        Dim unitX As Integer
        Dim unitY As Integer
        Dim neighbour As Coordinate
        Dim cDirectRange As Integer
        '!---SET MOVECOSTS----------------

        'MAKE UPDATES IN RESPECT TO COUNTER VARIABLES
        If front.units.counter > -1 Then
            ' Stored unr values are refreshed from AIid before any use. Walking from the top index
            ' down means any entries that removeAiId may shift are ones already refreshed.
            For iu = front.units.counter To 0 Step -1
                front.units.unr(iu) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(iu))
                unr = front.units.unr(iu)
                If unr >= 0 Then
                    If ai.game.Data.UnitObj(unr).Regime <> ai.game.Data.Turn Then sfno = sfno
                Else
                    ' An entry whose AIid no longer resolves (-1) is dropped, so later loops over
                    ' units can index UnitObj without a -1 check.
                    front.units.removeAiId(front.units.AIid(iu))
                End If
            Next
        End If
        If front.artUnits.counter > -1 Then
            For iu = front.artUnits.counter To 0 Step -1
                front.artUnits.unr(iu) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(iu))
                unr = front.artUnits.unr(iu)
                If unr >= 0 Then
                Else
                    ' Same refresh and cleanup for artillery entries.
                    front.artUnits.removeAiId(front.artUnits.AIid(iu))
                End If
            Next
        End If
        If front.orgUnits.counter > -1 Then
            For iu = front.orgUnits.counter To 0 Step -1
                ' orgUnits entries are refreshed but never removed, so unr can stay -1 here; every
                ' later orgUnits loop checks for that before indexing UnitObj.
                front.orgUnits.unr(iu) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(iu))
            Next
        End If

        ' The three "same" flag arrays start all False, meaning every unit is rebuilt unless the
        ' reuse check below marks it. The +10 margin still gives a valid array when a counter is
        ' -1.
        SameAsBefore = False
        ReDim unitSame(front.units.counter + 10)
        ReDim unitArtSame(front.artUnits.counter + 10)
        ReDim unitOrgSame(front.orgUnits.counter + 10)

        'Check if same as last time SetMoveCost was invoked
        If Not IsNothing(prevAiNoMove) Then
            ' Reuse needs extraAP, front2mode, the game's total UnitCounter, all three list
            ' counters and this theater's Width/Height to match what prevAiNoMove stored. Any
            ' difference leaves SameAsBefore False, and every grid is rebuilt into fresh arrays.
            If prevAiNoMove.remember_extraAp = extraAP And prevAiNoMove.remember_front2mode = front2mode And prevAiNoMove.remember_totalUnitCounter = DrawMod.TGame.Data.UnitCounter Then
                If prevAiNoMove.remember_unitCounter = front.units.counter And prevAiNoMove.remember_unitArtCounter = front.artUnits.counter And prevAiNoMove.remember_unitOrgCounter = front.orgUnits.counter Then
                    If prevAiNoMove.Width = Width And prevAiNoMove.Height = Height Then
                        SameAsBefore = True
                        'Called is called upon again for the same AI, and there was no move, or attacks where fought since last, leaving things intact
                        'Ie every unit was setmoved to the same place as last time.
                        MoveTempLos = prevAiNoMove.MoveTempLos
                        ' Arrays are reference types, so these assignments, and the MoveTempLos
                        ' one above, make this instance share the very same arrays with
                        ' prevAiNoMove. Entries rebuilt further down for changed units are stored
                        ' into those shared arrays.
                        directInterceptFire = prevAiNoMove.directInterceptFire
                        MoveCostMove = prevAiNoMove.MoveCostMove
                        MoveFromMove = prevAiNoMove.MoveFromMove
                        MoveCostAttack = prevAiNoMove.MoveCostAttack
                        MoveFromAttack = prevAiNoMove.MoveFromAttack
                        MoveCostArtMove = prevAiNoMove.MoveCostArtMove
                        MoveFromArtMove = prevAiNoMove.MoveFromArtMove
                        MoveCostArtAttack = prevAiNoMove.MoveCostArtAttack
                        MoveFromArtAttack = prevAiNoMove.MoveFromArtAttack
                        MoveCostOrgMove = prevAiNoMove.MoveCostOrgMove
                        MoveFromOrgMove = prevAiNoMove.MoveFromOrgMove
                        'Now check which units are not the same as prev time s.m. where called, since a unit there might have moved
                        For iu = 0 To front.units.counter
                            ' A unit counts as unchanged only when the AP of its first
                            ' subformation (SFList(0)) equals the value remembered last call.
                            ' Example: remembered 40, now 25 after a move, so the flag stays False
                            ' and the unit is rebuilt. A unit with no subformations is also
                            ' rebuilt.
                            If DrawMod.TGame.Data.UnitObj(front.units.unr(iu)).SFCount > -1 Then
                                sfno = DrawMod.TGame.Data.UnitObj(front.units.unr(iu)).SFList(0)
                                If sfno > -1 Then
                                    If DrawMod.TGame.Data.SFObj(sfno).Ap = prevAiNoMove.remember_unit_FirstSFAp(iu) Then
                                        unitSame(iu) = True
                                    Else
                                        sfno = sfno
                                    End If
                                End If
                            End If
                        Next
                        For iu = 0 To front.artUnits.counter
                            If DrawMod.TGame.Data.UnitObj(front.artUnits.unr(iu)).SFCount > -1 Then
                                sfno = DrawMod.TGame.Data.UnitObj(front.artUnits.unr(iu)).SFList(0)
                                If sfno > -1 Then
                                    If DrawMod.TGame.Data.SFObj(sfno).Ap = prevAiNoMove.remember_unitArt_FirstSFAp(iu) Then
                                        unitArtSame(iu) = True
                                    Else
                                        sfno = sfno
                                    End If
                                End If
                            End If
                        Next
                        For iu = 0 To front.orgUnits.counter
                            ' Org entries can still be -1 here, hence the extra guard before
                            ' UnitObj is indexed.
                            If front.orgUnits.unr(iu) > -1 AndAlso DrawMod.TGame.Data.UnitObj(front.orgUnits.unr(iu)).SFCount > -1 Then
                                sfno = DrawMod.TGame.Data.UnitObj(front.orgUnits.unr(iu)).SFList(0)
                                If sfno > -1 Then
                                    If DrawMod.TGame.Data.SFObj(sfno).Ap = prevAiNoMove.remember_unitOrg_FirstSFAp(iu) Then
                                        unitOrgSame(iu) = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If

        ' Without reuse, fresh arrays are allocated, with attack arrays having a second index 0..5
        ' per hex side. A list whose counter is -1 gets no new array and the field keeps what it
        ' held.
        If Not SameAsBefore Then
            If front.units.counter > -1 Then
                ReDim MoveTempLos(front.units.counter)
                ReDim directInterceptFire(front.units.counter)

                ReDim MoveCostMove(front.units.counter) '(x.y)
                ReDim MoveFromMove(front.units.counter) '(x.y)
                ReDim MoveCostAttack(front.units.counter, 5) '(x.y,attackhex)
                ReDim MoveFromAttack(front.units.counter, 5) '(x.y,attackhex)
            End If
            If front.artUnits.counter > -1 Then
                ReDim MoveCostArtMove(front.artUnits.counter) '(x.y)
                ReDim MoveFromArtMove(front.artUnits.counter) '(x.y)
                ReDim MoveCostArtAttack(front.artUnits.counter, 5) '(x.y,attackhex)
                ReDim MoveFromArtAttack(front.artUnits.counter, 5) '(x.y,attackhex)
            End If
            If front.orgUnits.counter > -1 Then
                ReDim MoveCostOrgMove(front.orgUnits.counter) '(x.y)
                ReDim MoveFromOrgMove(front.orgUnits.counter) '(x.y)
            End If
        End If
        ' Remembering the inputs now, before any grid is built, lets a later call pass this
        ' instance as prevAiNoMove and compare against these values.
        remember_extraAp = extraAP
        remember_front2mode = front2mode
        remember_unitCounter = front.units.counter
        remember_unitArtCounter = front.artUnits.counter
        remember_unitOrgCounter = front.orgUnits.counter
        remember_totalUnitCounter = DrawMod.TGame.Data.UnitCounter
        If front.units.counter > -1 Then
            ' Each array has one spare slot. An empty list still gets a fresh 2-slot array, so no
            ' value from an older, longer list is kept.
            ReDim remember_unit_FirstSFAp(front.units.counter + 1)
        Else
            ReDim remember_unit_FirstSFAp(1)
        End If
        For iu = 0 To front.units.counter
            ' Stores the first subformation AP per list position. A unit without subformations
            ' keeps the 0 that the fresh ReDim leaves.
            If DrawMod.TGame.Data.UnitObj(front.units.unr(iu)).SFCount > -1 Then
                sfno = DrawMod.TGame.Data.UnitObj(front.units.unr(iu)).SFList(0)
                If sfno > -1 Then
                    remember_unit_FirstSFAp(iu) = DrawMod.TGame.Data.SFObj(sfno).Ap
                End If
            End If
        Next

        If front.artUnits.counter > -1 Then
            ReDim remember_unitArt_FirstSFAp(front.artUnits.counter + 1)
        Else
            ReDim remember_unitArt_FirstSFAp(1)
        End If
        For iu = 0 To front.artUnits.counter
            If DrawMod.TGame.Data.UnitObj(front.artUnits.unr(iu)).SFCount > -1 Then
                sfno = DrawMod.TGame.Data.UnitObj(front.artUnits.unr(iu)).SFList(0)
                If sfno > -1 Then
                    remember_unitArt_FirstSFAp(iu) = DrawMod.TGame.Data.SFObj(sfno).Ap
                End If
            End If
        Next

        If front.orgUnits.counter > -1 Then
            ReDim remember_unitOrg_FirstSFAp(front.orgUnits.counter + 1)
        Else
            ReDim remember_unitOrg_FirstSFAp(1)
        End If
        For iu = 0 To front.orgUnits.counter
            ' Same guard as above, because org entries may still hold -1.
            If front.orgUnits.unr(iu) > -1 AndAlso DrawMod.TGame.Data.UnitObj(front.orgUnits.unr(iu)).SFCount > -1 Then
                sfno = DrawMod.TGame.Data.UnitObj(front.orgUnits.unr(iu)).SFList(0)
                If sfno > -1 Then
                    remember_unitOrg_FirstSFAp(iu) = DrawMod.TGame.Data.SFObj(sfno).Ap
                End If
            End If
        Next

        ' When game rule variable 484 is positive, CheckMoveModes runs for every own-regime unit
        ' in units and artUnits before any prediction is made below.
        If ai.game.Data.RuleVar(484) > 0 Then
            For iu = 0 To front.units.counter
                unr = front.units.unr(iu)
                ' The stored unr is replaced by a fresh AIid lookup, and a -1 result is skipped.
                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(iu))
                If unr > -1 Then
                    If ai.game.Data.UnitObj(unr).Regime = ai.game.Data.Turn Then
                        CheckMoveModes(ai.game.Data.UnitObj(unr).AIid, True, True)
                    End If
                End If
            Next
            For iu = 0 To front.artUnits.counter
                unr = front.artUnits.unr(iu)
                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(iu))
                If unr > -1 Then
                    If ai.game.Data.UnitObj(unr).Regime = ai.game.Data.Turn Then
                        CheckMoveModes(ai.game.Data.UnitObj(unr).AIid, True, True)
                    End If
                End If
            Next
        End If

        '=================================================================== UNITS
        For iu = 0 To front.units.counter
            ' Only units not marked unchanged are rebuilt. Their grids are replaced by new
            ' matrices sized to this theater's window, so no cell from an earlier call survives.
            If unitSame(iu) = False Then
                MoveTempLos(iu) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveCostMove(iu) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveFromMove(iu) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                For i = 0 To 5
                    MoveCostAttack(iu, i) = New AIMatrix(ai, Width, Height, Top, Left)
                    MoveFromAttack(iu, i) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                Next
                ' cd is the unit index re-resolved from AIid, and all LOS and cost work for this
                ' entry uses it.
                cd = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(iu))
                directInterceptFire(iu) = 0
                ' The LOS grid is built only for a unit with a positive direct range. With range
                ' 0, MoveTempLos stays as newly constructed and directInterceptFire stays 0.
                cDirectRange = ai.game.HandyFunctionsObj.GetMaxDirectRange(cd, -1)
                If cDirectRange > 0 Then
                    'get direct attack line of sight for all attackers
                    'lowest ap is according to planned move before rezet, otherwise past turn budget is counted
                    If ai.game.HandyFunctionsObj.GetLowestAp(cd, False) >= 20 Then
                        ' SetTempLos fills EditObj.TempLos(0) around the unit's map hex. The loop
                        ' then copies into local coordinates only values of 10 or more whose
                        ' Distance from the unit is within cDirectRange; every other cell is 0.
                        ' Example: with range 2, a hex 3 away holding 12 is stored as 0.
                        ai.game.HandyFunctionsObj.SetTempLos(ai.game.Data.UnitObj(cd).X, ai.game.Data.UnitObj(cd).Y, cDirectRange, False, True)
                        directInterceptFire(iu) = cDirectRange
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                MoveTempLos(iu).Value(x, y) = 0
                                'override enemy unit LOS (to see if unit can provide LOS)
                                sfno = ai.game.EditObj.TempLos(0).Value(x + Me.Left, y + Me.Top)
                                If sfno >= 10 Then
                                    If ai.game.HandyFunctionsObj.Distance(x + Me.Left, y + Me.Top, 0, ai.game.Data.UnitObj(cd).X, ai.game.Data.UnitObj(cd).Y, 0, cDirectRange) <= cDirectRange Then
                                        MoveTempLos(iu).Value(x, y) = sfno
                                    End If
                                End If
                            Next
                        Next
                    Else
                        directInterceptFire(iu) = 0
                    End If
                End If

                If cd = 106 Then cd = cd
                ' Everything below needs a resolved unit. When cd is -1, the new grids stay as
                ' constructed.
                If cd > -1 Then
                    If cd = 171 Or cd = 125 Then
                        cd = cd
                    End If
                    ai.game.Data.UnitObj(cd).LastAP = -1 'for keeping track of how much unt can move during turn

                    ' Here, enemyInSameArea True means the unit gets no move or attack costs. It
                    ' starts True for a unit of another regime.
                    enemyInSameArea = False
                    If ai.game.Data.UnitObj(cd).Regime <> ai.game.Data.Turn Then
                        enemyInSameArea = True
                        'only need this info for atks and dfns, only atks in this call, hence rule-out dfn-route
                    End If

                    ' Lowest AP under 10 overrides the regime result: the unit is blocked unless
                    ' FreeCombatX is 0 or more. Example: AP 8 with FreeCombatX 4 gives False, so
                    ' costs are still computed.
                    If ai.game.HandyFunctionsObj.GetLowestAp(cd, False) < 10 Then
                        If ai.game.Data.UnitObj(cd).FreeCombatX < 0 Then
                            enemyInSameArea = True
                        Else
                            enemyInSameArea = False
                        End If
                    End If
                    ' In front2mode, a unit that already moved or attacked, has FreeCombatX -1 and
                    ' has lowest AP of 25 or less is blocked. So is one whose hex, read in local
                    ' coordinates from enemyDistance, is 2 or less, unless it just arrived from
                    ' reserve.
                    If front2mode = True Then
                        If ai.game.Data.UnitObj(cd).DidMove = True Or ai.game.Data.UnitObj(cd).DidAttack = True Then
                            If ai.game.Data.UnitObj(cd).FreeCombatX = -1 And ai.game.HandyFunctionsObj.GetLowestAp(cd, False) <= 25 Then
                                enemyInSameArea = True
                            End If
                        End If
                        'skip setmovecost for adjacent units
                        If enemyDistance.Value(ai.game.Data.UnitObj(cd).X - Me.Left, ai.game.Data.UnitObj(cd).Y - Me.Top) <= 2 And ai.game.Data.UnitObj(cd).TempJustArrivedFromReserve = False Then enemyInSameArea = True
                    End If

                    ' Blocked units get 9999 and no came-from hex in the move grid and in all six
                    ' attack grids. MoveTempLos keeps what was built above.
                    If enemyInSameArea Then
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                MoveCostMove(iu).Value(x, y) = 9999
                                MoveFromMove(iu).Value(x, y).onmap = False
                                For i = 0 To 5
                                    MoveCostAttack(iu, i).Value(x, y) = 9999
                                    MoveFromAttack(iu, i).Value(x, y).onmap = False
                                Next
                            Next
                        Next
                    Else
                        unitX = ai.game.Data.UnitObj(cd).X
                        unitY = ai.game.Data.UnitObj(cd).Y
                        ' dy picks between a real prediction and RedimTempValue. For any extraAP
                        ' of zero or more, dy ends as 1, so only a negative extraAP lets FrontType
                        ' decide, where types 8 and 9 still predict.
                        dy = 0
                        If extraAP = 0 Then dy = 1

                        '=========================================================================================== extraAP
                        If extraAP > 0 Then
                            dy = 1
                            If front.FrontType = 12 Then
                            End If
                        End If
                        '=========================================================================================== END extraAP

                        If dy = 1 Or front.FrontType = 8 Or front.FrontType = 9 Then
                            ' This is the attack-mode prediction: the ninth argument is True,
                            ' unlike the move prediction further down. extraAP is capped at 50, so
                            ' extraAP 80 is passed as 50. The loop below reads EditObj.TempValue,
                            ' TempCameFrom and TempAttack(0) at map coordinates afterwards.
                            ai.game.HandyFunctionsObj.MakeMovePrediction3(cd, unitX, unitY, 0, True, False, False, False, True, Math.Min(50, extraAP), True, True, False, False, False, True, False, -1, 0, Nothing, 9999, Nothing, Me)
                            cd = cd
                        Else
                            ' No prediction is made on this path. The loop below treats any side
                            ' with no TempAttack(0) flag, or a Nothing TempAttack(0), as 9999.
                            ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                        End If

                        ' For each local hex and each side u from 0 to 5, a side flagged in
                        ' TempAttack(0) takes the prediction's cost and came-from hex. Unflagged
                        ' sides get 9999. GetRealX(x) and Top + y turn local coordinates into map
                        ' coordinates.
                        For x = 0 To Width
                            For y = 0 To Height
                                For u = 0 To 5
                                    x2 = 0
                                    If IsNothing(ai.game.EditObj.TempAttack(0)) = False Then
                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(x), Top + y, u) = True Then x2 = 1
                                    End If
                                    If x2 = 1 Then
                                        ' u + 3 wrapped into 0..5 is the opposite side of a
                                        ' six-sided hex. Example: u=4 gives 7, then 1.
                                        i = u + 3
                                        If i > 5 Then i = i - 6
                                        MoveCostAttack(iu, u).Value(x, y) = ai.game.EditObj.TempValue(0).Value(GetRealX(x), Top + y)
                                        MoveFromAttack(iu, u).Value(x, y) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(x), Top + y)
                                        If MoveFromAttack(iu, u).Value(x, y).onmap = True Then
                                            ' The came-from hex goes on only if it lies inside
                                            ' this theater's window, so that Owner can be indexed
                                            ' with it in local coordinates.
                                            If Me.GetMatrixX(MoveFromAttack(iu, u).Value(x, y).x) <= Me.Width And MoveFromAttack(iu, u).Value(x, y).y - Me.Top <= Me.Height Then
                                                If MoveFromAttack(iu, u).Value(x, y).y - Me.Top >= 0 And Me.GetMatrixX(MoveFromAttack(iu, u).Value(x, y).x) >= 0 Then
                                                    ' When the came-from hex has Owner other than 1, or
                                                    ' the target hex has Regime -1, the route is
                                                    ' redirected. The came-from becomes the target's
                                                    ' neighbour on side u + 1, and the cost becomes that
                                                    ' neighbour's prediction cost plus the previewed
                                                    ' step from it into the target.
                                                    If Owner.Value(Me.GetMatrixX(MoveFromAttack(iu, u).Value(x, y).x), MoveFromAttack(iu, u).Value(x, y).y - Me.Top) <> 1 Or ai.map.HexObj(GetRealX(x), y + Me.Top).Regime = -1 Then
                                                        'additional movecost added for hex this unit moves to (since movement beyond hex is needed
                                                        'to get shooting position)
                                                        x2 = x2 : dx = 9999
                                                        If x + Left = 15 And y + Top = 3 Then x = x
                                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(x), Me.Top + y, u) = True Then
                                                            ' HexNeighbour takes sides 1..6 here, hence u + 1.
                                                            ' The neighbour is used only if it falls inside this
                                                            ' theater's window; otherwise dx stays 9999.
                                                            neighbour = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), Me.Top + y, 0, u + 1)
                                                            If neighbour.onmap Then
                                                                If Me.GetMatrixX(neighbour.x) >= 0 And neighbour.y - Me.Top >= 0 And Me.GetMatrixX(neighbour.x) <= Me.Width And neighbour.y - Me.Top <= Me.Height Then
                                                                    dx = ai.game.EditObj.TempValue(0).Value(neighbour.x, neighbour.y)
                                                                    dx2 = neighbour.x
                                                                    dy2 = neighbour.y
                                                                End If
                                                            End If
                                                        End If

                                                        If dx < 9999 Then
                                                            MoveFromAttack(iu, u).Value(x, y).onmap = True
                                                            MoveFromAttack(iu, u).Value(x, y).x = dx2
                                                            MoveFromAttack(iu, u).Value(x, y).y = dy2

                                                            ' MoveApCostPreview prices the single step from the
                                                            ' neighbour (dx2, dy2) into the attacked hex.
                                                            ' Example: a neighbour reached for 30 AP and a step
                                                            ' of 10 gives 40. dx2/dy2 are still map coordinates
                                                            ' here and are converted just below.
                                                            ApCost = ai.game.HandyFunctionsObj.MoveApCostPreview(cd, dx2, dy2, dx2, dy2, 0, GetRealX(x), y + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x

                                                            MoveCostAttack(iu, u).Value(x, y) = ai.game.EditObj.TempValue(0).Value(dx2, dy2) + ApCost
                                                        Else
                                                            ' With no usable neighbour, the side is marked
                                                            ' unreachable.
                                                            MoveCostAttack(iu, u).Value(x, y) = 9999
                                                            MoveFromAttack(iu, u).Value(x, y).onmap = False
                                                        End If
                                                    End If
                                                    ' From here on, MoveFromAttack holds local
                                                    ' coordinates. A came-from left of or above the
                                                    ' window is marked off-map.
                                                    MoveFromAttack(iu, u).Value(x, y).x = Me.GetMatrixX(MoveFromAttack(iu, u).Value(x, y).x)
                                                    MoveFromAttack(iu, u).Value(x, y).y -= Me.Top
                                                    If DrawMod.TGame.HandyFunctionsObj.Distance(MoveFromAttack(iu, u).Value(x, y).x, MoveFromAttack(iu, u).Value(x, y).y, 0, x, y, 0, 9999) > 1 Then
                                                        x = x
                                                    End If
                                                    If MoveFromAttack(iu, u).Value(x, y).x < 0 Or MoveFromAttack(iu, u).Value(x, y).y < 0 Then MoveFromAttack(iu, u).Value(x, y).onmap = False
                                                End If
                                            End If
                                        Else : MoveCostAttack(iu, u).Value(x, y) = 9999
                                        End If
                                    Else : MoveCostAttack(iu, u).Value(x, y) = 9999
                                    End If
                                Next
                            Next
                        Next

                        '******************************************************************************************************************************************
                        'MOVE COST
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(cd, unitX, unitY, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)

                        ' The move prediction just made (ninth argument False, extraAP uncapped)
                        ' overwrites the shared temp grids. That is why the attack copies above
                        ' had to be taken first. Its cost and came-from become
                        ' MoveCostMove/MoveFromMove, with came-from converted to local coordinates
                        ' and cleared when negative.
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                MoveCostMove(iu).Value(x, y) = ai.game.EditObj.TempValue(0).Value(Me.GetRealX(x), Me.Top + y)
                                MoveFromMove(iu).Value(x, y) = ai.game.EditObj.TempCameFrom(0).Value(Me.GetRealX(x), Me.Top + y)
                                If MoveFromMove(iu).Value(x, y).onmap = True Then
                                    MoveFromMove(iu).Value(x, y).x = Me.GetMatrixX(MoveFromMove(iu).Value(x, y).x)
                                    MoveFromMove(iu).Value(x, y).y -= Me.Top
                                    If MoveFromMove(iu).Value(x, y).x < 0 Or MoveFromMove(iu).Value(x, y).y < 0 Then MoveFromMove(iu).Value(x, y).onmap = False
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        Next

        '=================================================================== ART UNITS
        For iu = 0 To front.artUnits.counter
            ' Artillery grids are rebuilt only for entries marked changed that still resolve to a
            ' unit.
            If unitArtSame(iu) = False Then
                unr = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(iu))
                If unr > -1 Then
                    MoveCostArtMove(iu) = New AIMatrix(ai, Width, Height, Top, Left)
                    MoveFromArtMove(iu) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                    For i = 0 To 5
                        MoveCostArtAttack(iu, i) = New AIMatrix(ai, Width, Height, Top, Left)
                        MoveFromArtAttack(iu, i) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                    Next

                    ai.game.Data.UnitObj(unr).LastAP = -1 'for keeping track of how much unt can move during turn
                    enemyInSameArea = False
                    If ai.game.Data.UnitObj(unr).Regime <> ai.game.Data.Turn Then
                        enemyInSameArea = True
                    End If

                    ' Besides other-regime units, artillery gets no attack costs when CanUnitMove
                    ' is False or GetMaxArtRange is positive. A lowest AP under 10 then overrides
                    ' all of these, deciding by FreeCombatX alone.
                    If ai.game.HandyFunctionsObj.CanUnitMove(unr, False) = False Then enemyInSameArea = True
                    'False because MoveOnlyArt can not move after setcombat (since attack is made from movestate and since it then will not move-malus is not incurred
                    If ai.game.HandyFunctionsObj.GetMaxArtRange(unr, 0) > 0 Then enemyInSameArea = True 'does not move if we are setmoving on the first round so as to ensure a combat will occur
                    If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) < 10 Then
                        If ai.game.Data.UnitObj(unr).FreeCombatX < 0 Then
                            enemyInSameArea = True
                        Else
                            enemyInSameArea = False
                        End If
                    End If
                    If front.FrontID = 1300 Then
                        x = x
                    End If

                    ' This block only blocks the attack grids. The artillery move grid is decided
                    ' separately below.
                    If enemyInSameArea Then
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                For i = 0 To 5
                                    MoveCostArtAttack(iu, i).Value(x, y) = 9999
                                    MoveFromArtAttack(iu, i).Value(x, y).onmap = False
                                Next
                            Next
                        Next
                    Else
                        unitX = ai.game.Data.UnitObj(unr).X
                        unitY = ai.game.Data.UnitObj(unr).Y
                        dy = 0
                        If extraAP = 0 Then dy = 1
                        ' With extraAP positive, no attack prediction is made for a unit whose map
                        ' hex belongs, in ai.frontMatrix, to this front or to its target front,
                        ' unless FrontType is 8 or 9. A negative extraAP leaves dy at 0.
                        If extraAP > 0 Then
                            dy = 1
                            If ai.frontMatrix.Value(unitX, unitY) = front.FrontID Then dy = 0
                            If front.TargetFrontID > 0 Then
                                If ai.frontMatrix.Value(unitX, unitY) = front.TargetFrontID Then dy = 0
                            End If
                        End If

                        If dy = 1 Or front.FrontType = 8 Or front.FrontType = 9 Then
                            ' Unlike the regular-unit attack prediction, extraAP is passed here
                            ' uncapped.
                            ai.game.HandyFunctionsObj.MakeMovePrediction3(unr, unitX, unitY, 0, True, False, False, False, True, extraAP, True, True, False, False, False, True, False, -1, 0, Nothing, 9999, Nothing, Me)
                        Else
                            ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                        End If

                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                i = 0
                                ' This is the same per-side copy as for regular units, written as
                                ' a Do loop over sides 0..5.
                                Do
                                    x2 = 0
                                    If unr = 82 And x + Me.Left = 22 And y + Me.Top = 8 Then x2 = x2
                                    If IsNothing(ai.game.EditObj.TempAttack(0)) = False Then
                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(x), Me.Top + y, i) = True Then x2 = 1
                                    End If
                                    If x2 = 1 Then
                                        u = i + 3
                                        If u > 5 Then u = u - 6
                                        MoveCostArtAttack(iu, i).Value(x, y) = ai.game.EditObj.TempValue(0).Value(Me.GetRealX(x), Me.Top + y)
                                        MoveFromArtAttack(iu, i).Value(x, y) = ai.game.EditObj.TempCameFrom(0).Value(Me.GetRealX(x), Me.Top + y)
                                        If MoveFromArtAttack(iu, i).Value(x, y).onmap = True Then
                                            If Me.GetMatrixX(MoveFromArtAttack(iu, i).Value(x, y).x) <= Me.Width And MoveFromArtAttack(iu, i).Value(x, y).y - Me.Top <= Me.Height Then
                                                If MoveFromArtAttack(iu, i).Value(x, y).y - Me.Top >= 0 And Me.GetMatrixX(MoveFromArtAttack(iu, i).Value(x, y).x) >= 0 Then
                                                    ' Here the redirect to the side-(i+1) neighbour
                                                    ' happens when the came-from hex has Owner equal to
                                                    ' 1, or the target hex has Regime -1. This is the
                                                    ' reverse Owner test of the regular-unit branch.
                                                    If Owner.Value(Me.GetMatrixX(MoveFromArtAttack(iu, i).Value(x, y).x), MoveFromArtAttack(iu, i).Value(x, y).y - Me.Top) = 1 Or ai.map.HexObj(GetRealX(x), y + Me.Top).Regime = -1 Then
                                                        x2 = x2
                                                        dx = 9999
                                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(x), Me.Top + y, i) = True Then
                                                            neighbour = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), Me.Top + y, 0, i + 1)
                                                            If neighbour.onmap Then
                                                                If Me.GetMatrixX(neighbour.x) >= 0 And neighbour.y - Me.Top >= 0 And Me.GetMatrixX(neighbour.x) <= Me.Width And neighbour.y - Me.Top <= Me.Height Then
                                                                    dx = ai.game.EditObj.TempValue(0).Value(neighbour.x, neighbour.y)
                                                                    dx2 = neighbour.x
                                                                    dy2 = neighbour.y
                                                                End If
                                                            End If
                                                        End If
                                                        If dx < 9999 Then
                                                            MoveFromArtAttack(iu, i).Value(x, y).onmap = True
                                                            MoveFromArtAttack(iu, i).Value(x, y).x = dx2
                                                            MoveFromArtAttack(iu, i).Value(x, y).y = dy2
                                                            ' The cost is the prediction cost at the neighbour
                                                            ' plus MoveApCostPreview for the step into the
                                                            ' target, summed the same way as for regular units.
                                                            MoveCostArtAttack(iu, i).Value(x, y) = ai.game.EditObj.TempValue(0).Value(dx2, dy2) + ai.game.HandyFunctionsObj.MoveApCostPreview(unr, dx2, dy2, dx2, dy2, 0, GetRealX(x), y + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
                                                        Else
                                                            MoveCostArtAttack(iu, i).Value(x, y) = 9999
                                                            MoveFromArtAttack(iu, i).Value(x, y).onmap = False
                                                        End If
                                                    End If
                                                    MoveFromArtAttack(iu, i).Value(x, y).x = Me.GetMatrixX(MoveFromArtAttack(iu, i).Value(x, y).x)
                                                    MoveFromArtAttack(iu, i).Value(x, y).y -= Me.Top
                                                    If DrawMod.TGame.HandyFunctionsObj.Distance(MoveFromArtAttack(iu, i).Value(x, y).x, MoveFromArtAttack(iu, i).Value(x, y).y, 0, x, y, 0, 9999) > 1 Then
                                                        x = x
                                                    End If
                                                    If MoveFromArtAttack(iu, i).Value(x, y).x < 0 Or MoveFromArtAttack(iu, i).Value(x, y).y < 0 Then MoveFromArtAttack(iu, i).Value(x, y).onmap = False
                                                End If
                                            End If
                                        Else : MoveCostArtAttack(iu, i).Value(x, y) = 9999
                                        End If
                                    Else : MoveCostArtAttack(iu, i).Value(x, y) = 9999
                                    End If
                                    i = i + 1
                                Loop Until i = 6
                            Next
                        Next
                    End If
                    ' The artillery move grid uses stricter rules than its attack grids. A lowest
                    ' AP under 20 blocks it, and with extraAP positive so does having already
                    ' moved or attacked. There is no FreeCombatX override.
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(iu))
                    If unr > -1 Then
                        enemyInSameArea = False

                        If ai.game.Data.UnitObj(unr).Regime <> ai.game.Data.Turn Then
                            enemyInSameArea = True
                        End If

                        If ai.game.HandyFunctionsObj.CanUnitMove(unr, False) = False Then enemyInSameArea = True

                        'False because MoveOnlyArt can not move after setcombat (since attack is made from movestate and since it then will not move-malus is not incurred
                        If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) < 20 Then enemyInSameArea = True
                        If ai.game.Data.UnitObj(unr).DidAttack = True And extraAP > 0 Then enemyInSameArea = True
                        If ai.game.Data.UnitObj(unr).DidMove = True And extraAP > 0 Then enemyInSameArea = True
                        'getting movecostartmove map
                        If enemyInSameArea Then
                            For x = 0 To Me.Width
                                For y = 0 To Me.Height
                                    MoveCostArtMove(iu).Value(x, y) = 9999
                                    MoveFromArtMove(iu).Value(x, y).onmap = False
                                Next
                            Next
                        Else
                            unitX = ai.game.Data.UnitObj(unr).X
                            unitY = ai.game.Data.UnitObj(unr).Y

                            ' For a negative extraAP, dy keeps whatever the attack step above
                            ' left. With extraAP positive, the prediction is skipped only when
                            ' TargetFrontID is positive and the unit's map hex belongs to this
                            ' front.
                            If extraAP = 0 Then dy = 1
                            If extraAP > 0 Then
                                dy = 1
                                If front.TargetFrontID > 0 Then
                                    If ai.frontMatrix.Value(unitX, unitY) = front.FrontID Then dy = 0
                                End If
                            End If

                            ' There is no FrontType 8/9 exception for move grids; a skipped
                            ' prediction means RedimTempValue is called instead.
                            If dy = 1 Then
                                ai.game.HandyFunctionsObj.MakeMovePrediction3(unr, unitX, unitY, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)
                                unitX = unitX
                            Else
                                ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                            End If

                            ' The copy into local coordinates matches the regular-unit move grid,
                            ' and a negative came-from is cleared.
                            For x = 0 To Me.Width
                                For y = 0 To Me.Height
                                    MoveCostArtMove(iu).Value(x, y) = ai.game.EditObj.TempValue(0).Value(Me.GetRealX(x), Me.Top + y)
                                    MoveFromArtMove(iu).Value(x, y) = ai.game.EditObj.TempCameFrom(0).Value(Me.GetRealX(x), Me.Top + y)
                                    If MoveFromArtMove(iu).Value(x, y).onmap = True Then
                                        MoveFromArtMove(iu).Value(x, y).x = Me.GetMatrixX(MoveFromArtMove(iu).Value(x, y).x)
                                        MoveFromArtMove(iu).Value(x, y).y -= Me.Top
                                        If MoveFromArtMove(iu).Value(x, y).x < 0 Or MoveFromArtMove(iu).Value(x, y).y < 0 Then MoveFromArtMove(iu).Value(x, y).onmap = False
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End If
        Next

        ' Org grids are allocated before the unit lookup. An entry whose AIid no longer resolves
        ' therefore keeps freshly constructed matrices rather than 9999 fills.
        For iu = 0 To front.orgUnits.counter
            If unitOrgSame(iu) = False Then
                MoveCostOrgMove(iu) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveFromOrgMove(iu) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(iu))
                If unr > -1 Then
                    ' The blocking rules match the artillery move grid: other regime, cannot move,
                    ' lowest AP under 20, or, with extraAP positive, having already moved or
                    ' attacked.
                    enemyInSameArea = False

                    If ai.game.Data.UnitObj(unr).Regime <> ai.game.Data.Turn Then
                        enemyInSameArea = True
                    End If

                    If ai.game.HandyFunctionsObj.CanUnitMove(unr, False) = False Then enemyInSameArea = True
                    'False because MoveOnlyArt can not move after setcombat (since attack is made from movestate and since it then will not move-malus is not incurred
                    If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) < 20 Then enemyInSameArea = True
                    If ai.game.Data.UnitObj(unr).DidAttack = True And extraAP > 0 Then enemyInSameArea = True
                    If ai.game.Data.UnitObj(unr).DidMove = True And extraAP > 0 Then enemyInSameArea = True

                    If enemyInSameArea Then
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                MoveCostOrgMove(iu).Value(x, y) = 9999
                                MoveFromOrgMove(iu).Value(x, y).onmap = False
                            Next
                        Next
                    Else
                        unitX = ai.game.Data.UnitObj(unr).X
                        unitY = ai.game.Data.UnitObj(unr).Y
                        ' For a negative extraAP, dy is whatever the previous unit's step left.
                        ' With extraAP positive, the prediction is skipped when the unit's map hex
                        ' belongs to this front.
                        If extraAP = 0 Then dy = 1
                        If extraAP > 0 Then
                            dy = 1
                            If ai.frontMatrix.Value(unitX, unitY) = front.FrontID Then dy = 0
                            If front.TargetFrontID > 0 Then
                                If ai.frontMatrix.Value(unitX, unitY) = front.FrontID Then dy = 0
                            End If
                        End If

                        If dy = 1 Then
                            ai.game.HandyFunctionsObj.MakeMovePrediction3(unr, unitX, unitY, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)
                        Else
                            ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                        End If

                        ' Cost and came-from are copied from the shared temp grids, with came-from
                        ' turned into local coordinates and cleared when it falls left of or above
                        ' the window.
                        For x = 0 To Me.Width
                            For y = 0 To Me.Height
                                MoveCostOrgMove(iu).Value(x, y) = ai.game.EditObj.TempValue(0).Value(Me.GetRealX(x), Me.Top + y)
                                MoveFromOrgMove(iu).Value(x, y) = ai.game.EditObj.TempCameFrom(0).Value(Me.GetRealX(x), Me.Top + y)
                                If MoveFromOrgMove(iu).Value(x, y).onmap = True Then
                                    MoveFromOrgMove(iu).Value(x, y).x = Me.GetMatrixX(MoveFromOrgMove(iu).Value(x, y).x)
                                    MoveFromOrgMove(iu).Value(x, y).y -= Me.Top
                                    If MoveFromOrgMove(iu).Value(x, y).x < 0 Or MoveFromOrgMove(iu).Value(x, y).y < 0 Then MoveFromOrgMove(iu).Value(x, y).onmap = False
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        Next
    End Sub

End Class
