''' <summary>
''' One battle: the units and troop items on both sides, round by round, and its result.
''' Init and DoRound only read the game; EndBattle writes the result into it.
''' </summary>
Public Class CombatClass
    ''' <summary>
    ''' Every read and write of the battle goes through this game: its Data holds the units, hexes
    ''' and rules, and its EditObj supplies the attack option and receives the selection fixes and
    ''' the closing sentence.
    ''' </summary>
    Private game As GameClass

    ' 1/2/9/10 land battle; 3/4 artillery or intercept fire; 5/6 air strike; 11 ambush; 13 air recon
    Public CombatType As Integer
    ''' <summary>
    ''' Init takes this from the regime of the first unit in the attacking list; EndBattle uses it
    ''' as an index into the hex's per-regime arrays.
    ''' </summary>
    Public AttackerRegime As Integer = -1
    ' -1 = none
    Public DefenderRegime As Integer = -1
    Public TargetX As Integer
    Public TargetY As Integer
    ''' <summary>
    ''' This is 0 after Init, and DoRound raises it before anything else, so rounds count from 1.
    ''' The IKilled, IRetreat, IFront and URetreat fields store the round in which something
    ''' happened, which is why a value above 0 means it did.
    ''' </summary>
    Public CombatRound As Integer
    ' 0 running, 1 attacker won, 2 defender held, 3 standoff
    Public BattleEnded As Integer
    ''' <summary>
    ''' These are 1 to 6 only when uncertainty is on; otherwise they stay 0 and AttackValue leaves
    ''' them out. Each one scales a value by 0.85 + dice * 0.05, so a 1 gives 0.9 and a 6 gives
    ''' 1.15.
    ''' </summary>
    Public AttackerDice As Integer
    Public DefenderDice As Integer
    Public InterceptFire As Boolean
    Public breakContactFire As Boolean
    ' Snapshots at the start: the location's structural points and the defender's LIS points
    Public initialStrucDam As Integer
    Public initialLis6 As Integer
    Public attBattleReport As BattleReportClass

    ''' <summary>
    ''' Both lists hold their last used index, -1 when empty, and each grows by one ReDim Preserve
    ''' per entry. An individual finds its unit through IUlistNr, which is an index into UList, not
    ''' a unit number.
    ''' </summary>
    Public UCounter As Integer = -1
    Public UList() As CombatUnitClass = New CombatUnitClass(-1) {}
    Public ICounter As Integer = -1
    Public IList() As CombatIndividualClass = New CombatIndividualClass(-1) {}

    ' The attack option (0 and 3 regular, 1 probe, 2 recon in force, 4 all-out) and what it sets:
    ' attacker hit points and attack factors, the round limit (0 none) and the loss share in %
    ' at which an attacking unit breaks off.
    Public AttackOption As Integer
    ''' <summary>
    ''' In DoRound a hit on an attacker is ignored when a random value in [0, 1) exceeds 1 /
    ''' AttHpMod. At 2.5 that happens 60% of the time, at 1.66 about 40%, and at 0.5 never, because
    ''' 1 / 0.5 is 2.
    ''' </summary>
    Public AttHpMod As Single = 1
    Public AttAttMod As Single = 1
    ''' <summary>
    ''' At 0 there is no limit; otherwise DoRound ends the battle as a standoff once CombatRound
    ''' reaches it.
    ''' </summary>
    Public MaxRounds As Integer
    Public AttRetreatPerc As Integer = 50
    ' Stack points each side may have at the front in a round.
    Public AttStackLimit As Integer
    Public DefStackLimit As Integer
    ''' <summary>
    ''' This multiplies every attacker attack value. Init sets it from the hex sides the attackers
    ''' come from, and only for land battles.
    ''' </summary>
    Public ConcentricBonus As Single = 1
    ' Structural damage dealt to the location on the target hex.
    Public StructuralDamage As Integer

    ' AP an attacking unit spends per round.
    Public Const ApPerRound As Integer = 10
    ' Share of a fair shot (attack against defence) that hits.
    Private Const FireEffect As Single = 0.3

    ''' <summary>
    ''' Order types 11 and 99 set this. A ranged battle has combat type 3, one round and the regular
    ''' attack option; only the attackers fire, and a hit kills or is ignored.
    ''' </summary>
    Private ranged As Boolean
    ''' <summary>
    ''' EndBattle sets this on its first run and returns at once afterwards, since a second run
    ''' would take the losses and AP again and move units twice.
    ''' </summary>
    Private committed As Boolean
    ''' <summary>
    ''' One generator per battle drives the dice, the front order, the hit rolls and the hidden
    ''' troops.
    ''' </summary>
    Private rand As New Random()

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Sets up the battle for target with the attacking units and the order type (99 = intercept fire).</summary>
    Public Function Init(ByVal target As Coordinate, ByVal mode As Integer, ByVal units As UnitList, ByVal orderType As Integer) As OrderResult
        ' Each early exit returns r before OK is set to True, which happens only at the end of a
        ' complete setup.
        Dim r As New OrderResult
        Dim d As DataClass = game.Data
        TargetX = target.x
        TargetY = target.y
        If IsNothing(units) OrElse units.counter < 0 Then Return r
        ' The test rejects only coordinates above MapWidth or MapHeight, so those values
        ' themselves pass as valid indexes.
        If TargetX < 0 Or TargetY < 0 Or TargetX > d.MapObj(0).MapWidth Or TargetY > d.MapObj(0).MapHeight Then Return r
        Dim hex As HexClass = d.MapObj(0).HexObj(TargetX, TargetY)

        InterceptFire = (orderType = 99)
        ranged = (orderType = 11 Or orderType = 99)
        CombatType = If(ranged, 3, 1)
        ' All attackers are counted under the regime of units.unr(0).
        AttackerRegime = d.UnitObj(units.unr(0)).Regime
        DefenderRegime = -1
        ' The first unit in the hex's list that is hostile to the attacker decides the defender.
        ' Units of other hostile regimes in the hex are not added later. A hostile hex owner is
        ' used only when no such unit is found.
        For i As Integer = 0 To hex.UnitCounter
            If game.HandyFunctionsObj.IsHostileNotSelf(AttackerRegime, d.UnitObj(hex.UnitList(i)).Regime) Then
                DefenderRegime = d.UnitObj(hex.UnitList(i)).Regime
                Exit For
            End If
        Next
        If DefenderRegime = -1 And game.HandyFunctionsObj.IsHostileNotSelf(AttackerRegime, hex.Regime) Then DefenderRegime = hex.Regime
        ' No hostile unit and no hostile owner means there is nothing to fight, and r is returned
        ' with OK unset.
        If DefenderRegime = -1 Then Return r

        AttackOption = 0
        ' Ranged and intercept fire always use the regular option 0. A land attack takes the
        ' option chosen in EditObj.
        If Not ranged Then AttackOption = game.EditObj.attackTypeOption
        ' For example, a probe (1) lets attackers ignore 60% of hits but hit at a third of their
        ' strength. It lasts at most 2 rounds, and a unit breaks off once 10% of its items are
        ' out.
        Select Case AttackOption
            Case 1
                AttHpMod = 2.5 : AttAttMod = 0.34 : MaxRounds = 2 : AttRetreatPerc = 10
            Case 2
                AttHpMod = 1.66 : AttAttMod = 0.5 : MaxRounds = 4 : AttRetreatPerc = 25
            Case 4
                AttHpMod = 0.5 : AttAttMod = 1.66 : MaxRounds = 0 : AttRetreatPerc = 75
            Case Else
                AttHpMod = 1 : AttAttMod = 1 : MaxRounds = 0 : AttRetreatPerc = 50
        End Select
        ' Ranged fire and intercept fire last one round.
        If ranged Then MaxRounds = 1
        ' Without uncertainty the dice stay 0, and the uncertainty factors in AttackValue are
        ' skipped.
        If d.UncertaintyOn Then
            AttackerDice = rand.Next(1, 7)
            DefenderDice = rand.Next(1, 7)
        End If
        If hex.Location > -1 Then initialStrucDam = d.LocObj(hex.Location).StructuralPts
        If HasLis(DefenderRegime) Then initialLis6 = d.RegimeObj(DefenderRegime).LisPoints(TargetX, TargetY, 6)

        ' Attackers, each unit once; a regular attack recomputes the partial share.
        Dim sides As New Neighbours
        ' Each entry of sides stands for one of the six hex sides around the target, and a 1 marks
        ' a side that attackers come from.
        For i As Integer = 0 To units.counter
            Dim u As Integer = units.unr(i)
            ' FindUnit skips a unit that appears twice in the list, so its troops are not counted
            ' twice.
            If FindUnit(u) > -1 Then Continue For
            Dim share As Integer = 100
            ' For ranged fire, AddUnit uses this distance to drop items that cannot reach the
            ' target. For a land attack, attackers are not filtered by it.
            Dim dist As Integer = game.HandyFunctionsObj.Distance(TargetX, TargetY, 0, d.UnitObj(u).X, d.UnitObj(u).Y, 0)
            If Not ranged Then
                ' A land attacker that fails CanDoLandAttack2 is left out. res.Data is the share
                ' in percent, and AddUnit treats 0 or 100 and above as the whole unit.
                Dim res As OrderResult = game.HandyFunctionsObj.CanDoLandAttack2(u, target)
                If Not res.OK Then Continue For
                share = res.Data
            End If
            Dim un As Integer = AddUnit(u, 1, share, dist)
            If Not ranged Then
                ' A HexFacing result below 1 marks no side. A side with a river and no bridge
                ' gives the unit URiver, which AttackValue turns into a penalty and DefenceValue
                ' into a defender bonus.
                Dim side As Integer = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, 0, d.UnitObj(u).X, d.UnitObj(u).Y, 0)
                If side >= 1 Then
                    sides.data(side - 1) = 1
                    If hex.RiverType(side - 1) > -1 And Not hex.Bridge(side - 1) Then UList(un).URiver = hex.RiverType(side - 1)
                End If
            End If
        Next
        ' When every attacker was rejected, the battle is not set up.
        If UCounter = -1 Then Return r

        ' Stack points already used on the hex this turn count against the attacker's limit.
        If ranged Then
            ' The limit is RuleVar(834) minus the artillery stack points this regime already used
            ' on the hex, which EndBattle adds to BattleStackArt.
            AttStackLimit = CInt(d.RuleVar(834)) - hex.BattleStackArt(AttackerRegime)
        Else
            ' The limit is RuleVar(31) per side attacked from, minus BattleStack already used. If
            ' RuleVar(31) were 6, attacks from 2 sides with 4 points used would leave 12 - 4 = 8.
            Dim n As Integer = 0
            For s As Integer = 0 To 5
                n += sides.data(s)
            Next
            AttStackLimit = CInt(d.RuleVar(31)) * n - hex.BattleStack(AttackerRegime)
            ConcentricBonus = game.HandyFunctionsObj.GetConcentricBonus(sides, False, False)
        End If
        ' The defender's limit is flat: it does not depend on sides or on earlier battles.
        DefStackLimit = CInt(d.RuleVar(30))

        ' Every unit of the defending regime in the hex joins with its whole strength, and a
        ' distance of 0 means no range filter.
        For i As Integer = 0 To hex.UnitCounter
            Dim u As Integer = hex.UnitList(i)
            If d.UnitObj(u).Regime = DefenderRegime Then AddUnit(u, 0, 100, 0)
        Next
        ' Support from outside the hex is added only to land battles.
        If Not ranged Then AddSupport()

        CombatRound = 0
        BattleEnded = 0
        attBattleReport = New BattleReportClass
        r.OK = True
        Return r
    End Function

    ''' <summary>Defender units outside the hex: artillery in range firing in support, and units in fire brigade mode next to it moving in.</summary>
    Private Sub AddSupport()
        ' A unit is skipped if it belongs to another regime, is off the map (X < 0), has PreDef
        ' above -1, stands on the target itself, or has less than one round's AP.
        Dim d As DataClass = game.Data
        For u As Integer = 0 To d.UnitCounter
            Dim unit As UnitClass = d.UnitObj(u)
            If unit.Regime <> DefenderRegime Or unit.X < 0 Or unit.PreDef > -1 Then Continue For
            If unit.X = TargetX And unit.Y = TargetY Then Continue For
            If game.HandyFunctionsObj.GetLowestAp(u) < ApPerRound Then Continue For
            Dim dist As Integer = game.HandyFunctionsObj.Distance(TargetX, TargetY, 0, unit.X, unit.Y, 0)
            ' The fire brigade test comes first, so an adjacent unit that has both modes joins as
            ' fire brigade, with its whole strength. UfbmRoundEnter marks it for the move into the
            ' hex in EndBattle.
            If unit.FireBrigadeMode > 0 And dist = 1 Then
                Dim un As Integer = AddUnit(u, 0, 100, 0)
                UList(un).UfbmRoundEnter = 1
            ElseIf unit.SOInterceptFire > 0 And game.HandyFunctionsObj.GetMaxArtRange(u) >= dist Then
                Dim un As Integer = AddUnit(u, 0, 100, dist)
                If un > -1 Then UList(un).USupportInterceptFire = True
            End If
        Next
    End Sub

    Private Function HasLis(ByVal regime As Integer) As Boolean
        ' Index 6 of the third dimension is the only one read and written here, so the array must
        ' cover the target coordinates and that index before it is touched.
        Dim lis(,,) As Integer = game.Data.RegimeObj(regime).LisPoints
        Return Not IsNothing(lis) AndAlso lis.GetUpperBound(0) >= TargetX AndAlso lis.GetUpperBound(1) >= TargetY AndAlso lis.GetUpperBound(2) >= 6
    End Function

    ''' <summary>
    ''' This is a linear search by unit number. It returns the UList index, or -1.
    ''' </summary>
    Private Function FindUnit(ByVal unr As Integer) As Integer
        For i As Integer = 0 To UCounter
            If UList(i).UNr = unr Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Adds the unit and one individual per troop item (share % of each sub formation, at least one). dist > 0 keeps only troops that reach that far (ranged fire).</summary>
    Private Function AddUnit(ByVal unr As Integer, ByVal side As Integer, ByVal share As Integer, ByVal dist As Integer) As Integer
        ' unitNr is the index the unit will get. The individuals point to it before the unit is
        ' stored, which stays consistent because the unit is appended only if at least one
        ' individual was added.
        Dim d As DataClass = game.Data
        Dim unit As UnitClass = d.UnitObj(unr)
        Dim cu As New CombatUnitClass
        cu.UNr = unr
        cu.Uattacker = side
        ' UpartialAttack is true only for shares from 1 to 99. It later limits the troops that are
        ' taken and blocks FreeCombatX after a win.
        cu.UpartialAttack = (share > 0 And share < 100)
        If d.UncertaintyOn Then cu.UDice = rand.Next(1, 7)
        Dim hiddenPerc As Integer = 0
        Dim seen As Boolean = True
        ' Only defenders can start hidden. A unit the attacker cannot see hides all its items, and
        ' otherwise each item hides with the chance hiddenPerc, since rand.Next(100) < 30 happens
        ' 30 times in 100.
        If side = 0 And d.FOWOn Then
            Dim ul As New UnitList
            ul.add(unr)
            hiddenPerc = game.HandyFunctionsObj.GetUnitHiddenTroopsPercWhenCombat(ul, ranged)
            seen = game.HandyFunctionsObj.CanWeSeeUnit(unr, AttackerRegime, -1, -1) > 0
        End If
        Dim added As Boolean = False
        Dim unitNr As Integer = UCounter + 1
        For s As Integer = 0 To unit.SFCount
            Dim sf As SFClass = d.SFObj(unit.SFList(s))
            Dim t As SFTypeClass = d.SFTypeObj(sf.Type)
            ' The range filter applies to ranged attackers and to all defenders when dist > 0. An
            ' attacker may use ArtRange or directRange, but a defender needs ArtRange.
            If dist > 0 And ((ranged And side = 1) Or side = 0) Then
                If t.ArtRange < dist And (t.directRange < dist Or side = 0) Then Continue For
            End If
            Dim n As Integer = sf.Qty
            ' The share is rounded up and is at least 1. For example, Qty 7 at 30% gives
            ' ceiling(2.1) = 3, and Qty 1 at 10% gives 1. The loop below also never goes above
            ' Qty.
            If cu.UpartialAttack Then n = Math.Max(1, CInt(Math.Ceiling(sf.Qty * share / 100.0)))
            For i As Integer = 1 To Math.Min(n, sf.Qty)
                Dim ci As New CombatIndividualClass
                ci.IAttacker = side
                ci.IUlistNr = unitNr
                ci.IUnr = unr
                ci.ISFNr = unit.SFList(s)
                ci.ISFType = sf.Type
                ' These are copies taken at the start. Only IRdn changes during the fight, and
                ' EndBattle writes the average back to the sub formation.
                ci.IRdn = sf.Rdn
                ci.IXp = sf.Xp
                ci.IMor = sf.Mor
                ci.IEntrench = sf.CurrentEntrench
                ' A value of 1000 keeps the item hidden until Shoot lowers it, when the item fires
                ' or is hit.
                If Not seen OrElse rand.Next(100) < hiddenPerc Then ci.IvisibleFromRound = 1000
                ICounter += 1
                ReDim Preserve IList(ICounter)
                IList(ICounter) = ci
                added = True
            Next
        Next
        ' When no troop item qualified, nothing was added to either list, and the caller gets -1.
        If Not added Then Return -1
        UCounter += 1
        ReDim Preserve UList(UCounter)
        UList(UCounter) = cu
        Return UCounter
    End Function

    Private Function Active(ByVal i As Integer) As Boolean
        Dim ci As CombatIndividualClass = IList(i)
        ' An individual fights only while it is not killed, retreated or captured, and its unit
        ' has not retreated, has not died and has already entered (UfbmRoundEnter <= CombatRound).
        If ci.IKilled > 0 Or ci.IRetreat > 0 Or ci.ICapitulate Then Return False
        Dim cu As CombatUnitClass = UList(ci.IUlistNr)
        Return cu.URetreat = 0 And cu.UDead = 0 And cu.UfbmRoundEnter <= CombatRound
    End Function

    ''' <summary>The active individuals of a side that fit in its stack limit this round, in random order; one always fits.</summary>
    Private Function SelectFront(ByVal side As Integer, ByVal limit As Integer) As List(Of Integer)
        Dim pool As New List(Of Integer)
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker = side AndAlso Active(i) Then
                ' Support fire comes only in the first round and takes no stack points.
                If UList(IList(i).IUlistNr).USupportInterceptFire And CombatRound > 1 Then Continue For
                ' Inserting each index at a random position of the list built so far gives a
                ' random order, so a different group makes up the front each round.
                pool.Insert(rand.Next(pool.Count + 1), i)
            End If
        Next
        Dim front As New List(Of Integer)
        Dim used As Integer = 0
        For Each i As Integer In pool
            Dim f As Integer = game.Data.SFTypeObj(IList(i).ISFType).Frontage
            If UList(IList(i).IUlistNr).USupportInterceptFire Then f = 0
            ' The front is filled greedily, and a later smaller item can still fit. With a limit
            ' of 5 and frontages 4, 3 and 1 in that order, the 4 and the 1 are taken. The first
            ' item is taken even if the limit is 0 or below.
            If used + f <= limit Or front.Count = 0 Then
                front.Add(i)
                used += f
                ' EndBattle adds the frontage of every attacker item that was ever on the front to
                ' the hex's stack use.
                IList(i).IFront = CombatRound
            End If
        Next
        Return front
    End Function

    ''' <summary>Attack value of shooter s against individual t, with the modifiers of the shooter's side.</summary>
    Public Function AttackValue(ByVal s As Integer, ByVal t As Integer) As Single
        Dim d As DataClass = game.Data
        Dim st As SFTypeClass = d.SFTypeObj(IList(s).ISFType)
        Dim tgroup As Integer = d.SFTypeObj(IList(t).ISFType).UnitGroup
        Dim cu As CombatUnitClass = UList(IList(s).IUlistNr)
        Dim v As Single
        If (ranged Or cu.USupportInterceptFire) And st.ArtRange > 0 Then
            ' Units that fire from range use the artillery table; everything else uses the direct
            ' table, both indexed by the target's unit group.
            v = st.AttackArt(tgroup)
        Else
            v = st.AttackPower(tgroup)
        End If
        ' Readiness and experience scale the base value. With base 10, readiness 100 and
        ' experience 0 it stays 10, readiness 50 gives 7.5, and readiness 100 with experience 100
        ' gives 15.
        v *= (0.5 + IList(s).IRdn / 200.0F) * (1 + IList(s).IXp / 200.0F)
        If IList(s).IAttacker = 1 Then
            ' Only attackers get the landscape modifier, the attack option and the bonus for
            ' attacking from several sides.
            v *= st.CombatModAtt(d.MapObj(0).HexObj(TargetX, TargetY).LandscapeType) * AttAttMod * ConcentricBonus
            If cu.URiver > -1 Then v *= 1 - d.RiverTypeObj(cu.URiver).AttackPenalty(st.UnitGroup)
            If d.UncertaintyOn Then v *= 0.85F + AttackerDice * 0.05F
        ElseIf d.UncertaintyOn Then
            v *= 0.85F + DefenderDice * 0.05F
        End If
        ' The side die and the unit's own die multiply. An attacker die of 6 and a unit die of 1
        ' give 1.15 * 0.9 = 1.035.
        If d.UncertaintyOn Then v *= 0.85F + cu.UDice * 0.05F
        Return v
    End Function

    ''' <summary>Defence value of individual t against shooter s; defenders get the terrain, river and entrenchment.</summary>
    Public Function DefenceValue(ByVal t As Integer, ByVal s As Integer) As Single
        Dim d As DataClass = game.Data
        Dim tt As SFTypeClass = d.SFTypeObj(IList(t).ISFType)
        Dim sgroup As Integer = d.SFTypeObj(IList(s).ISFType).UnitGroup
        ' Defence uses the target's table entry for the shooter's unit group. Half of it does not
        ' depend on readiness: readiness 0 gives 0.5 and readiness 100 gives 1.
        Dim v As Single = tt.DefensePower(sgroup) * (0.5 + IList(t).IRdn / 200.0F)
        If IList(t).IAttacker = 0 Then
            Dim lt As Integer = d.MapObj(0).HexObj(TargetX, TargetY).LandscapeType
            ' For example, CombatModDef 1.2, a TempDefenseBonus of 25 and entrenchment 100 give
            ' 1.2 * 1.25 * 1.5 = 2.25 times the value.
            v *= tt.CombatModDef(lt) * (1 + d.LandscapeTypeObj(lt).TempDefenseBonus / 100.0F) * (1 + IList(t).IEntrench / 200.0F)
            Dim su As CombatUnitClass = UList(IList(s).IUlistNr)
            ' The river bonus depends on the shooter's unit, so a defender gets it only against
            ' attackers that cross a river.
            If su.URiver > -1 Then v *= 1 + d.RiverTypeObj(su.URiver).TempDefenseBonus / 100.0F
        End If
        Return v
    End Function

    ''' <summary>Combat strength of a side: each individual's mean attack (attacker) or defence (defender) value against the other side.</summary>
    Public Function SideStrength(ByVal side As Integer) As Integer
        ' Support fire units are left out on both sides. Every other individual counts, even one
        ' already killed or retreated, and the total is rounded by CInt.
        Dim total As Single = 0
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker <> side Or UList(IList(i).IUlistNr).USupportInterceptFire Then Continue For
            Dim sum As Single = 0
            Dim n As Integer = 0
            For j As Integer = 0 To ICounter
                If IList(j).IAttacker = side Or UList(IList(j).IUlistNr).USupportInterceptFire Then Continue For
                If side = 1 Then sum += AttackValue(i, j) Else sum += DefenceValue(i, j)
                n += 1
            Next
            If n > 0 Then total += sum / n
        Next
        Return CInt(total)
    End Function

    ''' <summary>Resolves one round.</summary>
    Public Sub DoRound()
        ' Once the battle has ended, further calls do nothing.
        If BattleEnded > 0 Then Exit Sub
        Dim d As DataClass = game.Data
        CombatRound += 1
        For i As Integer = 0 To UCounter
            ' A unit that fell back (mode 1) in the last round is marked as gone at the start of
            ' this one.
            If UList(i).URetreat > 0 And UList(i).URetreatMode = 1 And UList(i).URetreated = 0 Then UList(i).URetreated = CombatRound
        Next

        ' The fronts are chosen before anyone fires, so items hit this round still shoot back, and
        ' both sides fire at once.
        Dim attFront As List(Of Integer) = SelectFront(1, AttStackLimit)
        Dim defFront As List(Of Integer) = SelectFront(0, DefStackLimit)
        ' Support fire only shoots; it is not a target.
        Dim defTargets As New List(Of Integer)
        For Each i As Integer In defFront
            If Not UList(IList(i).IUlistNr).USupportInterceptFire Then defTargets.Add(i)
        Next

        ' Both sides fire at once; the hits are applied afterwards.
        Dim hits As New List(Of Integer)
        ' With no defender to target, the attackers do not shoot at all.
        If defTargets.Count > 0 Then
            For Each s As Integer In attFront
                Shoot(s, defTargets, hits)
            Next
        End If
        ' In ranged fire the defenders do not return fire.
        If Not ranged Then
            For Each s As Integer In defFront
                Shoot(s, attFront, hits)
            Next
        End If
        ' One individual can be in the list several times. The check below skips it after it has
        ' been killed, retreated or captured, but a hit that was ignored leaves it open to the
        ' next one.
        For Each t As Integer In hits
            Dim ci As CombatIndividualClass = IList(t)
            If ci.IKilled > 0 Or ci.IRetreat > 0 Or ci.ICapitulate Then Continue For
            ' Every hit costs 10 readiness, even one the attacker's hit points then ignore.
            ci.IRdn = Math.Max(0, ci.IRdn - 10)
            ' The attack option's hit points let an attacker absorb some hits.
            If ci.IAttacker = 1 AndAlso rand.NextDouble() > 1 / AttHpMod Then Continue For
            ' In ranged fire half of the hits that land kill, and the rest do nothing. In a land
            ' battle half kill, and the rest make the item retreat, or capitulate for a defender
            ' unit that has no hex to fall back to.
            If ranged OrElse rand.NextDouble() < 0.5 Then
                If ranged And rand.NextDouble() < 0.5 Then Continue For
                ci.IKilled = CombatRound
            ElseIf ci.IAttacker = 0 And UList(ci.IUlistNr).URetreatX = -1 And Not UList(ci.IUlistNr).USupportInterceptFire Then
                FindRetreat(ci.IUlistNr)
                If UList(ci.IUlistNr).URetreatX = -1 Then ci.ICapitulate = True Else RetreatIndividual(t)
            Else
                RetreatIndividual(t)
            End If
        Next
        ' Being on the front costs each item 3 readiness per round, whether it was hit or not.
        For Each i As Integer In attFront
            IList(i).IRdn = Math.Max(0, IList(i).IRdn - 3)
        Next
        For Each i As Integer In defFront
            IList(i).IRdn = Math.Max(0, IList(i).IRdn - 3)
        Next

        ' Units: AP, losses, break-off, breaks and capitulations.
        For u As Integer = 0 To UCounter
            Dim cu As CombatUnitClass = UList(u)
            ' Units that have already left, died or only give support fire are not checked again.
            If cu.URetreat > 0 Or cu.UDead > 0 Or cu.USupportInterceptFire Then Continue For
            Dim total As Integer = 0, lost As Integer = 0, dead As Integer = 0, act As Integer = 0
            For i As Integer = 0 To ICounter
                If IList(i).IUlistNr <> u Then Continue For
                total += 1
                ' dead counts only killed and captured items, while lost also counts those that
                ' retreated.
                If IList(i).IKilled > 0 Or IList(i).ICapitulate Then dead += 1
                If Active(i) Then act += 1 Else lost += 1
            Next
            If total = 0 Then Continue For
            If dead = total Then
                cu.UDead = 1
                Continue For
            End If
            ' With items left but none of them active, the unit counts as having fallen back.
            If act = 0 Then
                cu.URetreat = CombatRound
                cu.URetreatMode = 1
                Continue For
            End If
            ' For example, 4 of 10 items out gives 40%. A regular attacker with the 50% limit
            ' fights on, while a probe with the 10% limit breaks off.
            Dim lossPerc As Integer = CInt(100 * lost / total)
            If cu.Uattacker = 1 Then
                ' AP is spent only after a round the unit survived. EndBattle takes it from the
                ' game, so GetLowestAp still shows the AP from before the battle.
                cu.UApSpend += ApPerRound
                If lossPerc >= AttRetreatPerc Then
                    BreakOff(u, 1, False)
                ElseIf game.HandyFunctionsObj.GetLowestAp(cu.UNr) - cu.UApSpend < ApPerRound Then
                    ' Out of AP: the unit stops where it stands.
                    cu.URetreat = CombatRound
                    cu.URetreatMode = 2
                End If
            ElseIf Not ranged Then
                ' A defender withdraws when the share it has left falls below its SODefendPercent:
                ' 50% left against a setting of 60 means it goes. With no retreat hex, mode 5
                ' makes it capitulate.
                If 100 - lossPerc < d.UnitObj(cu.UNr).SODefendPercent Then
                    FindRetreat(u)
                    BreakOff(u, If(cu.URetreatX > -1, 1, 5), False)
                ElseIf lossPerc >= 50 AndAlso rand.Next(100) < lossPerc Then
                    FindRetreat(u)
                    BreakOff(u, If(cu.URetreatX > -1, 1, 5), True)
                End If
            End If
        Next

        ' The end.
        Dim attActive As Boolean = False
        Dim defActive As Boolean = False
        ' Support fire units do not count as a defender that is still holding.
        For i As Integer = 0 To ICounter
            If Active(i) Then
                If IList(i).IAttacker = 1 Then
                    attActive = True
                ElseIf Not UList(IList(i).IUlistNr).USupportInterceptFire Then
                    defActive = True
                End If
            End If
        Next
        ' Ranged fire always ends after its single round. It counts as 1 when no defender is left,
        ' and 2 otherwise.
        If ranged Then
            BattleEnded = If(defActive, 2, 1)
        ElseIf Not defActive And attActive Then
            BattleEnded = 1
        ElseIf Not defActive And Not attActive Then
            BattleEnded = 3
        ElseIf Not attActive Then
            BattleEnded = 2
        ElseIf MaxRounds > 0 And CombatRound >= MaxRounds Then
            BattleEnded = 3
        End If
        ' Units that fell back in the final round are marked now, because no next round will do
        ' it.
        If BattleEnded > 0 Then
            For i As Integer = 0 To UCounter
                If UList(i).URetreat > 0 And UList(i).URetreatMode = 1 And UList(i).URetreated = 0 Then UList(i).URetreated = CombatRound
            Next
        End If
    End Sub

    Private Sub Shoot(ByVal s As Integer, ByVal targets As List(Of Integer), ByVal hits As List(Of Integer))
        ' Each shooter picks one random target. The hit chance is 0.3 * a / (a + max(1, v)): a =
        ' 10 and v = 10 give 0.15, and v = 0 gives 0.3 * 10 / 11, about 0.27.
        If targets.Count = 0 Then Exit Sub
        Dim t As Integer = targets(rand.Next(targets.Count))
        Dim a As Single = AttackValue(s, t)
        Dim v As Single = DefenceValue(t, s)
        ' The rounded attack value is recorded even when it is 0 and no shot follows.
        IList(s).ILastAttackDone = CInt(a)
        If a <= 0 Then Exit Sub
        ' Firing gives the shooter away.
        If IList(s).IvisibleFromRound > CombatRound Then IList(s).IvisibleFromRound = CombatRound
        ' Every attacker shot with a positive value adds one structural damage point, whether it
        ' hits or not.
        If IList(s).IAttacker = 1 Then StructuralDamage += 1
        If rand.NextDouble() < FireEffect * a / (a + Math.Max(1, v)) Then
            hits.Add(t)
            If IList(t).IvisibleFromRound > CombatRound Then IList(t).IvisibleFromRound = CombatRound
        End If
    End Sub

    Private Sub RetreatIndividual(ByVal i As Integer)
        ' Both fields store the round, so the item is out of Active at once.
        IList(i).IRetreat = CombatRound
        IList(i).IRetreated = CombatRound
        IList(i).IRetreatMode = 1
    End Sub

    ''' <summary>The unit leaves the fight: mode 1 falls back, 2 is out of AP, 5 cannot get away and capitulates.</summary>
    Private Sub BreakOff(ByVal u As Integer, ByVal retreatMode As Integer, ByVal breaks As Boolean)
        ' Only items still fighting change. Killed and captured ones stay as they are, so
        ' EndBattle still counts them as losses.
        UList(u).URetreat = CombatRound
        UList(u).URetreatMode = retreatMode
        UList(u).UBreaks = breaks
        For i As Integer = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 And IList(i).IRetreat = 0 And Not IList(i).ICapitulate Then
                IList(i).IBroken = breaks
                If retreatMode = 5 Then
                    IList(i).ICapitulate = True
                Else
                    RetreatIndividual(i)
                End If
            End If
        Next
    End Sub

    ''' <summary>Finds a neighbour of the target where the defending unit can fall back: on the map, passable, friendly and free of enemies and attackers.</summary>
    Private Sub FindRetreat(ByVal u As Integer)
        ' A retreat hex, once found, is kept. Among the valid neighbours, the one with the fewest
        ' stack points wins, and on a tie the strict < keeps the lower direction.
        Dim d As DataClass = game.Data
        Dim cu As CombatUnitClass = UList(u)
        If cu.URetreatX > -1 Then Exit Sub
        Dim best As Integer = Integer.MaxValue
        For dir As Integer = 1 To 6
            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, 0, dir)
            If Not c.onmap Then Continue For
            Dim h As HexClass = d.MapObj(0).HexObj(c.x, c.y)
            If d.LandscapeTypeObj(h.LandscapeType).IsSea Then Continue For
            If Not game.HandyFunctionsObj.IsAlliedOrSelf(DefenderRegime, h.Regime) Then Continue For
            Dim blocked As Boolean = False
            For i As Integer = 0 To h.UnitCounter
                ' Any hostile unit blocks the hex, not only the attacker's units.
                If game.HandyFunctionsObj.IsHostileNotSelf(DefenderRegime, d.UnitObj(h.UnitList(i)).Regime) Then blocked = True
            Next
            If blocked Then Continue For
            Dim stack As Integer = game.HandyFunctionsObj.GetHexStackPts(c.x, c.y, 0)
            If stack < best Then
                best = stack
                cu.URetreatX = c.x
                cu.URetreatY = c.y
            End If
        Next
    End Sub

    ''' <summary>A unit number after unit removed is taken out of Data.UnitObj; -1 for removed itself.</summary>
    Private Function ShiftedUnit(ByVal unr As Integer, ByVal removed As Integer) As Integer
        ' This maps a unit number to the one it has after unit removed is dropped and higher
        ' numbers move down. With 5 removed, 7 becomes 6, 3 stays 3, and 5 becomes -1.
        If unr = removed Then Return -1
        If unr > removed Then Return unr - 1
        Return unr
    End Function

    ''' <summary>Commits the result to the game.</summary>
    Public Sub EndBattle()
        ' The order matters. Losses, readiness, AP and empty sub formations are handled first, and
        ' dead units are removed last, because every step before indexes d.UnitObj by the numbers
        ' stored in UList.
        If committed Then Exit Sub
        committed = True
        Dim d As DataClass = game.Data
        Dim hex As HexClass = d.MapObj(0).HexObj(TargetX, TargetY)

        ' Losses: every item killed or taken prisoner leaves its sub formation.
        Dim lostPP(1) As Integer
        Dim lostQty(1) As Integer
        Dim stackUsed As Integer = 0
        For i As Integer = 0 To ICounter
            Dim ci As CombatIndividualClass = IList(i)
            Dim t As SFTypeClass = d.SFTypeObj(ci.ISFType)
            ' Each attacker item that ever stood on the front adds its frontage once, whatever
            ' happened to it.
            If ci.IAttacker = 1 And ci.IFront > 0 Then stackUsed += t.Frontage
            If ci.IKilled > 0 Or ci.ICapitulate Then
                ' Each lost item takes exactly one from its sub formation's quantity, which is
                ' never pushed below 0.
                d.SFObj(ci.ISFNr).Qty = Math.Max(0, d.SFObj(ci.ISFNr).Qty - 1)
                lostPP(ci.IAttacker) += t.PowerPts
                lostQty(ci.IAttacker) += 1
            End If
        Next
        ' Readiness of the sub formations: the mean of their items that fought on.
        Dim sfs As New Dictionary(Of Integer, List(Of Integer))
        ' Only surviving items count. A sub formation with none left keeps its old readiness, and
        ' its quantity has reached 0.
        For i As Integer = 0 To ICounter
            If IList(i).IKilled = 0 And Not IList(i).ICapitulate Then
                If Not sfs.ContainsKey(IList(i).ISFNr) Then sfs(IList(i).ISFNr) = New List(Of Integer)
                sfs(IList(i).ISFNr).Add(IList(i).IRdn)
            End If
        Next
        For Each kv As KeyValuePair(Of Integer, List(Of Integer)) In sfs
            ' The mean is rounded by CInt: 80, 70 and 65 give 71.67, which becomes 72.
            d.SFObj(kv.Key).Rdn = CInt(kv.Value.Average())
        Next

        For u As Integer = 0 To UCounter
            Dim cu As CombatUnitClass = UList(u)
            Dim unit As UnitClass = d.UnitObj(cu.UNr)
            If cu.Uattacker = 1 Then
                unit.DidAttack = True
                For s As Integer = 0 To unit.SFCount
                    ' Every sub formation of an attacking unit pays at least one round of AP, also
                    ' those left out of a partial attack. A unit that broke off in round 1 has
                    ' already spent 10.
                    d.SFObj(unit.SFList(s)).Ap = Math.Max(0, d.SFObj(unit.SFList(s)).Ap - Math.Max(cu.UApSpend, ApPerRound))
                Next
            End If
            ' The loop walks backwards, so removing one sub formation does not skip the next. A
            ' unit with none left dies.
            For s As Integer = unit.SFCount To 0 Step -1
                If d.SFObj(unit.SFList(s)).Qty = 0 Then unit.RemoveSF(unit.SFList(s))
            Next
            If unit.SFCount = -1 Then cu.UDead = 1
        Next

        ' The two regimes' power points are credited crosswise: what one side lost, the other
        ' killed.
        If AttackerRegime > -1 And DefenderRegime > -1 Then
            hex.PowerPointsLost(AttackerRegime) += lostPP(1)
            hex.PowerPointsKilled(DefenderRegime) += lostPP(1)
            hex.PowerPointsLost(DefenderRegime) += lostPP(0)
            hex.PowerPointsKilled(AttackerRegime) += lostPP(0)
        End If

        ' Defenders fall back; a won land battle leaves none behind, those cut off surrender.
        Dim won As Boolean = (BattleEnded = 1 And Not ranged)
        For u As Integer = 0 To UCounter
            Dim cu As CombatUnitClass = UList(u)
            If cu.Uattacker = 1 Or cu.UDead > 0 Or cu.USupportInterceptFire Then Continue For
            Dim unit As UnitClass = d.UnitObj(cu.UNr)
            ' Defenders still on the target move to their retreat hex if they lost the hex or fell
            ' back. If there is no such hex, they die and are removed below.
            If (won Or (cu.URetreat > 0 And cu.URetreatMode = 1)) And unit.X = TargetX And unit.Y = TargetY Then
                FindRetreat(u)
                If cu.URetreatX > -1 Then
                    d.MapObj(0).HexObj(unit.X, unit.Y).RemoveUnitList(cu.UNr)
                    unit.X = cu.URetreatX
                    unit.Y = cu.URetreatY
                    d.MapObj(0).HexObj(unit.X, unit.Y).AddUnitList(cu.UNr)
                Else
                    cu.UDead = 1
                End If
            ElseIf cu.UfbmRoundEnter > 0 And BattleEnded = 2 Then
                ' Fire brigade units that held take up position in the hex.
                d.MapObj(0).HexObj(unit.X, unit.Y).RemoveUnitList(cu.UNr)
                unit.X = TargetX
                unit.Y = TargetY
                hex.AddUnitList(cu.UNr)
            End If
        Next
        ' The hex changes owner. Only full-strength attackers that neither died nor retreated get
        ' FreeCombatX, and its Y is not set here.
        If won Then
            hex.Regime = AttackerRegime
            For u As Integer = 0 To UCounter
                Dim cu As CombatUnitClass = UList(u)
                If cu.Uattacker = 1 And cu.UDead = 0 And cu.URetreat = 0 And Not cu.UpartialAttack Then d.UnitObj(cu.UNr).FreeCombatX = TargetX
            Next
        End If

        ' Figures of the hex: stack points used, AP penalty, the location and traffic.
        If ranged Then
            hex.BattleStackArt(AttackerRegime) += stackUsed
        Else
            hex.BattleStack(AttackerRegime) += stackUsed
            hex.BattlePenalty(AttackerRegime) += CombatRound * ApPerRound \ 2
        End If
        ' Structural damage, one point per attacker shot, is taken from the location unless its
        ' type is invincible.
        If hex.Location > -1 AndAlso Not d.LocTypeObj(d.LocObj(hex.Location).Type).Invincible Then
            d.LocObj(hex.Location).StructuralPts = Math.Max(0, d.LocObj(hex.Location).StructuralPts - StructuralDamage)
        End If
        ' The defender's LIS value at index 6 rises by 5 for each round fought.
        If HasLis(DefenderRegime) Then d.RegimeObj(DefenderRegime).LisPoints(TargetX, TargetY, 6) += CombatRound * 5

        ' Dead units go, the highest number first so the lower ones keep theirs.
        Dim dead As New List(Of Integer)
        For u As Integer = 0 To UCounter
            If UList(u).UDead > 0 Then
                Dim unit As UnitClass = d.UnitObj(UList(u).UNr)
                hex.SupplyLost(unit.Regime) += unit.Supply
                ' Supply of a dead attacker unit counts as killed by the defender, and supply of
                ' any other unit as killed by the attacker.
                hex.SupplyKilled(If(unit.Regime = AttackerRegime, DefenderRegime, AttackerRegime)) += unit.Supply
                dead.Add(UList(u).UNr)
            End If
        Next
        ' Removing units from the highest number down keeps the numbers of those still to be
        ' removed valid. After each removal, the selected and ordering unit numbers are shifted to
        ' match.
        dead.Sort()
        dead.Reverse()
        For Each unr As Integer In dead
            d.RemoveUnit(unr)
            game.EditObj.UnitSelected = ShiftedUnit(game.EditObj.UnitSelected, unr)
            game.EditObj.OrderUnit = ShiftedUnit(game.EditObj.OrderUnit, unr)
        Next

        ' The result text is chosen by BattleEnded, and ranged fire is described the same way for
        ' results 1 and 2.
        Dim result As String = "standoff"
        If BattleEnded = 1 Then result = If(ranged, "the fire ended", "the attacker took the hex")
        If BattleEnded = 2 Then result = If(ranged, "the fire ended", "the defender held")
        ' The sentence states the rounds fought and the troop items lost: the attacker's first,
        ' then the defender's.
        game.EditObj.CombatOneSentence = d.RegimeObj(AttackerRegime).Name & " attacked " & d.RegimeObj(DefenderRegime).Name & " at " & TargetX.ToString & "," & TargetY.ToString & " in " & CombatRound.ToString & " rounds: " & result & ". Lost " & lostQty(1).ToString & " against " & lostQty(0).ToString & " troop items."
    End Sub
End Class
