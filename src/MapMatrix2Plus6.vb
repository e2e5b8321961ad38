''' <summary>A Boolean per hex and hexside of a map: Value(x, y, side) with side 0..5.</summary>
<Serializable()> Public Class MapMatrix2Plus6
    Public Width As Integer
    Public Height As Integer
    Public Value(,,) As Boolean

    Public Sub New()
        Me.New(0, 0)
    End Sub

    ''' <summary>twidth and theight are the last indices (the map's MapWidth and MapHeight).</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Width = twidth
        Height = theight
        ReDim Value(twidth, theight, 5)
    End Sub

    Public Function Clone() As MapMatrix2Plus6
        Dim t As New MapMatrix2Plus6(Width, Height)
        t.Value = CType(Value.Clone, Boolean(,,))
        Return t
    End Function
End Class
