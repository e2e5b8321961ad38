''' <summary>
''' Supplies scenario-specific hooks that the AI object in ai calls during its turn. Most hooks
''' return a neutral value: the input unchanged, 1, 0, True or False. A few compute real values from
''' game state. UpdateVictoryDefeatRulevars reads victory settings from library variables, turns the
''' net kill balance into a VP offset and writes victory, defeat and last-round thresholds into ai.
''' CustomRuleInitVars runs CustomRuleInitVars_Gar, which sizes the garrison and fortress rules by
''' comparing counts of VP hexes with the unit count of the regime on turn, and all results are
''' shared through fields of ai and the global TGame.Data.
''' </summary>
Public Class CustomDC2AICalls
    Public ai As DC2AIClass

    ''' <summary>
    ''' Keeps the caller's AI object; every hook that reads or writes a VAR_ setting goes through
    ''' this field.
    ''' </summary>
    Sub New(ByRef tai As DC2AIClass) 'constructor
        ai = tai
    End Sub

    ''' <summary>
    ''' Returns attval unchanged, whatever the attacker type, defender type or air setting.
    ''' </summary>
    Public Function ModAttackValue(ByVal attTyp As Integer, ByVal defTyp As Integer, ByVal attval As Integer, ByVal airEnabled As Boolean) As Integer
        ModAttackValue = attval
    End Function

    ''' <summary>
    ''' Returns False for every pair of regimes, so no relation is treated as not at war.
    ''' </summary>
    Public Function TargetRegimeRelationIsActuallyNotWar(ByVal regnr As Integer, ByVal targetregnr As Integer, Optional ByVal isMove As Boolean = False) As Boolean
        Return False
    End Function

    Public Sub SetExtraTempVariables()
        Dim pass As Integer
    End Sub

    ''' <summary>
    ''' Zones type 1 gives a multiplier of 1; any other zones type gives 2.
    ''' </summary>
    Public Function CustomStrategicReserveMultiplier() As Integer
        If ai.VAR_ZONES_TYPE = 1 Then
            Return 1
        End If
        Return 2
    End Function

    ''' <summary>
    ''' Passes tHelpCombat through unchanged for every regime.
    ''' </summary>
    Public Function CustomHelpCombatModifier(ByVal tHelpCombat As Integer, ByVal forRegimeNr As Integer) As Integer
        Return tHelpCombat
    End Function

    ''' <summary>
    ''' Returns 1 for every unit, so it never scales the frontline unit ratio weight.
    ''' </summary>
    Public Function CustomRuleInitFrontlines_UnitRatioWeightModifier(ByVal unr As Integer) As Single
        Return 1
    End Function

    Public Function CustomRuleInitFrontlines_MLAalreadySet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns True for every phase.
    ''' </summary>
    Public Function CustomStrategicReserveDelegateToFrontline(ByVal phase As Integer) As Boolean
        Return True
    End Function

    Public Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(ByVal unr As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Runs only when VAR_DC5_ALGO_ALLOWED is 1 and the product number is 6; otherwise ai's VP
    ''' thresholds are left as they were.
    ''' </summary>
    Public Sub UpdateVictoryDefeatRulevars()
        If ai.VAR_DC5_ALGO_ALLOWED = 1 And TGame.Data.Product = 6 Then
            Dim regimeA, regimeB, col1, row1, kills As Integer
            Dim majorA, minorA, majorB, minorB, DivideCaus As Integer
            Dim lastRound As Integer
            Dim killModifier, libVarNr As Integer

            With TGame.Data
                ' Each setting is looked up by name in "VR Basic Lib". A missing variable keeps
                ' the default set just before it: -1 for the regimes and thresholds, 0 for the
                ' divider and the last round.
                libVarNr = .FindLibVar("VictoryRegimeA", "VR Basic Lib")
                regimeA = -1
                If libVarNr > -1 Then
                    regimeA = TGame.Data.LibVarObj(libVarNr).value
                End If

                libVarNr = .FindLibVar("VictoryRegimeB", "VR Basic Lib")
                regimeB = -1
                If libVarNr > -1 Then
                    regimeB = TGame.Data.LibVarObj(libVarNr).value
                End If
                ' Stops early when neither victory regime holds a positive number, leaving every
                ' ai threshold untouched.
                If regimeA <= 0 And regimeB <= 0 Then
                    Exit Sub
                End If

                libVarNr = .FindLibVar("VictoryMajorA", "VR Basic Lib")
                majorA = -1
                If libVarNr > -1 Then
                    majorA = TGame.Data.LibVarObj(libVarNr).value
                End If

                libVarNr = .FindLibVar("VictoryMinorA", "VR Basic Lib")
                minorA = -1
                If libVarNr > -1 Then
                    minorA = TGame.Data.LibVarObj(libVarNr).value
                End If


                libVarNr = .FindLibVar("VictoryMajorB", "VR Basic Lib")
                majorB = -1
                If libVarNr > -1 Then
                    majorB = TGame.Data.LibVarObj(libVarNr).value
                End If

                libVarNr = .FindLibVar("VictoryMinorB", "VR Basic Lib")
                minorB = -1
                If libVarNr > -1 Then
                    minorB = TGame.Data.LibVarObj(libVarNr).value
                End If

                ' A divider of 0, whether missing or stored as 0, later sets the casualty offset
                ' to 0.
                libVarNr = .FindLibVar("VictoryCasualtyDivider", "VR Basic Lib")
                DivideCaus = 0
                If libVarNr > -1 Then
                    DivideCaus = TGame.Data.LibVarObj(libVarNr).value
                End If

                libVarNr = .FindLibVar("VictoryLastRound", "VR Basic Lib")
                lastRound = 0
                If libVarNr > -1 Then
                    lastRound = TGame.Data.LibVarObj(libVarNr).value
                End If
            End With
            ' Takes the count CheckRegimeKills reports for regime A and scales it by the
            ' casualtyModifier percentage stored for regime B. Example: 500 with a modifier of 80
            ' gives 400.
            kills = TGame.EventRelatedObj.CheckRegimeKills(regimeA, -1, -1, 1)
            killModifier = Val(TGame.EventRelatedObj.CheckLibVarRegime(regimeB, "VR Basic Lib", "casualtyModifier", 0))
            ' A modifier of 0 or below, including a missing one, leaves the count unscaled. The
            ' scaled result is a Double stored into an Integer, so it rounds to even: 333 at 50
            ' gives 166.5, stored as 166.
            If killModifier > 0 Then
                kills = kills * (killModifier / 100)
            End If
            ' Mirror of the step above: regime B's count, scaled by regime A's casualtyModifier.
            Dim kills2 As Integer = TGame.EventRelatedObj.CheckRegimeKills(regimeB, -1, -1, 1)
            killModifier = Val(TGame.EventRelatedObj.CheckLibVarRegime(regimeA, "VR Basic Lib", "casualtyModifier", 0))
            If killModifier > 0 Then
                kills2 = kills2 * (killModifier / 100)
            End If

            Dim killBalance As Integer
            ' Net kills are taken from the side whose turn it is. If Turn is neither regime,
            ' killBalance stays 0.
            If ai.game.Data.Turn = regimeA Then
                killBalance = kills - kills2
            ElseIf ai.game.Data.Turn = regimeB Then
                killBalance = kills2 - kills
            End If

            ' The offset is the kill balance divided by DivideCaus and floored by Int. A balance
            ' of 250 with divider 100 gives 2, and -250 gives -3 because Int rounds toward
            ' negative infinity.
            Dim VpModifier As Integer = 0
            If DivideCaus > 0 Then
                killBalance = Int(killBalance / DivideCaus)
                VpModifier = killBalance
            Else
                killBalance = 0
            End If
            If killBalance > 0 Then
                libVarNr = libVarNr
            End If

            Dim totalVP1, totalVP2, totalVP3 As Integer
            totalVP1 = 0
            totalVP2 = 0
            totalVP3 = 0
            ' Both loops include MapWidth and MapHeight. totalVP1 sums the VP of every hex, while
            ' totalVP2 and totalVP3 sum only hexes owned by regime A and regime B.
            For col1 = 0 To TGame.Data.MapObj(0).MapWidth
                For row1 = 0 To TGame.Data.MapObj(0).MapHeight
                    totalVP1 += TGame.Data.MapObj(0).HexObj(col1, row1).VP
                    If regimeA = TGame.Data.MapObj(0).HexObj(col1, row1).Regime Then
                        totalVP2 += TGame.Data.MapObj(0).HexObj(col1, row1).VP
                    End If
                    If regimeB = TGame.Data.MapObj(0).HexObj(col1, row1).Regime Then
                        totalVP3 += TGame.Data.MapObj(0).HexObj(col1, row1).VP
                    End If
                Next
            Next
            ' For regime A, victory is the mean of A's major and minor thresholds, and defeat is
            ' B's minor. Example: majorA 100, minorA 60, modifier 4 gives victory 76. Math.Round rounds
            ' a .5 mean to even, so 80.5 gives 80.
            If ai.game.Data.Turn = regimeA Then
                ' For regime A, a positive VpModifier (A ahead on net kills) lowers both the
                ' victory and the defeat threshold by that amount.
                ai.VAR_VP_AT_VICTORY = Math.Round((majorA + minorA) / 2) - VpModifier
                ai.VAR_VP_AT_DEFEAT = minorB - VpModifier
            ElseIf ai.game.Data.Turn = regimeB Then
                'overrule the defaults as I want to reduce VP's owned from losers point of view instead of settings the winning/losing vp difference
                ai.VAR_VP_AT_VICTORY = totalVP1 - (Math.Round((majorB + minorB) / 2) - VpModifier)
                ' For regime B, both thresholds are the map total minus A-side values. Example:
                ' total 200, majorB 100, minorB 60, modifier 4 gives victory 200 - (80 - 4) = 124. With
                ' minorA 60, defeat is 200 - 60 - 4 = 136.
                ai.VAR_VP_AT_DEFEAT = totalVP1 - minorA - VpModifier
            End If

            ' Set whenever the regime check passes, even when neither regime is on turn; 0 when
            ' the library variable is missing.
            ai.VAR_VP_LAST_ROUND = lastRound
        End If
    End Sub

    ''' <summary>
    ''' Returns True for every map size and every setting.
    ''' </summary>
    Public Function CustomDoStrategicIterations() As Boolean
        Dim totalHexes As Integer
        totalHexes = TGame.Data.MapObj(0).MapWidth * TGame.Data.MapObj(0).MapHeight
        If totalHexes >= 40000 Then
            If ai.VAR_DC5_ALGO_ALLOWED >= 1 Then
            End If
        End If
        Return True
    End Function

    Public Function GetUnitPowerModifier(ByVal unr As Integer) As Single
        Return 1
    End Function
    Public Function HasCustumCalls() As Boolean
        Return True
    End Function
    Public Function StrategicReserveModForUnit(ByVal unr As Integer) As Single
        StrategicReserveModForUnit = 1
    End Function

    ''' <summary>
    ''' Sums held plus requested fuel over the regime's units, then raises every supply-source
    ''' location in hexes owned by the regime on turn to at least that total. Example: units with
    ''' 30+20 and 10+0 give 60. A source holding 45 rises to 60, and one holding 80 keeps 80.
    ''' </summary>
    Public Sub CustomAfterInitialization()
        Dim fuel As Integer = 0
        Dim a As Integer
        For a = 0 To TGame.Data.UnitCounter
            ' Only units with PreDef -1 that belong to the regime on turn add to the total.
            If TGame.Data.UnitObj(a).PreDef = -1 And TGame.Data.UnitObj(a).Regime = TGame.Data.Turn Then
                fuel = fuel + TGame.Data.UnitObj(a).FuelRequested + TGame.Data.UnitObj(a).Fuel
            End If
        Next
        Dim ty1 As Integer, x1 As Integer, y1 As Integer
        For a = 0 To TGame.Data.LocCounter
            x1 = TGame.Data.LocObj(a).X
            y1 = TGame.Data.LocObj(a).Y


            'check location fuelstatus
            'is this location a supply source?
            If TGame.Data.MapObj(0).HexObj(x1, y1).Regime = TGame.Data.Turn Then
                ty1 = TGame.Data.LocObj(a).Type
                If TGame.Data.LocTypeObj(ty1).isSupplySource Then
                    If fuel > TGame.Data.LocObj(a).fuel Then
                        TGame.Data.LocObj(a).fuel = fuel
                    End If
                End If
            End If
        Next
    End Sub

    Public Function CustomRuleHQtoFrontAssign_UnitInCorrectFront_SeeSSHQasSeperateHQ(ByVal unr As Integer) As Boolean
        Return False
    End Function
    Public Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ() As Boolean
        Return False
    End Function
    Public Function CustomRuleHQtoFrontAssign_ModifyScore1(ByRef frontlines As AIMatrix, ByRef tempFront As AIFront, ByVal hq As  Integer, ByVal sshq As Integer, ByVal curEnm As Integer, ByVal curFr As Integer) As Single
        Return 1
    End Function
    Public Function CustomRuleTheaterModifiers_VpModifier(ByVal x As Integer, ByVal y As Integer) As Single
        Return 1
    End Function


    Public Sub CustomRuleHQtoFrontAssign_CustomScripting_BeforeHqsToFrontAssigns(ByRef hqlist As AIUnitList, ByRef fronts As AIFrontList)
    End Sub

    Public Sub CustomRuleInitFrontlines_ResetMatrixes()
    End Sub

    Public Function CustomRule_MakeFrontsFromDefensiveZones_NoUnitsAssignedNeeded() As Boolean
        Return False
    End Function
    Public Function CustomRuleHQtoFrontAssign_howmanySSHQperDefensiveZone(ByVal defZoneNr As Integer) As Integer
        Return 0
    End Function

    Public Function CustomRuleTheater_MinimalAttackModifier(ByVal x As Integer, ByVal y As Integer, ByVal currentMinimal As Single) As Single
        Return 1
    End Function
    Public Function CustomRuleWorld_ExtraTroopsOnHex(ByVal x As Integer, ByVal y As Integer, ByVal curTroops As Integer) As Integer
        Return 0
    End Function
    Public Function CustomRuleHQToFrontAssign_SetScore(ByVal totalScore As Integer, ByVal score1 As Single, ByVal score2 As Single, ByVal score3 As Single) As Integer
        Return totalScore
    End Function

    ''' <summary>
    ''' Later checks override earlier ones: 1 by default, 0.1 when the historical has more than one
    ''' subunit, 0.025 for TempCategory 2, 4 or 5, and 0.0125 for a top unit. A unit whose
    ''' historical has BattleGroup -1 then gets 25% more, so a top unit becomes 0.015625.
    ''' </summary>
    Public Function CustomAllowedAsStrategicReserve(ByVal unr As Integer) As Single
        Dim x As Single = 1
        If TGame.HandyFunctionsObj.GetHistoricalsSubUnitCount(TGame.Data.UnitObj(unr).Historical) > 1 Then
            x = 0.1
        End If
        If TGame.Data.UnitObj(unr).TempCategory = 5 Then
            x = 0.025
        End If
        If TGame.Data.UnitObj(unr).TempCategory = 2 Then
            x = 0.025
        End If
        If TGame.Data.UnitObj(unr).TempCategory = 4 Then
            x = 0.025
        End If
        If TGame.Data.UnitObj(unr).TempTopUnit Then
            x = 0.0125
        End If
        If TGame.Data.UnitObj(unr).Historical > -1 Then

            If TGame.Data.HistoricalUnitObj(TGame.Data.UnitObj(unr).Historical).BattleGroup = -1 Then
                x *= 1.25

            End If
        End If
        Return x
    End Function


    Public Function CustomRuleInitVars()
        ' Garrison and fortress values are recomputed only while RuleVar(602) is below 1; the
        ' zones-type-1 SSHQ size is set either way.
        If TGame.Data.RuleVar(602) < 1 Then
            Call CustomRuleInitVars_Gar()
        End If

        If ai.VAR_ZONES_TYPE = 1 Then
            ai.VAR_SSHQ_SIZE1 = 6
            ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE = ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE
            ai.VAR_ALLOW_THREAT_ENCIRCLE = ai.VAR_ALLOW_THREAT_ENCIRCLE
        End If
    End Function

    Public Function CustomRuleInitVars_Gar()
        Dim a, b, c As Integer, min_minor_vp_for_city As Boolean
        Dim totalUnits As Integer = 0
        Dim totalvalue_capital As Integer = 0
        Dim totalvalue_50 As Integer = 0
        Dim totalvalue_even As Integer = 0
        Dim totalvalue_ge10 As Integer = 0
        ' Counts units of the regime on turn that are on the map (X > -1) with PreDef -1. These
        ' set the budget that the hex counts below are compared against.
        For a = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(a).X > -1 And ai.game.Data.UnitObj(a).Regime = ai.game.Data.Turn And ai.game.Data.UnitObj(a).PreDef = -1 Then
                totalUnits += 1
            End If
        Next
        For b = 0 To ai.game.Data.MapObj(0).MapWidth
            For c = 0 To ai.game.Data.MapObj(0).MapHeight

                ' Each hex lands in one bucket only: 20+ counts as capital, 10 to 19 as ge10, 5 to
                ' 9 as 50, and 2 to 4 as even. Hexes under 2 VP are ignored.
                If ai.game.Data.MapObj(0).HexObj(b, c).VP >= 20 Then
                    totalvalue_capital += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(b, c).VP >= 10 Then
                    totalvalue_ge10 += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(b, c).VP >= 5 Then
                    totalvalue_50 += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(b, c).VP >= 2 Then
                    totalvalue_even += 1
                End If

            Next
        Next
        ' Both rules start at 0 so that, when no branch below matches, their minimum VP and
        ' distance remain 0.
        ai.VAR_GARRISON_RULE1_MIN_VP = 0
        ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 0
        ai.VAR_GARRISON_RULE2_MIN_VP = 0
        ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 0
        ai.VAR_GARRISON_MIN_VP_ALWAYS = 0
        ' totalUnits is an Integer, so scaling rounds: 7 units under zones type 1 gives 4.62,
        ' stored as 5. Zones type 2 raises the count by half.
        If ai.VAR_ZONES_TYPE = 2 Then
            totalUnits = totalUnits * 1.5
        ElseIf ai.VAR_ZONES_TYPE = 1 Then
            totalUnits = totalUnits * 0.66
        End If
        min_minor_vp_for_city = False

        ' Rule 1 tries the widest VP class first. The fewer such hexes per unit, the larger the
        ' enemy distance. Example: 90 units and 8 hexes of VP 2 or more give 8 <= CInt(90/9) = 10,
        ' so minimum VP 2 at distance 12.
        If (totalvalue_even + totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 9) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            min_minor_vp_for_city = True
        ElseIf (totalvalue_even + totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 7) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10
            min_minor_vp_for_city = True
        ElseIf (totalvalue_even + totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 8
            min_minor_vp_for_city = True
        ElseIf (totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 5
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            min_minor_vp_for_city = True
        ElseIf totalvalue_ge10 <= CInt(totalUnits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 10
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            min_minor_vp_for_city = True
        End If

        ' Rule 2 only counts hexes of VP 5 or more, then 10 or more. Its distance grows with map
        ' width but never drops below the first argument of Max. Example: MapWidth 120 in the
        ' first branch gives Max(22, Round(26.67)) = 27.
        If (totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(22, Math.Round(ai.game.Data.MapWidth / 4.5))
            min_minor_vp_for_city = True
        ElseIf (totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 9) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(18, Math.Round(ai.game.Data.MapWidth / 5.5))
            min_minor_vp_for_city = True
        ElseIf (totalvalue_50 + totalvalue_ge10) <= CInt(totalUnits / 7) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(16, Math.Round(ai.game.Data.MapWidth / 8))
            min_minor_vp_for_city = True
        ElseIf totalvalue_ge10 <= CInt(totalUnits / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(18, Math.Round(ai.game.Data.MapWidth / 5.5))
            min_minor_vp_for_city = True
        ElseIf totalvalue_ge10 <= CInt(totalUnits / 8) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(16, Math.Round(ai.game.Data.MapWidth / 8))
            min_minor_vp_for_city = True
        End If

        ' Fortress mode takes the highest VP class that exists but has fewer hexes than one per 35
        ' units in zones type 2, or one per 100 otherwise. Example: 700 units and 3 capital hexes
        ' give 3 < 20, so the minimum VP is 20. With no match, VAR_FORTRESSMODE_MIN_VP keeps its
        ' previous value.
        If ai.VAR_ZONES_TYPE = 2 Then
            If totalvalue_capital > 0 And totalvalue_capital < (totalUnits / 35) Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf totalvalue_ge10 > 0 And totalvalue_ge10 < (totalUnits / 35) Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf totalvalue_50 > 0 And totalvalue_50 < (totalUnits / 35) Then
                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If
        Else
            ' Outside zones type 2 the distances are capped at 20 and 10, so the 27 from the width
            ' example becomes 20.
            If ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE > 20 Then
                ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 20
            End If
            If ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE > 10 Then
                ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10
            End If
            If totalvalue_capital > 0 And totalvalue_capital < (totalUnits / 100) Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf totalvalue_ge10 > 0 And totalvalue_ge10 < (totalUnits / 100) Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf totalvalue_50 > 0 And totalvalue_50 < (totalUnits / 100) Then

                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If
        End If
    End Function
End Class
