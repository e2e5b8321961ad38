''' <summary>A bridge type: its engineering cost.</summary>
<Serializable()> Public Class BridgeClass
    Public EPCost As Integer

    Public Sub New()
    End Sub
End Class
