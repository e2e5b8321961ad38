''' <summary>
''' Tests the top resource bar, the card view and the bottom bar on a fresh sample game per test,
''' driving each window through its own HandleMouseClick as a player's click would. TitleOf and
''' ClickMouse find mouse areas by title or by data value, and ClickPartAt finds a sub-part by its
''' exact top-left position. An assert that TitleOf returns "" proves a panel is not drawn. Where a
''' screen is involved, the WindowReturnClass a click returns is passed to ScreenClass.DoCommands,
''' so the screen carries out what the window asked.
''' </summary>
Public Class BarsAndCardsTests
    ''' <summary>
    ''' GetUninitializedObject creates the Form1 without running its constructor, so its fields keep
    ''' their default values.
    ''' </summary>
    Private Shared Function Sample() As GameClass
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        ' The windows read FormRef; a form that was never shown stands in for the main window.
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        Return game
    End Function

    ''' <summary>
    ''' Scans areas 0 through MouseCounter inclusive and returns the first title containing part, or
    ''' "" when none does.
    ''' </summary>
    Private Shared Function TitleOf(ByVal win As WindowClass, ByVal part As String) As String
        For i As Integer = 0 To win.MouseCounter
            If win.MouseTitle(i).Contains(part) Then Return win.MouseTitle(i)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Clicks 5 pixels inside the top-left corner of the first area carrying data, with button 1.
    ''' It throws rather than return Nothing, so a missing area fails the test with its data value.
    ''' </summary>
    Private Shared Function ClickMouse(ByVal win As WindowClass, ByVal data As Integer) As WindowReturnClass
        For i As Integer = 0 To win.MouseCounter
            If win.MouseData(i) = data Then Return win.HandleMouseClick(win.MouseRect(i).X + 5, win.MouseRect(i).Y + 5, 1)
        Next
        Throw New Xunit.Sdk.XunitException("no mouse area " & data)
    End Function

    ''' <summary>
    ''' A sub-part is matched only by its exact position, so a layout change makes this throw with
    ''' the coordinates it looked for.
    ''' </summary>
    Private Shared Sub ClickPartAt(ByVal win As WindowClass, ByVal x As Integer, ByVal y As Integer)
        For i As Integer = 0 To win.SubPartCounter
            If win.SubPartX(i) = x And win.SubPartY(i) = y Then
                win.HandleMouseClick(x + 5, y + 5, 1)
                Exit Sub
            End If
        Next
        Throw New Xunit.Sdk.XunitException("no sub-part at " & x & "," & y)
    End Sub

    Private Shared Function CardView(ByVal game As GameClass) As TabCardsWindowClass2
        Dim lower As WindowClass = Nothing
        ' The same rectangle, 75 pixels below the top, is passed as both areas: the view sits
        ' under a 75-pixel top bar, as in ClosingTheCardViewRedrawsTheTopBar.
        Dim r As New Rectangle(0, 75, 1600, 780)
        ' The card view clones the map matrices that the map window allocates.
        game.HandyFunctionsObj.RedimTempValue(9999)
        game.HandyFunctionsObj.RedimTempValue2(9999)
        game.HandyFunctionsObj.RedimTempValueSpecial(0)
        game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        game.HandyFunctionsObj.RedimTempCameFrom()
        game.HandyFunctionsObj.RedimTempAttack(True)
        ' Without category rows the view lists every card of the hand.
        game.Data.RuleVar(905) = 0
        Return New TabCardsWindowClass2(game, lower, r, r)
    End Function

    <Fact>
    Public Sub VictorySlotShowsTheBandOfTheScoreOnEachSide()
        Dim game As GameClass = Sample()
        game.Data.RuleVar(708) = 1
        Dim lower As WindowClass = Nothing
        ' Each check builds a new bar, so its title reflects the hexes as changed just before.
        Dim r As New Rectangle(0, 0, game.ScreenWidth, 75)
        ' Westland holds 15 of the 30 VP: between the minor thresholds (20 and 12).
        Assert.StartsWith("Draw", TitleOf(New ResourceWindowClass2(game, lower, r), "Draw"))
        ' 100 more power points killed, divided by 10, add 10 VP for Westland.
        game.Data.MapObj(0).HexObj(9, 4).PowerPointsKilled(0) = 100
        Assert.StartsWith("Westland Major Victory", TitleOf(New ResourceWindowClass2(game, lower, r), "Victory"))
        ' By the same divide-by-10 rule, 200 points in the second slot are worth 20 VP and move
        ' the band over to Eastmark.
        game.Data.MapObj(0).HexObj(10, 4).PowerPointsKilled(1) = 200
        Assert.StartsWith("Eastmark Major Victory", TitleOf(New ResourceWindowClass2(game, lower, r), "Victory"))
    End Sub

    <Fact>
    Public Sub PlayingACardPaysItsPPAndACardWithTooLittlePPIsRefused()
        Dim game As GameClass = Sample()
        Dim cards As TabCardsWindowClass2 = CardView(game)
        ' Hand slot 1 holds Air reconnaissance (5 PP).
        ClickMouse(cards, 101)
        ' The test takes the last sub-part, the one added when the card was selected, as its play
        ' button.
        Dim play As Integer = cards.SubPartCounter
        cards.HandleMouseClick(cards.SubPartX(play) + 5, cards.SubPartY(play) + 5, 1)
        ' 45 left after a 5 PP card means the hand started with 50 PP.
        Assert.Equal(45, game.Data.RegimeObj(0).ResPts)
        ' Two cards were in hand, slots 0 and 1; after one is played the counter falls from 1 to
        ' 0.
        Assert.Equal(0, game.Data.RegimeObj(0).ActionCardCounter)
        ' Rally (10 PP) with 3 PP: the button is shown disabled and the card stays in hand.
        game.Data.RegimeObj(0).ResPts = 3
        ' Rebuilds the popup so the play button reflects the new 3 PP.
        cards.PopUpRefresh()
        ClickMouse(cards, 100)
        play = cards.SubPartCounter
        cards.HandleMouseClick(cards.SubPartX(play) + 5, cards.SubPartY(play) + 5, 1)
        Assert.Equal(3, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(0, game.Data.RegimeObj(0).ActionCardCounter)
        game.ProcessingObj.PlayCard(0, 0, False)
        Assert.Equal(0, game.Data.RegimeObj(0).ActionCard(0))
    End Sub

    <Fact>
    Public Sub BottomBarTabsShowTheirPanels()
        Dim game As GameClass = Sample()
        game.Data.RuleVar(461) = 1
        ' The supply base Depot West, with no unit on its hex.
        game.SelectX = 6
        game.SelectY = 5
        Dim bar As New PlayExtraWindowClass2(game)
        Assert.Equal("", TitleOf(bar, "SUPPLY POINTS"))
        ClickPartAt(bar, 1, 74)
        Assert.Equal(101, game.EditObj.SetViewModeExtraNr)
        Assert.Equal("SUPPLY POINTS", TitleOf(bar, "SUPPLY POINTS"))
        ' The Hex tab at the foot of the strip; the hex panel's Fire tab then shows its fire list.
        ClickPartAt(bar, 1, 149)
        Assert.Equal("", TitleOf(bar, "SUPPLY POINTS"))
        ' No assert follows: the test passes when ClickPartAt finds both tabs and neither click
        ' throws.
        ClickPartAt(bar, game.ScreenWidth - 50, 106)
        ClickPartAt(bar, 450, 29)
    End Sub
    ''' <summary>
    ''' ByRef hands the new sample game back to the caller, which needs it to read EditObj.
    ''' </summary>
    Private Shared Function TroopBar(ByRef game As GameClass) As PlayExtraWindowClass2
        game = Sample()
        ' 1st Infantry Division (12 rifle sub formations of ratio 100) on its hex.
        game.SelectX = 9
        game.SelectY = 4
        game.EditObj.UnitSelected = 2
        Return New PlayExtraWindowClass2(game)
    End Function

    <Fact>
    Public Sub ComTabWithoutAnAttackShowsTheTroops()
        Dim game As GameClass = Nothing
        Dim bar As PlayExtraWindowClass2 = TroopBar(game)
        ' The fresh sample has no attack target, so the Com tab has no battle to show.
        Assert.Equal(-1, game.EditObj.TargetX)
        ClickPartAt(bar, game.ScreenWidth - 50, 112)
        Assert.Equal(2, game.EditObj.SetViewMode)
        Assert.Equal("Rifle infantry", TitleOf(bar, "Rifle"))
    End Sub

    <Fact>
    Public Sub TroopTilesCountEachTroopTypeOnceInBothModes()
        Dim game As GameClass = Nothing
        Dim bar As PlayExtraWindowClass2 = TroopBar(game)
        ' SubformationListMode starts False; the click at the end of each pass flips it, so the
        ' second pass sees True.
        For Each mode As Boolean In {False, True}
            Assert.Equal(mode, game.EditObj.SubformationListMode)
            Dim i As Integer = Array.IndexOf(bar.MouseTitle, "Rifle infantry")
            ' 12 sub formations at ratio 100 give the count 1200.
            Assert.StartsWith("•1200x Rifle infantry (", bar.MouseText(i))
            ' Substring(5) cuts off the first listing, so a match here would mean the type is
            ' listed twice.
            Assert.DoesNotContain("•1200x Rifle infantry", bar.MouseText(i).Substring(5))
            ' The troops tab a second time switches between merged and split.
            ClickPartAt(bar, game.ScreenWidth - 50, 2)
        Next
    End Sub
    <Fact>
    Public Sub SupplyBaseTabWithNoHexSelectedDrawsNoPanel()
        Dim game As GameClass = Sample()
        game.Data.RuleVar(461) = 1
        game.SelectX = 6
        game.SelectY = 5
        ' The supply tab is chosen while a base is selected; the bar is then built again without
        ' one.
        ClickPartAt(New PlayExtraWindowClass2(game), 1, 74)
        ' A new turn starts with nothing selected and builds the bar again on the same tab.
        game.SelectX = -1
        game.SelectY = -1
        Assert.Equal("", TitleOf(New PlayExtraWindowClass2(game), "SUPPLY POINTS"))
    End Sub

    <Fact>
    Public Sub TheBarOpensOnTheViewChosenBeforeIt()
        Dim game As GameClass = Sample()
        ' I Corps with its officer, the Off tab chosen before the play screen is built again.
        game.SelectX = 7
        game.SelectY = 6
        game.EditObj.UnitSelected = 1
        game.EditObj.SetViewMode = 3
        Assert.Equal("OFFICER PORTRAIT", TitleOf(New PlayExtraWindowClass2(game), "OFFICER PORTRAIT"))
    End Sub

    <Fact>
    Public Sub OfficerTabShowsAnOfficerWithAnEmptyHand()
        Dim game As GameClass = Sample()
        game.SelectX = 7
        game.SelectY = 6
        game.EditObj.UnitSelected = 1
        ' A counter of -1 leaves the officer's hand with no cards.
        game.Data.HistoricalUnitObj(game.Data.UnitObj(1).Historical).HandCardCounter = -1
        Dim bar As New PlayExtraWindowClass2(game)
        ClickPartAt(bar, game.ScreenWidth - 50, 168)
        Assert.Equal("OFFICER PORTRAIT", TitleOf(bar, "OFFICER PORTRAIT"))
    End Sub

    <Fact>
    Public Sub UnitWithoutAHistoricalUnitShowsItsTroops()
        Dim game As GameClass = Sample()
        game.SelectX = 9
        game.SelectY = 4
        game.EditObj.UnitSelected = 2
        ' With no historical unit there is no officer, and the bar falls back to the troops.
        game.Data.UnitObj(2).Historical = -1
        Assert.Equal("Rifle infantry", TitleOf(New PlayExtraWindowClass2(game), "Rifle"))
    End Sub

    <Fact>
    Public Sub CardViewShowsACardOfCategorySeven()
        Dim game As GameClass = Sample()
        game.Data.ActionCardObj(game.Data.RegimeObj(0).ActionCard(0)).Category = 7
        Dim cards As TabCardsWindowClass2 = CardView(game)
        ' Mouse data 100 is the card in hand slot 0, so it is listed despite its new category.
        Assert.Contains(100, cards.MouseData)
    End Sub

    <Fact>
    Public Sub ClosingTheCardViewRedrawsTheTopBar()
        Dim game As GameClass = Sample()
        ' Only Air reconnaissance in hand.
        game.Data.RegimeObj(0).ActionCard(0) = game.Data.RegimeObj(0).ActionCard(1)
        game.Data.RegimeObj(0).ActionCardCounter = 0
        game.EditObj.SetViewMode2 = 5
        Dim screen As New ScreenClass(game, -1, Nothing)
        Dim lower As WindowClass = Nothing
        Dim top As New ResourceWindowClass2(game, lower, New Rectangle(0, 0, game.ScreenWidth, 75))
        Dim cards As TabCardsWindowClass2 = CardView(game)
        screen.AddWindow(top, 0, 0, 12)
        screen.AddWindow(cards, 0, 75, 9)
        ClickMouse(cards, 100)
        ' Plays the only card, which empties the hand (counter -1).
        cards.HandleMouseClick(cards.SubPartX(cards.SubPartCounter) + 5, cards.SubPartY(cards.SubPartCounter) + 5, 1)
        Assert.Equal(-1, game.Data.RegimeObj(0).ActionCardCounter)
        ' Data 999 closes the view; DoCommands must remove it and redraw the top bar, whose CARDS
        ' text then reports the empty hand.
        screen.DoCommands(ClickMouse(cards, 999))
        Assert.False(screen.WindowPresent(GetType(TabCardsWindowClass2)))
        Dim i As Integer = Array.IndexOf(top.MouseTitle, "CARDS")
        Assert.Equal("No regime cards available", top.MouseText(i))
    End Sub
End Class
