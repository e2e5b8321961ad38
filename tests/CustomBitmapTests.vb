''' <summary>
''' Checks CustomBitmapClass drawing against the sample game without a shown window. Each test gets
''' its game from SampleGameForDrawing, calls one drawing routine and then checks the bitmap size,
''' sampled pixel colours, or that drawing finishes at all. Edge cases include a missing victory
''' regime, a card with many short lines, and a unit with zero troops.
''' </summary>
Public Class CustomBitmapTests
    Private Shared Function SampleGameForDrawing() As GameClass
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        ' DrawUnit_DC4 reads FormRef.StoredScreeny; a form that was never shown stands in for the main window.
        game.FormRef = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Form1)), Form1)
        Return game
    End Function

    <Fact>
    Public Sub DrawUnitDrawsACounterInItsRegimeColour()
        Dim game As GameClass = SampleGameForDrawing()
        For reg As Integer = 0 To 1
            ' FindIndex returns the first non-empty unit slot of this regime, so one counter is
            ' drawn for each of regimes 0 and 1.
            Dim unr As Integer = Array.FindIndex(game.Data.UnitObj, Function(u) u IsNot Nothing AndAlso u.Regime = reg)
            Dim counter As Bitmap = game.CustomBitmapObj.DrawUnit(unr)

            Assert.Equal(New Size(38, 38), counter.Size)
            ' Pixel 3,3 near the corner must be opaque, and its red and blue must lie within 2 of
            ' the regime colour; green is not checked.
            Dim corner As Color = counter.GetPixel(3, 3)
            Assert.Equal(255, CInt(corner.A))
            Assert.InRange(CInt(corner.R), game.Data.RegimeObj(reg).Red - 2, game.Data.RegimeObj(reg).Red + 2)
            Assert.InRange(CInt(corner.B), game.Data.RegimeObj(reg).Blue - 2, game.Data.RegimeObj(reg).Blue + 2)
        Next
    End Sub

    <Fact>
    Public Sub RoutinesNoWindowCallsDrawBitmapsOfTheirSize()
        Dim game As GameClass = SampleGameForDrawing()
        Dim cb As CustomBitmapClass = game.CustomBitmapObj
        ' Unit 0's historical entry supplies an ID that exists in the data for the tips below.
        Dim his As Integer = game.Data.UnitObj(0).Historical

        Assert.Equal(New Size(300, 450), cb.DrawActionCard(0).Size)
        Assert.Equal(New Size(40, 60), cb.DrawActionCard(0, -1, True).Size)
        Assert.Equal(New Size(38, 38), cb.DrawHistoryForce(0, 1, 0).Size)
        Assert.Equal(New Size(80, 80), cb.DrawBigCounter(0).Size)
        Assert.Equal(New Size(420, 240), cb.MessFrontPic_minus1001().Size)
        ' tipSizes is indexed by gfxType - 1, so type 1 expects 400 by 32 and type 4 expects 400
        ' by 300.
        Dim tipSizes() As Size = {New Size(400, 32), New Size(80, 80), New Size(320, 80), New Size(400, 300)}
        For gfxType As Integer = 1 To 4
            Dim bmp As Bitmap = Nothing
            ' bmp starts as Nothing and is filled by TileTipDC5 through its first argument.
            cb.TileTipDC5(bmp, gfxType, game.Data.HistoricalUnitObj(his).ID.ToString(), "0", 0)
            Assert.Equal(tipSizes(gfxType - 1), bmp.Size)
        Next
    End Sub

    <Fact>
    Public Sub VpTipDrawsTheBarForRegimeZeroAndSkipsAMissingRegime()
        Dim game As GameClass = SampleGameForDrawing()
        Dim cb As CustomBitmapClass = game.CustomBitmapObj
        Dim drawn As Bitmap = Nothing
        cb.TileTipDC5(drawn, 1, "0", "0", 0)
        ' Only VictoryRegimeB set: the first regime is missing.
        game.Data.LibVarObj(game.Data.FindLibVar("VictoryRegimeA", "VR Basic Lib")).value = -1
        Dim skipped As Bitmap = Nothing
        cb.TileTipDC5(skipped, 1, "0", "0", 0)

        Dim differs As Boolean = False
        ' Row 12 lies inside the 32-pixel-high tip; one differing pixel is enough to show the bar
        ' was drawn differently.
        For x As Integer = 0 To drawn.Width - 1
            If drawn.GetPixel(x, 12) <> skipped.GetPixel(x, 12) Then differs = True
        Next
        Assert.True(differs)
    End Sub

    <Fact>
    Public Sub MediumCardWithManyShortLinesIsDrawn()
        Dim game As GameClass = SampleGameForDrawing()
        game.Data.ActionCardObj(0).Text = "Go" & vbLf & "Dig" & vbLf & "Hold" & vbLf & "Win"
        Dim card As Bitmap = Nothing
        ' Drawing runs on a task with a 20-second wait, so a hang fails the assert instead of
        ' blocking the test run.
        Dim draw As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() card = game.CustomBitmapObj.DrawActionCardDC4interface(0, 0, -1, 2))
        Assert.True(draw.Wait(20000))
        Assert.NotNull(card)
    End Sub

    <Fact>
    Public Sub CounterOfAUnitThatLostAllTroopsIsDrawn()
        Dim game As GameClass = SampleGameForDrawing()
        game.Data.RuleVar(492) = 0
        game.Data.RuleVar(847) = 1
        Dim unr As Integer = 2
        ' Its sub formations have lost all their troops, and it has no template: power and start power are 0.
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            ' Every sub formation in SFList, from index 0 to SFCount, is set to zero quantity.
            game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty = 0
        Next
        ' The counter is drawn with RuleVar 434 set to 1 and then to 0, and must have the same
        ' size both times.
        For Each bars As Integer In {1, 0}
            game.Data.RuleVar(434) = bars
            Assert.Equal(New Size(38, 38), game.CustomBitmapObj.DrawUnit(unr).Size)
        Next
    End Sub
End Class
