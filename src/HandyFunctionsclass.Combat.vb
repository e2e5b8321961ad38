' The combat helpers.
Partial Public Class HandyFunctionsclass

    ''' <summary>Recon points as they count in combat: 0 up to RuleVar(56), full recon.</summary>
    Public Function GetEffectiveRecon(ByVal recon As Integer) As Integer
        If game.Data.RuleVar(56) > 0 Then recon = Math.Min(recon, CInt(game.Data.RuleVar(56)))
        Return Math.Max(0, recon)
    End Function

    ''' <summary>True when the hex holds units of a regime hostile to regime.</summary>
    Private Function HexHasEnemy(ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer) As Boolean
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To hex.UnitCounter
            If IsHostileNotSelf(regime, game.Data.UnitObj(hex.UnitList(i)).Regime) Then Return True
        Next
        Return False
    End Function

    ''' <summary>May the unit attack the target hex; .Data = partial share 1-99 %.</summary>
    Public Function CanDoLandAttack2(ByVal unr As Integer, ByVal target As Coordinate) As OrderResult
        ' A land unit next to a passable hex holding enemies, with AP for a round. A unit that also
        ' faces enemies in other hexes around it attacks with an equal share for each of them.
        Dim r As New OrderResult
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        r.Data = 100
        If u.X < 0 Or u.PreDef > -1 Or u.SFCount < 0 Then Return r
        If target.x < 0 Or target.y < 0 Or target.x > d.MapObj(0).MapWidth Or target.y > d.MapObj(0).MapHeight Then Return r
        If Distance(u.X, u.Y, 0, target.x, target.y, 0) <> 1 Then Return r
        If d.LandscapeTypeObj(d.MapObj(0).HexObj(target.x, target.y).LandscapeType).IsSea Then Return r
        If Not HasUnitlandSF(unr) Then Return r
        If GetLowestAp(unr) < CombatClass.ApPerRound Then Return r
        If Not HexHasEnemy(target.x, target.y, u.Regime) Then Return r
        Dim fronts As Integer = 1
        For dir As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(u.X, u.Y, 0, dir)
            If c.onmap AndAlso Not (c.x = target.x And c.y = target.y) AndAlso HexHasEnemy(c.x, c.y, u.Regime) Then fronts += 1
        Next
        r.Data = 100 \ fronts
        r.OK = True
        Return r
    End Function

    ''' <summary>May the unit fire its artillery at the target hex.</summary>
    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal flag As Boolean) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Or target.x < 0 Or target.y < 0 Or target.x > game.Data.MapObj(0).MapWidth Or target.y > game.Data.MapObj(0).MapHeight Then Return False
        Dim dist As Integer = Distance(u.X, u.Y, 0, target.x, target.y, 0)
        If dist < 1 Or dist > GetMaxArtRange(unr) Then Return False
        If GetLowestAp(unr) < CombatClass.ApPerRound Then Return False
        Return VisibleEnemyUnitsInHex(target.x, target.y, 0, u.Regime)
    End Function

    ''' <summary>Units that fire at a unit moving into (x, y).</summary>
    Public Function GetInterceptFireUnits(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxUnits As Integer) As UnitList
        ' Enemies of the moving unit with intercept fire on, AP for a round and their artillery
        ' (or direct fire next to it) reaching the hex; the nearest first.
        Dim d As DataClass = game.Data
        Dim regime As Integer = d.UnitObj(unr).Regime
        Dim found As New List(Of Integer)
        Dim dists As New List(Of Integer)
        For u As Integer = 0 To d.UnitCounter
            Dim unit As UnitClass = d.UnitObj(u)
            If unit.X < 0 Or unit.PreDef > -1 Or unit.SOInterceptFire < 1 Then Continue For
            If Not IsHostileNotSelf(regime, unit.Regime) Then Continue For
            Dim dist As Integer = Distance(unit.X, unit.Y, 0, x, y, 0)
            If dist < 1 Then Continue For
            If GetMaxArtRange(u) < dist And Not (dist = 1 And GetMaxDirectRange(u) >= 1) Then Continue For
            If GetLowestAp(u) < CombatClass.ApPerRound Then Continue For
            Dim at As Integer = 0
            While at < dists.Count AndAlso dists(at) <= dist
                at += 1
            End While
            found.Insert(at, u)
            dists.Insert(at, dist)
        Next
        Dim list As New UnitList
        For i As Integer = 0 To Math.Min(found.Count, maxUnits) - 1
            list.add(found(i))
        Next
        Return list
    End Function

    ''' <summary>Odds simulation for the attack being prepared in EditObj.</summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        ' Fights the battle several times on CombatClass copies, which only read the game. Entries:
        ' Data3 side (1 attacker, 0 defender), Data1 code, Data2 value, Data4 1 for the shown
        ' modifiers; the summary entries (Data4 0) carry runs and outcomes (1001-1004), a blind
        ' attack (2001) and in Weight the power points killed, retreated and kept (3001-3006).
        Dim res As New SimpleStringList
        Dim d As DataClass = game.Data
        Dim units As UnitList = game.EditObj.TempUnitList.Clone()
        Dim orderType As Integer = game.EditObj.OrderType
        Dim target As Coordinate
        target.x = x
        target.y = y
        target.onmap = True
        Dim runs As Integer = If(orderType = 11, 1, 20)
        Dim outcome(3) As Integer
        Dim pp(5) As Integer
        Dim first As CombatClass = Nothing
        For run As Integer = 1 To runs
            Dim c As New CombatClass(game)
            If Not c.Init(target, 1, units, orderType).OK Then Return res
            If run = 1 Then
                first = c
                AddPreviewModifiers(res, c)
            End If
            While c.BattleEnded = 0 And c.CombatRound < 100
                c.DoRound()
            End While
            outcome(c.BattleEnded) += 1
            For i As Integer = 0 To c.ICounter
                Dim ci As CombatIndividualClass = c.IList(i)
                If c.UList(ci.IUlistNr).USupportInterceptFire Then Continue For
                Dim k As Integer = 1 - ci.IAttacker
                If ci.IRetreat > 0 And ci.IKilled = 0 And Not ci.ICapitulate Then
                    k += 2
                ElseIf ci.IKilled = 0 And Not ci.ICapitulate Then
                    k += 4
                End If
                pp(k) += d.SFTypeObj(ci.ISFType).PowerPts
            Next
        Next
        res.Add("runs", 0, 1001, runs)
        res.Add("failed", 0, 1002, outcome(2))
        res.Add("standoff", 0, 1003, outcome(3))
        res.Add("won", 0, 1004, outcome(1))
        Dim blind As Boolean = True
        For u As Integer = 0 To first.UCounter
            If first.UList(u).Uattacker = 0 AndAlso CanWeSeeUnit(first.UList(u).UNr, d.Turn, -1, -1) > 0 Then blind = False
        Next
        If blind Then res.Add("blind", 0, 2001, 1)
        For k As Integer = 0 To 5
            res.Add("loss", CInt(pp(k) / runs), 3001 + k)
        Next
        Return res
    End Function

    ''' <summary>The strengths, troop counts and modifiers of the battle as it starts.</summary>
    Private Sub AddPreviewModifiers(ByVal res As SimpleStringList, ByVal c As CombatClass)
        Dim d As DataClass = game.Data
        Dim hex As HexClass = d.MapObj(0).HexObj(c.TargetX, c.TargetY)
        Dim lt As LandscapeTypeClass = d.LandscapeTypeObj(hex.LandscapeType)
        Dim ranged As Boolean = c.CombatType = 3
        Dim n(1) As Integer
        Dim rdn(1) As Integer
        Dim entr As Integer = 0
        Dim river As Integer = -1
        For i As Integer = 0 To c.ICounter
            If c.UList(c.IList(i).IUlistNr).USupportInterceptFire Then Continue For
            n(c.IList(i).IAttacker) += 1
            rdn(c.IList(i).IAttacker) += c.IList(i).IRdn
            If c.IList(i).IAttacker = 0 Then entr += c.IList(i).IEntrench
        Next
        For u As Integer = 0 To c.UCounter
            If c.UList(u).URiver > -1 Then river = c.UList(u).URiver
        Next
        res.Add("Combat strength#Summed attack value of the attacking troops against the defenders.", 0, 26, c.SideStrength(1), 1, 1)
        res.Add("Troops#Attacking troop items.", 0, 25, n(1), 1, 1)
        If Not ranged Then
            res.Add("Combat strength#Summed defence value of the defending troops against the attackers.", 0, 28, c.SideStrength(0), 0, 1)
        End If
        res.Add("Troops#Defending troop items.", 0, 27, n(0), 0, 1)
        res.Add("Concentric attack#Bonus for attacking from several sides.", 0, 1, CInt((c.ConcentricBonus - 1) * 100), 1, 1)
        res.Add("Attack option#Attack value of the chosen attack option.", 0, 2, CInt((c.AttAttMod - 1) * 100), 1, 1)
        If river > -1 Then
            res.Add("River crossing#Attack penalty for attacking across " & d.RiverTypeObj(river).Name & ".", 0, 3, -CInt(d.RiverTypeObj(river).AttackPenalty(0) * 100), 1, 1)
            res.Add("River#Defence bonus of " & d.RiverTypeObj(river).Name & ".", 0, 4, d.RiverTypeObj(river).TempDefenseBonus, 0, 1)
        End If
        If n(1) > 0 Then res.Add("Readiness#Attack value lost to the attackers' readiness.", 0, 5, CInt(rdn(1) / n(1) / 2) - 50, 1, 1)
        If n(0) > 0 Then
            res.Add("Readiness#Defence value lost to the defenders' readiness.", 0, 6, CInt(rdn(0) / n(0) / 2) - 50, 0, 1)
            res.Add("Entrenchment#Defence bonus of the defenders' entrenchment.", 0, 7, CInt(entr / n(0) / 2), 0, 1)
        End If
        res.Add("Terrain#Defence bonus of " & lt.Name & ".", 0, 8, lt.TempDefenseBonus, 0, 1)
    End Sub

    Public Function CombatPreviewStats_v2(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Return CombatPreviewStats(x, y)
    End Function

    ''' <summary>Share in % of the units' troops hidden at the start of a battle.</summary>
    Public Function GetUnitHiddenTroopsPercWhenCombat(ByVal units As UnitList, ByVal ranged As Boolean) As Integer
        ' Without fog of war none. Otherwise the hex's hide points against the recon of the regime
        ' whose turn it is; troops in contact (not ranged) are found twice as well.
        If Not game.Data.FOWOn Then Return 0
        Dim hidden As Integer = 0
        Dim total As Integer = 0
        For i As Integer = 0 To units.counter
            Dim u As UnitClass = game.Data.UnitObj(units.unr(i))
            If u.X < 0 Then Continue For
            Dim hex As HexClass = game.Data.MapObj(0).HexObj(u.X, u.Y)
            Dim hide As Integer = game.Data.LandscapeTypeObj(hex.LandscapeType).HidePts
            Dim recon As Integer = GetEffectiveRecon(hex.ReconPts(Math.Max(0, game.Data.Turn)))
            Dim perc As Integer = 0
            If hide > 0 Then perc = 100 * hide \ (hide + Math.Max(1, recon))
            If Not ranged Then perc \= 2
            Dim qty As Integer = SumOfSF(units.unr(i), Function(sf As SFClass, t As SFTypeClass) sf.Qty)
            hidden += perc * qty
            total += qty
        Next
        If total = 0 Then Return 0
        Return hidden \ total
    End Function

    ''' <summary>Attack bonus for attacks from several sides: +25 % for each side beyond the first, at most double.</summary>
    Public Function GetConcentricBonus(ByVal sides As Neighbours, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Single
        Dim n As Integer = 0
        For k As Integer = 0 To 5
            If sides.data(k) > 0 Then n += 1
        Next
        If n < 2 Then Return 1
        Return Math.Min(2.0F, 1 + 0.25F * (n - 1))
    End Function

    ''' <summary>The sides of EditObj's target that the units of EditObj.TempUnitList attack from; withArtillery counts units with artillery too.</summary>
    Private Function PrognosisSides(ByVal withArtillery As Boolean) As Neighbours
        Dim sides As New Neighbours
        Dim tx As Integer = game.EditObj.TargetX
        Dim ty As Integer = game.EditObj.TargetY
        For i As Integer = 0 To game.EditObj.TempUnitList.counter
            Dim u As Integer = game.EditObj.TempUnitList.unr(i)
            If Not withArtillery And GetMaxArtRange(u) > 0 Then Continue For
            Dim side As Integer = HexFacing(tx, ty, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0)
            If side >= 1 Then sides.data(side - 1) = 1
        Next
        Return sides
    End Function

    Public Function GetConcentricBonus2Prognosis(ByVal withArtillery As Boolean, ByVal flag As Boolean) As Single
        Return GetConcentricBonus(PrognosisSides(withArtillery), False, flag)
    End Function

    ''' <summary>Stack points the attack prepared in EditObj may bring to the front: RuleVar(31) per side, less those used on the hex this turn.</summary>
    Public Function maxAttackStackPrognosis(ByVal flag As Boolean) As Integer
        Dim sides As Neighbours = PrognosisSides(True)
        Dim n As Integer = 0
        For k As Integer = 0 To 5
            n += sides.data(k)
        Next
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(game.EditObj.TargetX, game.EditObj.TargetY)
        Return Math.Max(0, CInt(game.Data.RuleVar(31)) * n - hex.BattleStack(game.Data.Turn))
    End Function
End Class
