Public Class WindowPartsTests
    <Fact>
    Public Sub ListClickReturnsTheIdOfTheRowHitAfterScrolling()
        Dim game As New GameClass()
        Dim list As New ListClass
        For i As Integer = 0 To 11
            list.add("Row " & i, 100 + i)
        Next
        ' Five rows of 16 pixels, and the scroll row below them.
        Dim part As New ListSubPartClass(list, 5, 200, -1, game)
        Assert.Equal(101, part.Click(10, 20))
        Assert.Equal(1, part.SelectNr)
        ' The right half of the scroll row goes a page down, so the first row shown is row 5.
        Assert.Equal(-1, part.Click(150, 5 * 16 + 4))
        Assert.Equal(105, part.Click(10, 4))
        ' The last page stops at the end of the list: rows 7 to 11.
        part.Click(150, 5 * 16 + 4)
        part.Click(150, 5 * 16 + 4)
        Assert.Equal(7, part.TopItem)
        Assert.Equal(-1, part.Click(10, 5 * 16 + 20))
    End Sub

    <Fact>
    Public Sub InputKeepsToItsLengthLimitAndTakesBackspace()
        Dim game As New GameClass()
        Dim input As New InputTextClass3("ab", game.MarcFont4, 200, 30, False, 5, False, 5, 1, True, False, True)
        input.Refresh("cdefg")
        input.EnforceLimits()
        Assert.Equal("abcde", input.GetText())
        input.Refresh("x" & Chr(8) & Chr(8) & "z")
        input.EnforceLimits()
        Assert.Equal("abcdz", input.GetText())
    End Sub

    <Fact>
    Public Sub TextAreaHeightUsedCountsTheWrappedLines()
        Dim game As New GameClass()
        Dim one As New TextAreaClass(game, 200, 8, game.MarcFont4, "", False, "Short", Color.Black, 0, 13, Nothing, 0, 0)
        Dim many As New TextAreaClass(game, 200, 8, game.MarcFont4, "", False, "A much longer text that cannot fit on one line of two hundred pixels at all", Color.Black, 0, 13, Nothing, 0, 0)
        Assert.Equal(13, one.HeightUsed)
        Assert.True(many.HeightUsed >= 3 * 13)
    End Sub
End Class
