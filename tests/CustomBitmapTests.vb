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
            Dim unr As Integer = Array.FindIndex(game.Data.UnitObj, Function(u) u IsNot Nothing AndAlso u.Regime = reg)
            Dim counter As Bitmap = game.CustomBitmapObj.DrawUnit(unr)

            Assert.Equal(New Size(38, 38), counter.Size)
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
        Dim his As Integer = game.Data.UnitObj(0).Historical

        Assert.Equal(New Size(300, 450), cb.DrawActionCard(0).Size)
        Assert.Equal(New Size(40, 60), cb.DrawActionCard(0, -1, True).Size)
        Assert.Equal(New Size(38, 38), cb.DrawHistoryForce(0, 1, 0).Size)
        Assert.Equal(New Size(80, 80), cb.DrawBigCounter(0).Size)
        Assert.Equal(New Size(420, 240), cb.MessFrontPic_minus1001().Size)
        Dim tipSizes() As Size = {New Size(400, 32), New Size(80, 80), New Size(320, 80), New Size(400, 300)}
        For gfxType As Integer = 1 To 4
            Dim bmp As Bitmap = Nothing
            cb.TileTipDC5(bmp, gfxType, game.Data.HistoricalUnitObj(his).ID.ToString(), "0", 0)
            Assert.Equal(tipSizes(gfxType - 1), bmp.Size)
        Next
    End Sub
End Class
