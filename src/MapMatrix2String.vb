''' <summary>A map-sized matrix of texts, Value(x, y); the per-map hover texts of EditClass.TempString.</summary>
<Serializable()> Public Class MapMatrix2String
    Public Value(,) As String

    Public Sub New()
        Value = New String(-1, -1) {}
    End Sub

    ''' <summary>Columns 0..width and rows 0..height, all empty.</summary>
    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
        For x As Integer = 0 To width
            For y As Integer = 0 To height
                Value(x, y) = ""
            Next
        Next
    End Sub

    Public Function Clone() As MapMatrix2String
        Dim c As New MapMatrix2String
        c.Value = CType(Value.Clone(), String(,))
        Return c
    End Function
End Class
