''' <summary>A value for each of the six sides of a hex, data(0) to data(5).</summary>
<Serializable()> Public Class Neighbours
    Public data() As Integer

    Public Sub New()
        ReDim data(5)
    End Sub
End Class
