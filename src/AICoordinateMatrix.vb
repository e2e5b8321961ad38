''' <summary>
''' A Coordinate per hex of a computer-player box (for example the previous hex on a supply path):
''' Value(x, y) for x 0..Width, y 0..Height; the box starts at map hex (Left, Top).
''' </summary>
<Serializable()> Public Class AICoordinateMatrix
    <NonSerialized()> Public ai As DC2AIClass
    Public Width As Integer
    Public Height As Integer
    Public Top As Integer
    Public Left As Integer
    Public Value(,) As Coordinate

    ''' <summary>A matrix the size of map 0.</summary>
    Public Sub New(ByVal tai As DC2AIClass)
        Me.New(tai, tai.game.Data.MapObj(0).MapWidth, tai.game.Data.MapObj(0).MapHeight, 0, 0)
    End Sub

    ''' <summary>twidth and theight are the last indices.</summary>
    Public Sub New(ByVal tai As DC2AIClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal ttop As Integer, ByVal tleft As Integer)
        ai = tai
        Width = twidth
        Height = theight
        Top = ttop
        Left = tleft
        ReDim Value(twidth, theight)
    End Sub

    Public Function Clone() As AICoordinateMatrix
        Dim t As New AICoordinateMatrix(ai, Width, Height, Top, Left)
        t.Value = CType(Value.Clone, Coordinate(,))
        Return t
    End Function
End Class
