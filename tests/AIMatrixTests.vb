Public Class AIMatrixTests
    ''' <summary>The computer player of a game on a 10 x 6 map that loops horizontally (columns 9 and 0 meet).</summary>
    Private Function LoopedAI() As DC2AIClass
        Dim game As New GameClass()
        game.Data = New DataClass(10, 6, False)
        game.Data.LandscapeTypeObj(0) = New LandscapeTypeClass()
        game.Data.MapObj(0).MapLoop = True
        game.DC2AIObj.SetTempHexNeighbours()
        Return game.DC2AIObj
    End Function

    <Fact>
    Public Sub ExpandAndAddCountsStepsAcrossTheWrapSeam()
        Dim m As New AIMatrix(LoopedAI())
        m.Value(0, 2) = 2
        m.ExpandAndAddValueForAnyRegime(2, False, 9999, False)
        ' Column 9 lies next to column 0, column 8 two steps away, column 7 out of range.
        Assert.Equal(New Integer() {2, 3, 4, 0, 3}, New Integer() {m.Value(0, 2), m.Value(9, 2), m.Value(8, 2), m.Value(7, 2), m.Value(1, 2)})
    End Sub

    <Fact>
    Public Sub AverageInABoxRunningPastTheSeamUsesTheWrappedNeighbours()
        ' Box columns 0..3 are map columns 8, 9, 0 and 1.
        Dim m As New AIMatrix(LoopedAI(), 3, 5, 0, 8)
        m.Value(2, 2) = 70
        Dim avg As AIMatrix = m.AverageValuesForAnyRegime(1, False, False)
        ' Map hex (9, 2) has map hex (0, 2) among its six neighbours: 70 / 7 = 10; map hex (8, 2) has not.
        Assert.Equal(10, avg.Value(1, 2))
        Assert.Equal(0, avg.Value(0, 2))
    End Sub

    <Fact>
    Public Sub TroopsMoveTowardTheFrontAcrossTheWrapSeam()
        Dim ai As DC2AIClass = LoopedAI()
        ai.map = ai.game.Data.MapObj(0)
        Dim w As New AIWorld()
        w.ai = ai
        w.limX2 = 9
        w.limY2 = 5
        w.owner = New AIMatrix(ai)
        w.owner.SetAllValuesTo(1)
        w.frontline = New AIMatrix(ai)
        w.troops = New AIMatrix(ai)
        ' The enemy holds column 7; a stack at column 0 has it three columns away across the seam.
        For y As Integer = 0 To 5
            w.owner.Value(7, y) = 2
        Next
        w.troops.Value(0, 2) = 100
        w.CellularAutomatonMoveTowardsFront(2, 0)
        Assert.Equal(100, w.troops.Value(8, 2) + w.troops.Value(8, 1) + w.troops.Value(8, 3))
    End Sub
End Class
