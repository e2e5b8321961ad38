Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Tests combat on the sample game's front: a two-unit Westland attack on (10,11), its result, the
''' stack limit, the side-effect-free preview and the windows around a battle.
''' </summary>
Public Class CombatTests
    ' In the sample game Westland's 2nd Infantry Division (3) and 3rd Armoured Brigade (4) stand
    ' at (9,11), next to Eastmark's 11th Rifle Division (12) at (10,11).
    Private Const Inf As Integer = 3
    Private Const Arm As Integer = 4
    Private Const Rifles As Integer = 12

    ''' <summary>
    ''' Every test starts with the attack already ordered: both Westland units in TempUnitList,
    ''' OrderType 2 and target (10,11).
    ''' </summary>
    Private Shared Function Sample() As GameClass
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(Inf)
        game.EditObj.TempUnitList.add(Arm)
        game.EditObj.OrderType = 2
        game.EditObj.TargetX = 10
        game.EditObj.TargetY = 11
        Return game
    End Function

    ''' <summary>
    ''' Coordinate is a structure, so each call returns its own copy of the target hex.
    ''' </summary>
    Private Shared Function Target() As Coordinate
        Dim c As Coordinate
        c.x = 10
        c.y = 11
        c.onmap = True
        Return c
    End Function

    ''' <summary>
    ''' BinaryFormatter writes the whole DataClass graph; equal byte arrays show that no serialized
    ''' field changed.
    ''' </summary>
    Private Shared Function Snapshot(ByVal d As DataClass) As Byte()
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, d)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Fights battles on the target until one ends as wanted (at most 200 tries) and returns it.</summary>
    Private Shared Function Fight(ByVal game As GameClass, ByVal wanted As Func(Of CombatClass, Boolean)) As CombatClass
        For i As Integer = 1 To 200
            Dim c As New CombatClass(game)
            ' Asserting OK makes a refused attack fail at once instead of running 200 empty tries.
            Assert.True(c.Init(Target(), 1, game.EditObj.TempUnitList, 2).OK)
            While c.BattleEnded = 0
                c.DoRound()
            End While
            If wanted(c) Then Return c
        Next
        Throw New Xunit.Sdk.XunitException("no battle ended as wanted")
    End Function

    <Fact>
    Public Sub ABattleEndsAndItsLossesAreWrittenToTheUnits()
        Dim game As GameClass = Sample()
        Dim c As CombatClass = Fight(game, Function(b) True)
        Assert.InRange(c.BattleEnded, 1, 3)
        Dim sf As Integer = game.Data.UnitObj(Inf).SFList(0)
        ' Items of the division's first sub formation that were killed or capitulated; that
        ' formation starts with 12 items.
        Dim lost As Integer = c.IList.Where(Function(i) i.ISFNr = sf AndAlso (i.IKilled > 0 Or i.ICapitulate)).Count()
        Dim spent As Integer = c.UList.First(Function(u) u.UNr = Inf).UApSpend

        c.EndBattle()

        Assert.Equal("2nd Infantry Division", game.Data.UnitObj(Inf).Name)
        Assert.Equal(12 - lost, game.Data.SFObj(sf).Qty)
        ' Action points start at 100, and a unit that spent less than one round's ApPerRound is
        ' still charged that amount.
        Assert.Equal(100 - Math.Max(spent, CombatClass.ApPerRound), game.Data.SFObj(sf).Ap)
        Assert.True(game.Data.UnitObj(Inf).DidAttack)
        Assert.True(game.Data.MapObj(0).HexObj(10, 11).BattleStack(0) > 0)
        Assert.Contains("attacked Eastmark", game.EditObj.CombatOneSentence)
    End Sub

    <Fact>
    Public Sub TheBeatenDefenderFallsBackOrSurrendersWhenCutOff()
        ' A single rifle item holds the hex; with a friendly hex behind it, it falls back there.
        Dim game As GameClass = Sample()
        game.Data.SFObj(game.Data.UnitObj(Rifles).SFList(0)).Qty = 1
        ' The predicate waits for a battle with result 1 in which the last listed unit retreated
        ' and is not dead.
        Fight(game, Function(b) b.BattleEnded = 1 And b.UList.Last().URetreat > 0 And b.UList.Last().UDead = 0).EndBattle()
        Dim h As HexClass = game.Data.MapObj(0).HexObj(10, 11)
        Assert.Equal(0, h.Regime)
        ' Distance 1 means the retreat went to a neighbouring hex.
        Assert.Equal(1, game.HandyFunctionsObj.Distance(10, 11, 0, game.Data.UnitObj(Rifles).X, game.Data.UnitObj(Rifles).Y, 0))
        Assert.Contains(Rifles, game.Data.MapObj(0).HexObj(game.Data.UnitObj(Rifles).X, game.Data.UnitObj(Rifles).Y).UnitList)

        ' Cut off (every neighbour Westland's), it surrenders and leaves the game; the units
        ' after it move down one number, in the unit table and in the hexes.
        game = Sample()
        game.Data.SFObj(game.Data.UnitObj(Rifles).SFList(0)).Qty = 1
        ' Giving all six neighbours to regime 0 leaves no hex to fall back to.
        For dir As Integer = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(10, 11, 0, dir)
            game.Data.MapObj(0).HexObj(n.x, n.y).Regime = 0
        Next
        Dim c As CombatClass = Fight(game, Function(b) b.BattleEnded = 1 And b.IList.Last().ICapitulate)
        ' The unit count is read before EndBattle so the drop by one can be checked.
        Dim count As Integer = game.Data.UnitCounter
        c.EndBattle()
        Assert.Equal(count - 1, game.Data.UnitCounter)
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(10, 11).UnitCounter)
        ' Number 12 now belongs to the unit that followed the surrendered one in the table.
        Assert.Equal("12th Tank Brigade", game.Data.UnitObj(Rifles).Name)
        Assert.Equal(Rifles, game.Data.MapObj(0).HexObj(11, 12).UnitList(0))
    End Sub

    <Fact>
    Public Sub OnlyTheStackLimitFightsEachRound()
        ' 30 per side attacked from, 27 of them already used on the hex this turn: 3 left.
        Dim game As GameClass = Sample()
        ' With the 30-item limit, 27 already used leaves 3, which Init reports as AttStackLimit.
        game.Data.MapObj(0).HexObj(10, 11).BattleStack(0) = 27
        Dim c As New CombatClass(game)
        c.Init(Target(), 1, game.EditObj.TempUnitList, 2)
        Assert.Equal(3, c.AttStackLimit)
        c.DoRound()
        Dim front = c.IList.Where(Function(i) i.IAttacker = 1 And i.IFront = 1)
        Assert.InRange(front.Sum(Function(i) game.Data.SFTypeObj(i.ISFType).Frontage), 1, 3)
        c.EndBattle()
        ' Each round can add at most the 3 items left, so after n rounds the stack lies between 28
        ' and 27 + 3n.
        Assert.InRange(game.Data.MapObj(0).HexObj(10, 11).BattleStack(0), 28, 27 + 3 * c.CombatRound)
    End Sub

    <Fact>
    Public Sub ThePreviewLeavesTheGameUnchanged()
        Dim game As GameClass = Sample()
        Dim before As Byte() = Snapshot(game.Data)
        Dim p As SimpleStringList = game.HandyFunctionsObj.CombatPreviewStats_v2(10, 11)
        Assert.Equal(before, Snapshot(game.Data))
        ' Looks up a code in Data1 within 0..Counter and returns the Data2 value at the same
        ' index; a missing code gives index -1 and the lookup throws.
        Dim value = Function(code As Integer) p.Data2(Array.IndexOf(p.Data1, code, 0, p.Counter + 1))
        Assert.True(value(26) > 0 And value(28) > 0)
        Assert.Equal(20, value(1001))
        ' The three codes 1002 to 1004 split the same 20 that code 1001 reports.
        Assert.Equal(20, value(1002) + value(1003) + value(1004))
    End Sub

    <Fact>
    Public Sub ACancelledAttackChangesNothing()
        Dim game As GameClass = Sample()
        game.SelectX = 10
        game.SelectY = 11
        game.EditObj.udsUnitOrderMode = 1
        game.HandyFunctionsObj.RedimTempValue(9999)
        game.HandyFunctionsObj.RedimTempValue2(0)
        Dim before As Byte() = Snapshot(game.Data)
        Dim screen As New ScreenClass(game, -1, game.FormRef)
        ' PopupValue 22 together with command (5, 14) makes the screen open the combat selection
        ' popup.
        game.EditObj.PopupValue = 22
        screen.DoCommands(MakeCommand(5, 14))
        Assert.IsType(Of CombatSelectWindowClass)(screen.PopupWindow)
        ' Key 27 is Escape, which closes the popup.
        screen.HandleKeyPress(27)
        Assert.Null(screen.PopupWindow)
        ' A counter of -1 means the unit list was emptied again.
        Assert.Equal(-1, game.EditObj.TempUnitList.counter)
        Assert.Equal(before, Snapshot(game.Data))
    End Sub

    <Fact>
    Public Sub OkAfterTheBattleOpensThePendingCardsUnitChoice()
        Dim game As GameClass = Sample()
        game.TempCombat = Fight(game, Function(b) True)
        Dim win As New CombatResultWindowClass2(game, 768)
        ' Rally (card 0) picks its unit once the battle is over.
        game.EditObj.DoCardSlot = 0
        ' The OK button is found by part type and button text, not by its position.
        Dim i As Integer = Enumerable.Range(0, win.SubPartCounter + 1).First(Function(n) TypeOf win.SubPartList(n) Is TextButtonPartClass AndAlso CType(win.SubPartList(n), TextButtonPartClass).ButtonText = "OK")
        Dim ret As WindowReturnClass = win.HandleMouseClick(win.SubPartX(i) + 1, win.SubPartY(i) + 1, 1)
        Assert.Equal(3, game.EditObj.PopupValue)
        ' The window asks the screen for command (5, 10), with PopupValue 3 set for the card's
        ' unit choice.
        Assert.Equal(5, ret.CommandType(0))
        Assert.Equal(10, ret.CommandData(0))
    End Sub

    <Fact>
    Public Sub ARedrawBeforeTheFirstRoundKeepsTheInitialAverages()
        Dim game As GameClass = Sample()
        game.TempCombat = New CombatClass(game)
        Assert.True(game.TempCombat.Init(Target(), 1, game.EditObj.TempUnitList, 2).OK)
        Dim win As New CombatResultWindowClass2(game, 768)
        ' Init sets StartRdn(1) before any round is fought.
        Dim rdn As Integer = game.EditObj.StartRdn(1)
        Assert.True(rdn > 0)
        ' A redraw before the first round must keep the value Init set.
        win.dostuff()
        Assert.Equal(rdn, game.EditObj.StartRdn(1))
    End Sub

    <Fact>
    Public Sub ArtilleryPreviewOpensTheFirePopupOnlyOnATarget()
        Dim game As GameClass = Sample()
        game.EditObj.OrderType = 0
        Dim win As New MapWindowClass2(game, 0, 200)
        ' The 1st Artillery Regiment (5) at 8,5 previews its targets: 10th Rifle Division at 10,4.
        game.SelectX = 8
        game.SelectY = 5
        game.EditObj.UnitSelected = 5
        ' Selected in move mode first, as the play screen opens, then in artillery mode.
        game.EditObj.udsUnitOrderMode = 1
        win.UdsClickUnit(8, 5, 0, False)
        game.EditObj.udsUnitOrderMode = 11
        win.UdsClickUnit(8, 5, 0, False)
        Assert.Equal(11, game.EditObj.OrderType)
        game.EditObj.PopupValue = -1
        ' Hex 7,8 (centre 460, 432) holds no enemy.
        win.HandleMouseClick(460, 432, 2)
        Assert.NotEqual(22, game.EditObj.PopupValue)
        ' Hex 10,4 (centre 640, 216).
        win.HandleMouseClick(640, 216, 2)
        Assert.Equal(22, game.EditObj.PopupValue)
        ' The clicked hex becomes the target.
        Assert.Equal({10, 4}, {game.EditObj.TargetX, game.EditObj.TargetY})
    End Sub

    ''' <summary>
    ''' Wraps one (kind, value) command as a window would return it, so tests can pass it straight
    ''' to DoCommands.
    ''' </summary>
    Private Shared Function MakeCommand(ByVal kind As Integer, ByVal value As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        r.AddCommand(kind, value)
        Return r
    End Function
End Class
