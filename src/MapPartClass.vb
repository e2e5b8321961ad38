''' <summary>
''' The map renderer: a part of MapWindowClass2 that draws the hexes of the view starting at
''' game.CornerX/CornerY, and turns a pixel into a hex.
''' Layout, as MapWindowClass2 counts it: a column is 30·(Zoom+2) pixels, a row 24·(Zoom+2)
''' (96 at Zoom 1). A hex box is 4/3 of a column wide and a row high; odd columns sit half a row
''' lower, so neighbour 2 (side 1) of an even column x is x+1, y-1 and of an odd one x+1, y.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Public game As GameClass
    Public Width As Integer
    Public Height As Integer
    ' -2 by default; its meaning is not known from the callers.
    Public ZoomLevel As Integer
    ' The meaning of the two flags is not known from the callers (both pass False).
    Public Flag1 As Boolean
    Public Flag2 As Boolean

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByRef tGame As GameClass, Optional ByVal tflag1 As Boolean = False, Optional ByVal tzoomlevel As Integer = -2, Optional ByVal tflag2 As Boolean = False)
        Width = twidth
        Height = theight
        game = tGame
        Flag1 = tflag1
        ZoomLevel = tzoomlevel
        Flag2 = tflag2
        ' The map window reads TempValue on every hover (CheckMovePath); a game just started or
        ' loaded has none of its size yet.
        Dim tv() As MapMatrix2 = game.EditObj.TempValue
        If IsNothing(tv) OrElse tv.GetUpperBound(0) <> game.Data.MapCounter OrElse IsNothing(tv(0)) OrElse tv(0).Width <> game.Data.MapObj(0).MapWidth OrElse tv(0).Height <> game.Data.MapObj(0).MapHeight Then
            game.HandyFunctionsObj.RedimTempValue(9999)
        End If
        MakeOwnBitmap(twidth, theight)
    End Sub

    Public Shared Function ColumnWidth(ByVal zoom As Integer) As Integer
        Return 30 * (zoom + 2)
    End Function

    Public Shared Function RowHeight(ByVal zoom As Integer) As Integer
        If zoom = 1 Then Return 24 * (zoom + 3)
        Return 24 * (zoom + 2)
    End Function

    Public Shared Function HexWidth(ByVal zoom As Integer) As Integer
        Return ColumnWidth(zoom) * 4 \ 3
    End Function

    ''' <summary>True when part-local lx,ly lies inside the hex shape of a w by h box.</summary>
    Public Shared Function InsideHex(ByVal lx As Integer, ByVal ly As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
        If lx < 0 Or ly < 0 Or lx >= w Or ly >= h Then Return False
        Dim edge As Single = (w / 4) * Math.Abs(ly - h / 2) / (h / 2)
        Return lx >= edge And lx < w - edge
    End Function

    ''' <summary>The top left of hex x,y's box in the view; False when its column is not in view.</summary>
    Public Function HexBox(ByVal x As Integer, ByVal y As Integer, ByRef bx As Integer, ByRef by As Integer) As Boolean
        Dim zoom As Integer = game.EditObj.Zoom
        Dim c As Integer = x - game.CornerX
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop And c < 0 Then c += game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1
        bx = c * ColumnWidth(zoom)
        by = (y - game.CornerY) * RowHeight(zoom)
        If (x And 1) = 1 Then by += RowHeight(zoom) \ 2
        Return bx + HexWidth(zoom) > 0 And bx < Width And by + RowHeight(zoom) > 0 And by < Height
    End Function

    ''' <summary>The map column shown in view column c (wrapping on a looping map).</summary>
    Private Function MapColumn(ByVal c As Integer) As Integer
        Dim x As Integer = game.CornerX + c
        Dim mw As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop Then
            If x > mw Then x -= mw + 1
            If x < 0 Then x += mw + 1
        End If
        Return x
    End Function

    ''' <summary>Repaints the hexes in game.EditObj.TempCoordList, or the whole view when it is empty.
    ''' An empty list marked active repaints nothing.</summary>
    Public Overrides Function Paint() As Bitmap
        ' The window only copies a part that is Changed, and clears Changed just before it asks
        ' for the bitmap: a call then, after a drawing, is that copy and draws nothing.
        If drawnSinceCopy And Not Changed Then
            drawnSinceCopy = False
            Return OwnBitmap
        End If
        MarkDrawn()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim tl As CoordList = game.EditObj.TempCoordList
        If Not IsNothing(tl) AndAlso tl.counter > -1 Then
            For i As Integer = 0 To tl.counter
                PaintCoordinate(g, tl.coord(i).x, tl.coord(i).y, tl.coord(i).map)
            Next
        ElseIf IsNothing(tl) OrElse Not tl.active Then
            g.Clear(Color.FromArgb(255, 20, 20, 20))
            PaintArea(g, New Rectangle(0, 0, Width, Height))
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    Private drawnSinceCopy As Boolean

    Private Sub MarkDrawn()
        drawnSinceCopy = True
        Changed = True
    End Sub

    ''' <summary>Paints every hex whose box meets rect (view pixels), then the late height-map shadows.</summary>
    Private Sub PaintArea(ByVal g As Graphics, ByVal rect As Rectangle)
        Dim zoom As Integer = game.EditObj.Zoom
        Dim cw As Integer = ColumnWidth(zoom)
        Dim rh As Integer = RowHeight(zoom)
        Dim hw As Integer = HexWidth(zoom)
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        Dim c, r, x, y, bx, by As Integer
        For pass As Integer = 1 To 2
            For c = Math.Floor((rect.X - hw) / cw) To Math.Ceiling(rect.Right / cw)
                x = MapColumn(c)
                If x >= 0 And x <= mp.MapWidth Then
                    For r = Math.Floor(rect.Y / rh) - 1 To Math.Ceiling(rect.Bottom / rh)
                        y = game.CornerY + r
                        If y >= 0 And y <= mp.MapHeight Then
                            bx = c * cw
                            by = r * rh
                            If (x And 1) = 1 Then by += rh \ 2
                            If rect.IntersectsWith(New Rectangle(bx, by, hw, rh)) Then
                                If pass = 1 Then
                                    PaintHex(g, x, y, bx, by)
                                Else
                                    game.CustomBitmapObj.DrawHeightMapLate(g, x, y, game.EditObj.MapSelected, bx, by, zoom)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>One hex: its content through DrawHex, then the overlays the map window left in EditObj.</summary>
    Private Sub PaintHex(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal bx As Integer, ByVal by As Integer)
        Dim e As EditClass = game.EditObj
        Dim map As Integer = e.MapSelected
        Dim zoom As Integer = e.Zoom
        Dim hw As Integer = HexWidth(zoom)
        Dim rh As Integer = RowHeight(zoom)
        game.CustomBitmapObj.DrawHex(x, y, map, False, False, False, g, bx, by, 0, zoom, False, False, False, Nothing, False)

        ' In the delegation panel (sidebar mode 4) a hex of an area takes the area's colour, the
        ' selected area's more strongly.
        If e.rightSideBarMode = 4 AndAlso map = 0 AndAlso game.Data.RuleVar(709) > 0 AndAlso game.Data.Turn > -1 AndAlso Not IsNothing(game.Data.RegimeObj(game.Data.Turn).sandAI) Then
            Dim ss As SandStateClass = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
            Dim a As SandAreaClass = ss.FindArea(ss.sandAreaMatrix.Value(x, y))
            If Not IsNothing(a) Then FillHex(g, bx, by, hw, rh, Color.FromArgb(If(a.id = game.delegateAreaSelected, 120, 70), a.red, a.green, a.blue))
        End If

        ' TempValue (9999 = out of reach): an order preview writes the move cost of the hexes in
        ' reach and repaints only those and the enemy hexes it can attack (TempAttack), so the cost
        ' is written and the targets framed; the air and artillery range layers repaint the whole
        ' map, so what lies out of range is darkened.
        Dim preview As Boolean = e.OrderType > 0 Or (game.Data.RuleVar(701) > 0 And e.useLeftRightClickMode And e.udsUnitOrderMode > 0 And e.UnitSelected > -1)
        Dim rangeLayer As Boolean = e.OrderType = 0 And e.udsUnitOrderMode = 0 And (e.ShowAirRange Or e.ShowArtRange) And e.UnitSelected > -1
        If (preview Or rangeLayer) AndAlso Not IsNothing(e.TempValue) AndAlso e.TempValue.GetUpperBound(0) >= map AndAlso Not IsNothing(e.TempValue(map)) AndAlso x <= e.TempValue(map).Width AndAlso y <= e.TempValue(map).Height Then
            Dim v As Integer = e.TempValue(map).Value(x, y)
            If v < 9999 Then
                If preview And zoom >= 0 Then DrawMod.DrawTextColouredMarc(g, v.ToString, game.MarcFont8b, bx + hw \ 2 - 8, by + rh - 14, Color.White)
            ElseIf rangeLayer Then
                FillHex(g, bx, by, hw, rh, Color.FromArgb(110, 0, 0, 0))
            ElseIf Not IsNothing(e.TempAttack) AndAlso e.TempAttack.GetUpperBound(0) >= map AndAlso Not IsNothing(e.TempAttack(map)) AndAlso x <= e.TempAttack(map).Width AndAlso y <= e.TempAttack(map).Height Then
                For s As Integer = 0 To 5
                    If e.TempAttack(map).Value(x, y, s) Then
                        OutlineHex(g, bx, by, hw, rh, Color.FromArgb(255, 230, 40, 30), 3)
                        Exit For
                    End If
                Next
            End If
        End If
        If e.ShowLISRange AndAlso Not IsNothing(e.TempValue4) AndAlso e.TempValue4.GetUpperBound(0) >= map AndAlso Not IsNothing(e.TempValue4(map)) AndAlso x <= e.TempValue4(map).Width AndAlso y <= e.TempValue4(map).Height AndAlso e.TempValue4(map).Value(x, y) > 0 Then
            FillHex(g, bx, by, hw, rh, Color.FromArgb(60, 0, 120, 255))
        End If

        DrawPath(g, e.TempMovePathList, x, y, map, bx, by, Color.FromArgb(230, 255, 220, 0))
        DrawPath(g, e.SupplyPath, x, y, map, bx, by, Color.FromArgb(230, 80, 255, 80))

        ' Battle frame: grows with BattleAnimNr (0 to 32).
        If e.BattleTimerActive And x = e.TargetX And y = e.TargetY Then
            OutlineHex(g, bx, by, hw, rh, Color.FromArgb(255, 255, 40, 0), 2 + e.BattleAnimNr \ 8)
        End If
        If x = game.SelectX And y = game.SelectY Then
            OutlineHex(g, bx, by, hw, rh, Color.FromArgb(255, 255, 255, 0), 3)
        End If
    End Sub

    ''' <summary>The part of a path in this hex: a line from the centre to the edge shared with the
    ''' hexes before and after it in the list.</summary>
    Private Sub DrawPath(ByVal g As Graphics, ByVal path As CoordList, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal bx As Integer, ByVal by As Integer, ByVal c As Color)
        If IsNothing(path) Then Exit Sub
        Dim zoom As Integer = game.EditObj.Zoom
        Dim cx As Integer = bx + HexWidth(zoom) \ 2
        Dim cy As Integer = by + RowHeight(zoom) \ 2
        Dim ox, oy As Integer
        For i As Integer = 0 To path.counter
            If path.coord(i).x = x And path.coord(i).y = y And path.coord(i).map = map Then
                DrawMod.DrawFilledCircle(g, cx - 3 - zoom, cy - 3 - zoom, 7 + 2 * zoom, 7 + 2 * zoom, c.R, c.G, c.B, c.A)
                For j As Integer = i - 1 To i + 1 Step 2
                    If j >= 0 And j <= path.counter Then
                        HexBox(path.coord(j).x, path.coord(j).y, ox, oy)
                        ox += HexWidth(zoom) \ 2
                        oy += RowHeight(zoom) \ 2
                        DrawMod.drawLine(g, cx, cy, (cx + ox) \ 2, (cy + oy) \ 2, c.R, c.G, c.B, c.A, 3 + zoom)
                    End If
                Next
            End If
        Next
    End Sub

    Public Shared Function HexPoints(ByVal bx As Integer, ByVal by As Integer, ByVal w As Integer, ByVal h As Integer) As Point()
        Return New Point() {New Point(bx + w \ 4, by), New Point(bx + w - w \ 4, by), New Point(bx + w, by + h \ 2), New Point(bx + w - w \ 4, by + h), New Point(bx + w \ 4, by + h), New Point(bx, by + h \ 2)}
    End Function

    Private Sub FillHex(ByVal g As Graphics, ByVal bx As Integer, ByVal by As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c As Color)
        Using b As New SolidBrush(c)
            g.FillPolygon(b, HexPoints(bx, by, w, h))
        End Using
    End Sub

    Private Sub OutlineHex(ByVal g As Graphics, ByVal bx As Integer, ByVal by As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c As Color, ByVal thickness As Integer)
        Using p As New Pen(c, thickness)
            g.DrawPolygon(p, HexPoints(bx + thickness \ 2, by + thickness \ 2, w - thickness, h - thickness))
        End Using
    End Sub

    Public Overrides Sub PaintCoordinate(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal alpha As Integer = 255, Optional ByVal tother As Object = Nothing)
        Dim bx, by As Integer
        If map <> game.EditObj.MapSelected Then Exit Sub
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        If Not HexBox(x, y, bx, by) Then Exit Sub
        Dim ownG As Boolean = IsNothing(g)
        If ownG Then
            g = Graphics.FromImage(OwnBitmap)
            MarkDrawn()
        End If
        PaintHex(g, x, y, bx, by)
        game.CustomBitmapObj.DrawHeightMapLate(g, x, y, map, bx, by, game.EditObj.Zoom)
        If ownG Then g.Dispose()
    End Sub

    ''' <summary>The hex under part-local pixel x,y; data1 and penalty are the pixel inside its box.</summary>
    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim zoom As Integer = game.EditObj.Zoom
        Dim cw As Integer = ColumnWidth(zoom)
        Dim rh As Integer = RowHeight(zoom)
        Dim hw As Integer = HexWidth(zoom)
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        Dim res As New Coordinate
        res.onmap = False
        Dim c0 As Integer = Math.Floor(x / cw)
        For c As Integer = c0 To c0 - 1 Step -1
            Dim mx As Integer = MapColumn(c)
            Dim yoff As Integer = If((mx And 1) = 1, rh \ 2, 0)
            Dim r As Integer = Math.Floor((y - yoff) / rh)
            Dim bx As Integer = c * cw
            Dim by As Integer = r * rh + yoff
            If InsideHex(x - bx, y - by, hw, rh) Then
                res.x = mx
                res.y = game.CornerY + r
                res.map = game.EditObj.MapSelected
                res.data1 = x - bx
                res.penalty = y - by
                res.onmap = res.x >= 0 And res.x <= mp.MapWidth And res.y >= 0 And res.y <= mp.MapHeight
                Return res
            End If
        Next
        Return res
    End Function

    ''' <summary>Moves the cached image by dx,dy pixels and repaints the strip it uncovers.</summary>
    Private Sub Shift(ByVal dx As Integer, ByVal dy As Integer)
        MarkDrawn()
        Dim old As Bitmap = OwnBitmap.Clone()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.FromArgb(255, 20, 20, 20))
        g.DrawImage(old, dx, dy)
        old.Dispose()
        Dim strip As Rectangle
        If dx < 0 Then strip = New Rectangle(Width + dx, 0, -dx, Height)
        If dx > 0 Then strip = New Rectangle(0, 0, dx, Height)
        If dy < 0 Then strip = New Rectangle(0, Height + dy, Width, -dy)
        If dy > 0 Then strip = New Rectangle(0, 0, Width, dy)
        ' Hexes cut by the image's edge and its shifted overlay text are redrawn whole.
        strip.Inflate(HexWidth(game.EditObj.Zoom), RowHeight(game.EditObj.Zoom))
        PaintArea(g, strip)
        g.Dispose()
    End Sub

    Public Overrides Sub ShiftLeft()
        Shift(-ColumnWidth(game.EditObj.Zoom), 0)
    End Sub

    Public Overrides Sub ShiftRight()
        Shift(ColumnWidth(game.EditObj.Zoom), 0)
    End Sub

    Public Overrides Sub ShiftUp()
        Shift(0, -RowHeight(game.EditObj.Zoom))
    End Sub

    Public Overrides Sub ShiftDown()
        Shift(0, RowHeight(game.EditObj.Zoom))
    End Sub
End Class
