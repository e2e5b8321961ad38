''' <summary>A library variable: a named value of a scenario library.</summary>
<Serializable()> Public Class LibVarClass
    Public Name As String = ""
    ' Name of the library the variable belongs to.
    Public LibName As String = ""
    Public value As Integer

    Public Sub New()
    End Sub
End Class
