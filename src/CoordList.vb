''' <summary>
''' A list of hexes (Coordinate, with data1 and data2). counter holds the last used index
''' (-1 when empty). active marks a list in use, for example the hexes to repaint.
''' </summary>
<Serializable()> Public Class CoordList
    Public counter As Integer
    Public coord() As Coordinate
    Public active As Boolean

    Public Sub New()
        counter = -1
        ReDim coord(0)
    End Sub

    Public Sub AddCoord(ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0)
        counter += 1
        If counter > coord.GetUpperBound(0) Then
            ReDim Preserve coord(Math.Max(counter, coord.GetUpperBound(0) * 2 + 1))
        End If
        coord(counter) = New Coordinate
        coord(counter).x = tx
        coord(counter).y = ty
        coord(counter).map = tmap
        coord(counter).onmap = True
        coord(counter).data1 = tdata1
        coord(counter).data2 = tdata2
    End Sub

    ''' <summary>Appends every hex of tlist.</summary>
    Public Sub AddList(ByVal tlist As CoordList)
        If tlist Is Nothing Then Exit Sub
        For i As Integer = 0 To tlist.counter
            AddCoord(tlist.coord(i).x, tlist.coord(i).y, tlist.coord(i).map, tlist.coord(i).data1, tlist.coord(i).data2)
        Next
    End Sub

    ''' <summary>Index of the first entry for this hex, or -1. tmap -1 matches any map.</summary>
    Public Function FindSlot(ByVal tx As Integer, ByVal ty As Integer, Optional ByVal tmap As Integer = -1) As Integer
        For i As Integer = 0 To counter
            If coord(i).x = tx AndAlso coord(i).y = ty AndAlso (tmap = -1 OrElse coord(i).map = tmap) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Removes the entry at index nr.</summary>
    Public Sub RemoveCoord(ByVal nr As Integer)
        If nr < 0 Or nr > counter Then Exit Sub
        For i As Integer = nr To counter - 1
            coord(i) = coord(i + 1)
        Next
        counter -= 1
    End Sub

    Public Sub DeActivate()
        active = False
    End Sub

    Public Function Clone() As CoordList
        Dim t As New CoordList
        t.counter = counter
        t.coord = CType(coord.Clone, Coordinate())
        t.active = active
        Return t
    End Function
End Class
