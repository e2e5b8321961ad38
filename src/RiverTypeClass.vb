''' <summary>A river type ("minor", "medium", "major", "frozen" in the name): penalties and bridge cost.</summary>
<Serializable()> Public Class RiverTypeClass
    Public Name As String = ""
    Public TempDefenseBonus As Integer
    Public BridgeCostModifier As Single = 1
    ' Attack penalty (a fraction) per unit group and move penalty per move type.
    Public AttackPenalty() As Single
    Public MovePenalty() As Integer

    Public Sub New()
        ReDim AttackPenalty(99)
        ReDim MovePenalty(99)
    End Sub

    ''' <summary>Drawn height of this river on side 0..5 of hex x, y (map 0): the lower of its two banks.</summary>
    Public Function GetRiverHeight(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal side As Integer) As Integer
        Dim h As Integer = game.Data.MapObj(0).HexObj(x, y).HeightLevel
        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, side + 1)
        If c.onmap Then h = Math.Min(h, game.Data.MapObj(0).HexObj(c.x, c.y).HeightLevel)
        Return h
    End Function
End Class
