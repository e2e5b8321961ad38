Partial Public Class AITheater


    ''' <summary>
    ''' Returns the power-weighted average offensive modifier of the unit's squadrons. When rule 434
    ''' is on and Product is 6 or more, it is lowered by missing supply and fuel.
    ''' </summary>
    Public Function GetAverageOffensiveMod2(ByVal unr As Integer) As Integer

        Dim res As Integer
        Dim res2 As Integer
        Dim totalpowerpts As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        Dim needsup As Integer
        Dim useSup As Integer
        Dim relSup As Single
        Dim relSup_fuel As Single
        Dim tothpts As Integer
        Dim loopctr As Integer

        Dim combatWeight As Integer
        Dim cf2 As Single
        Dim cf3 As Single
        Dim supplyPerAttack As Integer

        Dim sfneed As Integer
        Dim sfreq As Integer
        Dim sfsup As Integer

        Dim sffuelneed As Integer
        Dim sffuel As Integer

        Dim ctr As Integer
        Dim fuelsupfaktor As Single

        If ai.game.Data.UnitObj(unr).SFCount > -1 Then


            ' calculates average offensive modifier as weighted by squadron total power points

            For loopctr = 0 To ai.game.Data.UnitObj(unr).SFCount
                counter = ai.game.Data.UnitObj(unr).SFList(loopctr)
                ' Weighted by Qty times PowerPts. Example: two fighters of power 10 with OffMod
                ' 100 and one of power 20 with OffMod 50 give 3000 / 40 = 75.
                res += ai.game.Data.SFObj(counter).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).PowerPts * ai.game.Data.SFObj(counter).OffMod
                totalpowerpts += ai.game.Data.SFObj(counter).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).PowerPts
            Next
            ' Avoids dividing by zero when every squadron has zero quantity or power. res is then
            ' 0, and so is the average.
            If totalpowerpts = 0 Then totalpowerpts = 1

            ' Without rule 434, or with Product below 6, the plain average is returned and supply
            ' and fuel are ignored.
            If ai.game.Data.RuleVar(434) < 1 Or ai.game.Data.Product < 6 Then
                Return CInt(res / totalpowerpts)
            End If


            supplyPerAttack = 10 'sup per attack
            ' supplyPerAttack is an Integer, so 10 * 1.25 = 12.5 is rounded to even and supplyPerAttack becomes 12. Supply
            ' need below is divided by 12, and fuel need is multiplied by 12.
            supplyPerAttack *= 1.25 ' increase allows for better fuel-management of division

            For loopctr = 0 To ai.game.Data.UnitObj(unr).SFCount
                counter = ai.game.Data.UnitObj(unr).SFList(loopctr)
                ' The squadron's combat weight, used to weight the no-supply and no-fuel
                ' modifiers.
                combatWeight = CInt(ai.game.Data.SFObj(counter).Qty * 100 * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).TempAvgCombatMatrixAtt)

                ' Each squadron's need is rounded separately. Example: SupplyForAttack 6 and Qty 4
                ' give CInt(60 / 12 * 4) = 20.
                sfneed += CInt((ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).SupplyForAttack * 10) / supplyPerAttack * ai.game.Data.SFObj(counter).Qty)
                ' essential supply need of units (not supply from base), weighted by number of fighters

                If ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).FuelForAttack > 0 Then
                    sffuelneed += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).FuelForAttack * supplyPerAttack * ai.game.Data.SFObj(counter).Qty
                    relSup_fuel += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).OutOfFuelAttack * combatWeight ' modifier if we run out of fuel
                    tothpts += combatWeight
                End If

                relSup += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).OutOfSupplyAttack * combatWeight ' modifier if we run out of supply
                sfreq += combatWeight

            Next

            totalpowerpts = CInt(res / totalpowerpts)
            If sfreq > 0 Then relSup = relSup / sfreq ' average reduction of supply of unit is weighted by squadron power
            If tothpts > 0 Then relSup_fuel = relSup_fuel / tothpts


            If sfneed > 0 Then
                ' / is floating division here. Supply at or above the need gives 100.
                useSup = CInt(100 * (System.Math.Min(1, ai.game.Data.UnitObj(unr).Supply / sfneed)))
            Else : useSup = 100 ' this would correspond to infinite supply. 0 supply would result in relSup percent performance.
            End If
            ' relSup is the share of performance kept with no supply at all. Example: Supply 10
            ' against need 20 gives 50, and relSup 0.4 raises it to 50 + CInt(50 * 0.4) = 70. At
            ' zero supply the result is 100 * relSup.
            If useSup < 100 Then useSup += CInt((100 - useSup) * relSup) ' modifier is capped at 100%


            If ai.game.Data.RuleVar(435) > 0 And sffuelneed > 0 Then
                If useSup < 80 And useSup > 30 Then
                    useSup = useSup
                End If

                ' This is the share of combat weight held by fuel-using squadrons. Below 1 it is
                ' scaled further by their out-of-fuel modifier.
                fuelsupfaktor = CSng(tothpts / sfreq) ' rel to 1
                If fuelsupfaktor < 1 Then fuelsupfaktor *= relSup_fuel

                ctr = useSup
                ' Only the fuel-using share is cut by the fuel ratio; the rest keeps ctr. Example:
                ' factor 0.5, ctr 80 and half the fuel needed give 20 + 40 = 60.
                useSup = CInt(fuelsupfaktor * ctr * (System.Math.Min(1, ai.game.Data.UnitObj(unr).Fuel / sffuelneed)))
                useSup += CInt((1 - fuelsupfaktor) * ctr)
            End If


            ' useSup is a percentage where 100 means no loss, so it is applied as points off the
            ' average. Example: an average of 75 with useSup 70 returns 45.
            totalpowerpts = totalpowerpts + useSup - 100

            Return totalpowerpts
        Else
            ' A unit without squadrons returns 0.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Defensive counterpart of GetAverageOffensiveMod2. It uses DefMod and the defensive supply
    ''' and fuel figures, with a supply divisor of 10 instead of 12.
    ''' </summary>
    Public Function GetAverageDefensiveMod2(ByVal unr As Integer) As Integer

        Dim res As Integer
        Dim res2 As Integer
        Dim totalpowerpts As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        Dim needsup As Integer
        Dim useSup As Integer
        Dim relSup As Single
        Dim relSup_fuel As Single
        Dim tothpts As Integer
        Dim loopctr As Integer

        Dim combatWeight As Integer
        Dim cf2 As Single
        Dim cf3 As Single
        Dim supplyPerAttack As Integer

        Dim sfneed As Integer
        Dim sfreq As Integer
        Dim sfsup As Integer

        Dim sffuelneed As Integer
        Dim sffuel As Integer

        Dim ctr As Integer
        Dim fuelsupfaktor As Single

        If ai.game.Data.UnitObj(unr).SFCount > -1 Then


            ' calculates average defensive modifier as weighted by squadron total power points

            For loopctr = 0 To ai.game.Data.UnitObj(unr).SFCount
                counter = ai.game.Data.UnitObj(unr).SFList(loopctr)
                res += ai.game.Data.SFObj(counter).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).PowerPts * ai.game.Data.SFObj(counter).DefMod
                totalpowerpts += ai.game.Data.SFObj(counter).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).PowerPts
            Next
            If totalpowerpts = 0 Then totalpowerpts = 1

            If ai.game.Data.RuleVar(434) < 1 Or ai.game.Data.Product < 6 Then
                Return CInt(res / totalpowerpts)
            End If


            ' supplyPerAttack stays 10 here, unlike the 12 used for attack.
            supplyPerAttack = 10 'sup per attack

            For loopctr = 0 To ai.game.Data.UnitObj(unr).SFCount
                counter = ai.game.Data.UnitObj(unr).SFList(loopctr)
                combatWeight = CInt(ai.game.Data.SFObj(counter).Qty * 100 * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).TempAvgCombatMatrixDef)

                ' Defence uses 20 / 10, so the need is twice SupplyForAttackDef per fighter.
                ' Example: SupplyForAttackDef 3 and Qty 5 give 30.
                sfneed += CInt((ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).SupplyForAttackDef * 20) / supplyPerAttack * ai.game.Data.SFObj(counter).Qty)
                ' essential supply need of units (not supply from base), weighted by number of fighters

                If ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).FuelForAttackDef > 0 Then
                    sffuelneed += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).FuelForAttackDef * supplyPerAttack * ai.game.Data.SFObj(counter).Qty
                    relSup_fuel += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).OutOfFuelDefense * combatWeight ' modifier if we run out of fuel
                    tothpts += combatWeight
                End If

                relSup += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(counter).Type).OutOfSupplyDefense * combatWeight ' modifier if we run out of supply
                sfreq += combatWeight

            Next

            totalpowerpts = CInt(res / totalpowerpts)
            If sfreq > 0 Then relSup = relSup / sfreq ' average reduction of supply of unit is weighted by squadron power
            If tothpts > 0 Then relSup_fuel = relSup_fuel / tothpts


            If sfneed > 0 Then
                useSup = CInt(100 * (System.Math.Min(1, ai.game.Data.UnitObj(unr).Supply / sfneed)))
            Else : useSup = 100 ' this would correspond to infinite supply. 0 supply would result in relSup percent performance.
            End If
            If useSup < 100 Then useSup += CInt((100 - useSup) * relSup) ' modifier is capped at 100%


            If ai.game.Data.RuleVar(435) > 0 And sffuelneed > 0 Then


                fuelsupfaktor = CSng(tothpts / sfreq) ' rel to 1
                If fuelsupfaktor < 1 Then fuelsupfaktor *= relSup_fuel

                ctr = useSup
                useSup = CInt(fuelsupfaktor * ctr * (System.Math.Min(1, ai.game.Data.UnitObj(unr).Fuel / sffuelneed)))
                useSup += CInt((1 - fuelsupfaktor) * ctr)
            End If


            totalpowerpts = totalpowerpts + useSup - 100

            Return totalpowerpts
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Spreads owner values from owned cells to unowned neighbours, round by round, in place in
    ''' tempOwner. Value 1 and all other positive values spread as two frontiers with different
    ''' hexside rules; 0 means unowned. iw and ih are the highest indices, inclusive.
    ''' </summary>
    Private Sub ResetOwnerExpandFrontier(ByRef tempOwner As Integer(,), ByVal iw As Integer, ByVal ih As Integer, ByVal roadPhase As Boolean, ByVal normalPhase As Integer)
        Dim ihh As Integer
        Dim ownFrontier1 As System.Collections.Generic.List(Of Integer)
        Dim ownFrontier2 As System.Collections.Generic.List(Of Integer)
        Dim newFrontier1 As System.Collections.Generic.List(Of Integer)
        Dim newFrontier2 As System.Collections.Generic.List(Of Integer)

        Dim loopctr As Integer

        Dim x As Integer
        Dim y As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim ir As Integer
        Dim thisNumber As Integer

        Dim potPos As Coordinate
        Dim rx As Integer
        Dim newPos As Boolean
        Dim newBorder As Boolean

        Dim tempNumber As Integer
        Dim tempdir As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempj As Integer
        Dim thisFrontierObj As Integer
        Dim thisPos As Coordinate

        Dim roadnewPos As Boolean
        Dim roadC As Integer
        Dim roadir As Integer
        Dim roadiy As Integer
        Dim roadix As Integer
        Dim roadthisPos As Coordinate ' potential new fighter location
        Dim roadnewBorder As Boolean
        Dim rivertype As Integer


        ihh = ih + 1

        ownFrontier1 = New System.Collections.Generic.List(Of Integer)
        ownFrontier2 = New System.Collections.Generic.List(Of Integer)

        For ix = 0 To iw
            For iy = 0 To ih
                If tempOwner(ix, iy) > 0 Then
                    ' The cell key packs both indices into one Integer. With ihh = ih + 1, iy
                    ' always stays below ihh, so \ and Mod recover them. Example: ih = 9, cell (3,
                    ' 7) gives 3 * 10 + 7 = 37.
                    thisNumber = ix * ihh + iy
                    If tempOwner(ix, iy) = 1 Then
                        ownFrontier2.Add(thisNumber)
                    Else : ownFrontier1.Add(thisNumber)
                    End If
                End If
            Next
        Next


        ir = 0
        Do While ownFrontier1.Count > 0 Or ownFrontier2.Count > 0


            newFrontier1 = New System.Collections.Generic.List(Of Integer)
            newFrontier2 = New System.Collections.Generic.List(Of Integer)


            ' find all direct neighbours of owned cells in area that are not yet owned by me

            For loopctr = 0 To ownFrontier1.Count - 1 ' loop through all unowned group members

                ' This frontier runs before owner 1 in each round, so where both could reach the
                ' same cell in one round, this owner claims it.
                thisNumber = ownFrontier1(loopctr)
                ix = thisNumber \ ihh
                iy = thisNumber Mod ihh


                thisFrontierObj = tempOwner(ix, iy)

                If thisFrontierObj > 0 And thisFrontierObj <> 1 Then

                    x = ix + Left
                    y = iy + Top

                    For tempdir = 0 To 5 ' cycle through neighbours
                        potPos = ai.TempHexNeighbour(ix, iy, tempdir) ' gets the index to the neighbouring hex at that direction
                        ' Only unowned cells are claimed, so each cell is taken once and the first
                        ' owner to reach it keeps it. Because of this the frontiers run empty and
                        ' the loop ends.
                        If potPos.onmap AndAlso potPos.x >= 0 AndAlso potPos.y >= 0 AndAlso potPos.x <= iw AndAlso potPos.y <= ih AndAlso tempOwner(potPos.x, potPos.y) = 0 Then
                            newPos = False

                            ' has road from x,y as from hexside to destination hex:
                            If roadPhase Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir) > -1 Then
                                    newPos = True
                                End If
                            Else
                                rivertype = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(tempdir)
                                newBorder = ai.game.Data.MapObj(0).HexObj(x, y).Bridge(tempdir)
                                roadC = ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir)

                                ' Together with the next test, owners other than 1 only pass
                                ' hexsides that have a river and no road. In phase 1 that river
                                ' also needs a bridge; in phase 2 any river is allowed.
                                If normalPhase = 2 OrElse rivertype = -1 OrElse newBorder Then
                                    If roadC = -1 AndAlso rivertype > -1 Then
                                        newPos = True
                                    End If
                                End If
                            End If

                            If newPos Then
                                tempOwner(potPos.x, potPos.y) = thisFrontierObj
                                newFrontier1.Add(potPos.x * ihh + potPos.y)
                            End If
                        End If
                    Next
                End If

            Next

            For loopctr = 0 To ownFrontier2.Count - 1 ' loop through all group members that own at one fighter

                thisNumber = ownFrontier2(loopctr)
                ix = thisNumber \ ihh
                iy = thisNumber Mod ihh
                If tempOwner(ix, iy) = 1 Then
                    x = ix + Left
                    y = iy + Top

                    For tempdir = 0 To 5
                        potPos = ai.TempHexNeighbour(ix, iy, tempdir)
                        If potPos.onmap AndAlso potPos.x >= 0 AndAlso potPos.y >= 0 AndAlso potPos.x <= iw AndAlso potPos.y <= ih AndAlso tempOwner(potPos.x, potPos.y) = 0 Then
                            newPos = False

                            ' has road from x,y as from hexside to destination hex:
                            If roadPhase Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir) > -1 Then
                                    newPos = True
                                End If
                            Else
                                rivertype = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(tempdir)
                                newBorder = ai.game.Data.MapObj(0).HexObj(x, y).Bridge(tempdir)
                                ' Owner 1 passes any hexside without a river, or with a bridge, in
                                ' phase 1, and every hexside in phase 2.
                                If normalPhase = 2 OrElse rivertype = -1 OrElse newBorder Then
                                    newPos = True
                                End If
                            End If

                            If newPos Then
                                tempOwner(potPos.x, potPos.y) = 1
                                newFrontier2.Add(potPos.x * ihh + potPos.y)
                            End If
                        End If
                    Next
                End If

            Next

            ' This is checked before ir is raised, so mode 1 runs rounds 0, 1 and 2 and spreads at
            ' most three hexes per call.
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 AndAlso ir >= 2 Then Exit Do ' speed bonus only

            ir += 1
            If ir > 9999 Then Exit Do

            ' Only cells claimed in this round form the next frontier, so each round grows every
            ' owned area by one ring of hexes.
            ownFrontier1 = newFrontier1
            ownFrontier2 = newFrontier2
        Loop
    End Sub

    ''' <summary>
    ''' Rebuilds towner. It keeps seed cells that were owned and qualify (victory points, supply
    ''' base or source, assured landscape, or useTroopsMat above 0), clears the rest, then spreads
    ''' ownership by roads, bridges and open hexsides.
    ''' </summary>
    Public Sub ResetOwner(ByRef towner As AIMatrix, ByRef useTroopsMat As AIMatrix, Optional ByVal firstCall As Boolean = False)

        'firstCall=true: set only area that we will assau


        Dim w As Integer
        Dim h As Integer
        Dim tempOwner(,) As Integer
        Dim owner_value As Integer
        Dim pl As Integer
        Dim xmap As Integer
        Dim ymap As Integer
        Dim areaowner As Boolean
        Dim objvalue As Integer
        Dim newvalue As Integer

        Dim fighterloc As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim loc As Integer
        Dim loctype As Integer

        w = towner.Width
        h = towner.Height

        ' In mode 2, towner is left as it was.
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then Exit Sub

        ReDim tempOwner(w, h) ' will hold the computed owner values

        owner_value = -1
        ' owner_value -1 lets every cell be redefined. FrontID limits this to this front's area
        ' when ProdBonus <= 0, or when ProdBonus <= 100 on maps over 10000 hexes, such as 120 x
        ' 100.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus <= 0 Then owner_value = front.FrontID ' in old system, allow only own front area in the beginning
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus <= 100 AndAlso map.MapWidth * map.MapHeight > 10000 Then owner_value = front.FrontID ' in old system, allow only own front area in the beginning

        For ix = 0 To w
            For iy = 0 To h
                xmap = GetRealX(ix)
                ' Hex data is addressed in map coordinates: x through GetRealX, y offset by Top.
                ymap = iy + Top
                areaowner = False
                newvalue = 0

                If FrontArea.Value(ix, iy) = owner_value OrElse owner_value = -1 Then
                    ' define area instead
                    If ai.game.Data.MapObj(0).HexObj(xmap, ymap).Location2 > -1 Then ' tile has vp or is base
                        loc = ai.game.Data.MapObj(0).HexObj(xmap, ymap).Location2
                        loctype = ai.game.Data.LocObj(loc).Type
                        If ai.game.Data.LocTypeObj(loctype).isSupplyBase Then areaowner = True
                        If ai.game.Data.LocTypeObj(loctype).isSupplySource Then areaowner = True
                    End If

                    If ai.game.Data.MapObj(0).HexObj(xmap, ymap).VP > 0 Then
                        areaowner = True ' hex with vp value is always 100% owner
                    ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(xmap, ymap).LandscapeType).FuzzyOwnerAssured Then
                        areaowner = True
                    Else
                        If useTroopsMat.Value(ix, iy) > 0 AndAlso towner.Value(ix, iy) = 1 Then
                            ' On firstCall a hex counts only if a unit stands on it (UnitCounter >
                            ' -1).
                            If firstCall = False OrElse ai.game.Data.MapObj(0).HexObj(xmap, ymap).UnitCounter > -1 Then
                                areaowner = True
                                newvalue = 1
                                ' Jumping past the next check keeps newvalue at 1. That check
                                ' would also pass for the same hex and overwrite the value with 2.
                                GoTo addarea
                            End If
                        End If

                        If useTroopsMat.Value(ix, iy) > 0 AndAlso (firstCall = False OrElse ai.game.Data.MapObj(0).HexObj(xmap, ymap).UnitCounter > -1) Then
                            areaowner = True
                            newvalue = 2
                        End If
                    End If

                Else
                    ' old owned area values are set if towner from the owner field
                    If towner.Value(ix, iy) = 1 OrElse towner.Value(ix, iy) = 2 Then areaowner = True
                End If

addarea:
                ' A cell is seeded only where towner was already positive. newvalue can only
                ' change that value; it never adds a cell that towner left at 0.
                If areaowner AndAlso towner.Value(ix, iy) > 0 Then
                    tempOwner(ix, iy) = towner.Value(ix, iy) ' set owner
                    If newvalue > 0 Then tempOwner(ix, iy) = newvalue

                Else
                    tempOwner(ix, iy) = 0

                End If


            Next
        Next

        ' we run the expand frontier 3 times
        ' 1. first expand roads.

        ResetOwnerExpandFrontier(tempOwner, w, h, True, 0)
        ' The road pass above claims first. This pass adds bridged or river-free hexsides for
        ' owner 1, and the next pass opens all of them. A cell reached in an earlier pass keeps
        ' its owner.
        ResetOwnerExpandFrontier(tempOwner, w, h, False, 1)
        ResetOwnerExpandFrontier(tempOwner, w, h, False, 2)

        ' set ownership values back into the owner matrix
        For ix = 0 To w
            For iy = 0 To h
                towner.Value(ix, iy) = tempOwner(ix, iy)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Same seeding as ResetOwner. The road spread is written inline here, followed by a pass that
    ''' stores round numbers as cell values.
    ''' </summary>
    Public Sub ResetOwner_Backup(ByRef towner As AIMatrix, ByRef useTroopsMat As AIMatrix, Optional ByVal firstCall As Boolean = False)

        Dim w As Integer
        Dim h As Integer

        Dim tempOwner(,) As Integer
        Dim tempNumber(,) As Integer


        Dim loopctr As Integer
        Dim phase As Integer
        Dim h2 As Integer

        Dim x As Integer
        Dim y As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim ir As Integer
        Dim owner_value As Integer
        Dim pl As Integer
        Dim thisNumber As Integer


        Dim potPos As Coordinate
        Dim rx As Integer
        Dim newPos As Boolean
        Dim newBorder As Boolean
        Dim iRoad As Boolean
        Dim areaowner As Boolean
        Dim xmap As Integer
        Dim ymap As Integer
        Dim objvalue As Integer
        Dim newvalue As Integer

        Dim fighterloc As Integer


        Dim tempNumber2 As Integer
        Dim tempdir As Integer
        Dim iRUD As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempj As Integer
        Dim thisFrontierObj As Integer
        Dim thisPos As Coordinate

        Dim roadC As Integer
        Dim roadClist As String
        Dim roadnewPos As Boolean
        Dim roadir As Integer ' local road counter
        Dim roadiy As Integer ' local y counter
        Dim roadix As Integer ' local x counter
        Dim roadthisPos As Coordinate ' potential new fighter location
        Dim roadnewBorder As Boolean
        Dim rivertype As Integer


        Dim loc As Integer
        Dim loctype As Integer

        w = towner.Width
        h = towner.Height


        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then Exit Sub

        ReDim tempOwner(w, h) ' will hold the computed owner values

        owner_value = -1
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus <= 0 Then owner_value = front.FrontID ' in old system, allow only own front area in the beginning
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus <= 100 And map.MapWidth * map.MapHeight > 10000 Then owner_value = front.FrontID ' in old system, allow only own front area in the beginning

        For ix = 0 To w
            For iy = 0 To h
                xmap = GetRealX(ix)
                ymap = iy + Top
                areaowner = False
                tempOwner(ix, iy) = 0
                objvalue = 0
                newvalue = 0

                If FrontArea.Value(ix, iy) = owner_value OrElse owner_value = -1 Then ' fill owner values if front or if owner_value is not set
                    ' define area instead
                    If ai.game.Data.MapObj(0).HexObj(xmap, ymap).Location2 > -1 Then ' tile has vp or is base
                        loc = ai.game.Data.MapObj(0).HexObj(xmap, ymap).Location2
                        loctype = ai.game.Data.LocObj(loc).Type
                        If ai.game.Data.LocTypeObj(loctype).isSupplyBase Then objvalue = 1
                        If ai.game.Data.LocTypeObj(loctype).isSupplySource Then objvalue = 1
                    End If

                    If ai.game.Data.MapObj(0).HexObj(xmap, ymap).VP > 0 Then
                        areaowner = True ' hex with vp value is always 100% owner
                    ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(xmap, ymap).LandscapeType).FuzzyOwnerAssured Then
                        areaowner = True
                    Else
                        If useTroopsMat.Value(ix, iy) > 0 AndAlso towner.Value(ix, iy) = 1 Then
                            If firstCall = False OrElse ai.game.Data.MapObj(0).HexObj(xmap, ymap).UnitCounter > -1 Then
                                areaowner = True
                                objvalue = 1
                                newvalue = 1
                            End If
                        End If

                        If useTroopsMat.Value(ix, iy) > 0 AndAlso (firstCall = False OrElse ai.game.Data.MapObj(0).HexObj(xmap, ymap).UnitCounter > -1) Then
                            areaowner = True
                            objvalue = 1
                            newvalue = 2
                        End If
                    End If


                Else
                    ' old owned area values are set if towner from the owner field
                    If towner.Value(ix, iy) = 1 OrElse towner.Value(ix, iy) = 2 Then areaowner = True

                End If

                If areaowner AndAlso towner.Value(ix, iy) > 0 Then
                    tempOwner(ix, iy) = towner.Value(ix, iy) ' set owner
                    If newvalue > 0 Then tempOwner(ix, iy) = newvalue

                Else
                    tempOwner(ix, iy) = 0

                End If


            Next
        Next


        ' 1 phase. start iRoad.

iRoadexpand:


        Dim ihh As Integer
        Dim ownFrontier1 As System.Collections.Generic.List(Of Integer)
        Dim ownFrontier2 As System.Collections.Generic.List(Of Integer)
        Dim newFrontier1 As System.Collections.Generic.List(Of Integer)
        Dim newFrontier2 As System.Collections.Generic.List(Of Integer)


        ' Same cell key as in ResetOwnerExpandFrontier: x * (h + 1) + y.
        ihh = h + 1

        ownFrontier1 = New System.Collections.Generic.List(Of Integer)
        ownFrontier2 = New System.Collections.Generic.List(Of Integer)


        ' put all fighter cells into a holder to make the search easier
        For ix = 0 To w
            For iy = 0 To h
                If tempOwner(ix, iy) > 0 Then
                    thisNumber = ix * ihh + iy
                    If tempOwner(ix, iy) = 1 Then
                        ownFrontier2.Add(thisNumber) ' higher priority
                    Else : ownFrontier1.Add(thisNumber)
                    End If
                End If
            Next
        Next


        ir = 0
        Do While ownFrontier1.Count > 0 OrElse ownFrontier2.Count > 0


            newFrontier1 = New System.Collections.Generic.List(Of Integer)
            newFrontier2 = New System.Collections.Generic.List(Of Integer)


            ' find all direct neighbours of owned cells in area that are not yet owned by me


            For loopctr = 0 To ownFrontier1.Count - 1 ' loop through all unowned group members

                thisNumber = ownFrontier1(loopctr)
                ix = thisNumber \ ihh
                iy = thisNumber Mod ihh


                thisFrontierObj = tempOwner(ix, iy)

                If thisFrontierObj > 0 AndAlso thisFrontierObj <> 1 Then

                    x = ix + Left
                    y = iy + Top

                    For tempdir = 0 To 5 ' cycle through neighbours
                        potPos = ai.TempHexNeighbour(ix, iy, tempdir) ' gets the index to the neighbouring hex at that direction
                        If potPos.onmap AndAlso potPos.x >= 0 AndAlso potPos.y >= 0 AndAlso potPos.x <= w AndAlso potPos.y <= h AndAlso tempOwner(potPos.x, potPos.y) = 0 Then
                            newPos = False

                            ' has iRoad from x,y as from hexside to destination hex:
                            If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir) > -1 Then
                                newPos = True
                            End If

                            If newPos Then
                                tempOwner(potPos.x, potPos.y) = thisFrontierObj
                                newFrontier1.Add(CInt(potPos.x * ihh + potPos.y))
                            End If
                        End If
                    Next

                End If

            Next


            For loopctr = 0 To ownFrontier2.Count - 1 ' loop through all group members that own at one fighter

                thisNumber = ownFrontier2(loopctr)
                ix = thisNumber \ ihh
                iy = thisNumber Mod ihh
                If tempOwner(ix, iy) = 1 Then
                    x = ix + Left
                    y = iy + Top

                    ' generate all possible locations
                    For tempdir = 0 To 5
                        potPos = ai.TempHexNeighbour(ix, iy, tempdir)
                        If potPos.onmap AndAlso potPos.x >= 0 AndAlso potPos.y >= 0 AndAlso potPos.x <= w AndAlso potPos.y <= h AndAlso tempOwner(potPos.x, potPos.y) = 0 Then
                            newPos = False

                            ' has iRoad from x,y as from hexside to destination hex:
                            If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir) > -1 Then
                                newPos = True
                            End If

                            If newPos Then
                                tempOwner(potPos.x, potPos.y) = 1
                                newFrontier2.Add(CInt(potPos.x * ihh + potPos.y))
                            End If
                        End If
                    Next
                End If

            Next

            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 AndAlso ir >= 2 Then Exit Do ' speed bonus only

            ir += 1

            If ir > 9999 Then 'roadcount higher than max direct distance. This if Function should just avoid and endless loop in case the Function is wrong.
                Exit Do
            End If

            ownFrontier1 = newFrontier1
            ownFrontier2 = newFrontier2
        Loop


        ' 2 phase. normal+iRUD.

        For phase = 1 To 2

            Dim isedgeshift As Boolean

            isedgeshift = True
            ir = -1


            ' expand each owner center frontier just one hex until connected with blank unowned-hex region or with other owner

            Do While isedgeshift

                ir += 1
                isedgeshift = False

                For pl = 1 To 2

                    For loopctr = 0 To w

                        x = loopctr + Left


                        For ix = 0 To h

                            y = ix + Top

                            ' Cells claimed in this pass get ir + 1, so the value of a cell
                            ' records the round in which it was reached.
                            If tempOwner(loopctr, ix) = ir AndAlso tempOwner(loopctr, ix) > 0 AndAlso tempOwner(loopctr, ix) Mod 2 = pl Then

                                For iy = 1 To 6

                                    tempdir = iy - 1

                                    potPos = ai.TempHexNeighbour(loopctr, ix, tempdir)
                                    If potPos.onmap AndAlso potPos.x <= Width AndAlso potPos.y <= Height AndAlso tempOwner(potPos.x, potPos.y) = 0 _
                                        AndAlso (pl = 2 OrElse (ai.game.Data.MapObj(0).HexObj(x, y).RiverType(tempdir) = -1 OrElse ai.game.Data.MapObj(0).HexObj(x, y).Bridge(tempdir))) Then

                                        ' allow units either with non-existing iRoads or pl only crossing the rivers at a bridge.

                                        If pl = 1 AndAlso tempOwner(potPos.x, potPos.y) = 0 AndAlso ai.game.Data.MapObj(0).HexObj(x, y).RoadType(tempdir) = -1 AndAlso ai.game.Data.MapObj(0).HexObj(x, y).RiverType(tempdir) > -1 Then

                                            tempOwner(potPos.x, potPos.y) = ir + 1
                                            isedgeshift = True

                                        End If

                                        If pl = 2 AndAlso tempOwner(potPos.x, potPos.y) = 0 Then
                                            tempOwner(potPos.x, potPos.y) = ir + 1
                                            isedgeshift = True


                                        End If

                                    End If

                                Next

                            End If


                        Next

                    Next


                Next

                If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 AndAlso ir >= 2 Then Exit Do ' speed bonus only

                ir += 1

                If ir > 9999 Then 'roadcount higher than max direct distance. This if Function should just avoid and endless loop in case the Function is wrong.
                    Exit Do
                End If


            Loop

        Next


        For x = 0 To w
            For y = 0 To h
                towner.Value(x, y) = tempOwner(x, y)
            Next
        Next
    End Sub

    ''' <summary>
    ''' True for TempCategory 2, 5 or 14, or TempCategory2 14. Top units also count when
    ''' VAR_DC5_ALGO_ALLOWED is 1 and SubProduct is 1.
    ''' </summary>
    Public Function isUnitThatNeedsProtection(ByVal unr As Integer) As Boolean
        If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return True ' hq or rr
        If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True ' hq or rr
        If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return True ' arm
        If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return True ' arm

        If ai.VAR_DC5_ALGO_ALLOWED = 1 And ai.game.Data.SubProduct = 1 Then
            If ai.game.Data.UnitObj(unr).TempTopUnitAbsolute Then Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Same category test as isUnitThatNeedsProtection without the top-unit rule.
    ''' </summary>
    Public Function isUnitThatReallyNeedsProtection(ByVal unr As Integer) As Boolean
        If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return True ' hq or rr
        If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True ' hq or rr
        If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return True ' arm
        If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return True ' arm
        Return False
    End Function
    ''' <summary>
    ''' Tells whether unr may escort protectsUnr. A unit never escorts itself, and units that need
    ''' protection by category cannot escort, except that TempCategory 5 may escort a top unit. Two
    ''' top units never escort each other, and all other pairs return True.
    ''' </summary>
    Public Function isUnitThatProtects(ByVal protectsUnr As Integer, ByVal unr As Integer) As Boolean
        If protectsUnr = unr Then Return False
        ' In this mode leaders are judged by TempTopUnitAbsolute; otherwise TempTopUnit is used.
        If ai.VAR_DC5_ALGO_ALLOWED = 1 And ai.game.Data.SubProduct = 1 Then
            If ai.game.Data.UnitObj(protectsUnr).TempTopUnitAbsolute Then
                ' Checked first, so a TempCategory 5 unit escorts a top unit even when it is a top
                ' unit itself.
                If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True
                If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempTopUnitAbsolute Then Return False ' two leader units can't lead to each other
            Else
                If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempTopUnitAbsolute Then Return False
            End If
        Else
            If ai.game.Data.UnitObj(protectsUnr).TempTopUnit Then
                If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True
                If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempTopUnit Then Return False ' two leader units can't lead to each other
            Else
                If ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
                If ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
            End If
        End If
        Return True
    End Function


End Class
