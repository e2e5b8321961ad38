''' <summary>One map: a grid of hexes. MapWidth and MapHeight are the last column and row index.</summary>
<Serializable()> Public Class MapClass
    Public MapWidth As Integer = -1
    Public MapHeight As Integer = -1
    ' The map wraps horizontally.
    Public MapLoop As Boolean
    Public HexObj(,) As HexClass

    Public Sub New()
        ReDim HexObj(-1, -1)
    End Sub

    ''' <summary>A map of twidth by theight hexes (last indices twidth-1, theight-1), each with per-regime values for regimes 0..regimeCounter.</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal regimeCounter As Integer = -1)
        MapWidth = twidth - 1
        MapHeight = theight - 1
        ReDim HexObj(Math.Max(MapWidth, 0), Math.Max(MapHeight, 0))
        For x As Integer = 0 To MapWidth
            For y As Integer = 0 To MapHeight
                HexObj(x, y) = New HexClass(regimeCounter)
            Next
        Next
    End Sub
End Class
