''' <summary>A Coordinate per hex of a map (for example the previous hex on a path): Value(x, y).</summary>
<Serializable()> Public Class MapMatrix2Coordinate
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As Coordinate

    Public Sub New()
        Me.New(0, 0)
    End Sub

    ''' <summary>twidth and theight are the last indices (the map's MapWidth and MapHeight).</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Width = twidth
        Height = theight
        ReDim Value(twidth, theight)
    End Sub

    Public Function Clone() As MapMatrix2Coordinate
        Dim t As New MapMatrix2Coordinate(Width, Height)
        t.Value = CType(Value.Clone, Coordinate(,))
        Return t
    End Function
End Class
