''' <summary>A road type ("rail", "minor", "major", "dirt" in the name): building cost, traffic and move costs.</summary>
<Serializable()> Public Class RoadTypeClass
    Public Name As String = ""
    Public EPCost As Integer
    Public trafficPoints As Integer
    ' Move cost per move type on this road; 999 or more means not usable.
    Public MoveCostOverrule() As Integer

    Public Sub New()
        ReDim MoveCostOverrule(99)
    End Sub
End Class
