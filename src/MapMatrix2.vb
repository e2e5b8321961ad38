''' <summary>An Integer value per hex of a map: Value(x, y) for x 0..Width, y 0..Height.</summary>
<Serializable()> Public Class MapMatrix2
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As Integer

    Public Sub New()
        Me.New(0, 0)
    End Sub

    ''' <summary>twidth and theight are the last indices (the map's MapWidth and MapHeight).</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Width = twidth
        Height = theight
        ReDim Value(twidth, theight)
    End Sub

    Public Sub SetAllValuesTo(ByVal tvalue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) = tvalue
            Next
        Next
    End Sub

    Public Function Clone() As MapMatrix2
        Dim t As New MapMatrix2(Width, Height)
        t.Value = CType(Value.Clone, Integer(,))
        Return t
    End Function
End Class
