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

    ''' <summary>Drawn height of this river on a side of hex x, y.</summary>
    Public Function GetRiverHeight(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal side As Integer) As Integer
        Throw New NotImplementedException() ' issue 5: hex height drawing
    End Function
End Class
