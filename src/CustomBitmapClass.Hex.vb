Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Renders map hex (x, y) of map. With toG it draws at (tx, ty) on toG and returns Nothing;
    ''' without, it returns a bitmap of the hex. The box is MapPartClass.HexWidth(zoom) by
    ''' RowHeight(zoom) (120 x 96 at zoom 1). Terrain is a plain colour by landscape type (no art);
    ''' then height map, owner, rivers, roads, bridges, the location and the top counters.
    ''' The meanings of the Boolean flags and of data1/data2 are not visible at the call sites.
    ''' </summary>
    Public Function DrawHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByRef toG As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal data1 As Integer, ByVal zoom As Integer, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean, ByVal data2 As Object, ByVal flag7 As Boolean) As Bitmap
        Dim w As Integer = MapPartClass.HexWidth(zoom)
        Dim h As Integer = MapPartClass.RowHeight(zoom)
        Dim bmp As Bitmap = Nothing
        Dim g As Graphics = toG
        If IsNothing(toG) Then
            bmp = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            g = Graphics.FromImage(bmp)
            tx = 0
            ty = 0
        End If
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim pts As Point() = MapPartClass.HexPoints(tx, ty, w, h)
        Dim i As Integer

        Using b As New SolidBrush(LandscapeColour(hex.LandscapeType))
            g.FillPolygon(b, pts)
        End Using
        DrawHeightMap(g, x, y, map, tx, ty, zoom, False)

        ' Owner: a band in the regime's colour just inside the border.
        If hex.Regime > -1 And hex.Regime <= game.Data.RegimeCounter Then
            Dim rg As RegimeClass = game.Data.RegimeObj(hex.Regime)
            Using p As New Pen(Color.FromArgb(200, rg.Red, rg.Green, rg.Blue), 2 + zoom)
                g.DrawPolygon(p, MapPartClass.HexPoints(tx + 2, ty + 2, w - 4, h - 4))
            End Using
        End If
        If game.EditObj.HexRasterOn Then
            Using p As New Pen(Color.FromArgb(90, 0, 0, 0), 1)
                g.DrawPolygon(p, pts)
            End Using
        End If

        ' Sides 0..5 run N, NE, SE, S, SW, NW: side s is the edge from pts(s) to pts(s+1).
        Dim cx As Integer = tx + w \ 2
        Dim cy As Integer = ty + h \ 2
        Dim p1, p2 As Point
        For i = 0 To 5
            p1 = pts(i)
            p2 = pts((i + 1) Mod 6)
            If hex.RiverType(i) > -1 Then
                DrawMod.drawLine(g, p1.X, p1.Y, p2.X, p2.Y, 40, 90, 220, 255, 3 + zoom)
            End If
            If hex.RoadType(i) > -1 Then
                Dim rail As Boolean = InStr(LCase(game.Data.RoadTypeObj(hex.RoadType(i)).Name), "rail") > 0
                If rail Then
                    DrawMod.drawLine(g, cx, cy, (p1.X + p2.X) \ 2, (p1.Y + p2.Y) \ 2, 30, 30, 30, 255, 2 + zoom)
                Else
                    DrawMod.drawLine(g, cx, cy, (p1.X + p2.X) \ 2, (p1.Y + p2.Y) \ 2, 140, 100, 50, 255, 2 + zoom)
                End If
            End If
            If hex.Bridge(i) Then
                Dim bs As Integer = 4 + 2 * zoom
                DrawMod.DrawBlock(g, (p1.X + p2.X) \ 2 - bs, (p1.Y + p2.Y) \ 2 - bs, 2 * bs, 2 * bs, 120, 120, 120, 255)
            End If
        Next

        ' Location: a grey block, named from zoom 0 up.
        If hex.Location > -1 Then
            Dim ls As Integer = 6 + 4 * (zoom + 1)
            DrawMod.DrawBlock(g, cx - ls, ty + 2, 2 * ls, ls, 70, 70, 70, 255)
            If game.Data.LocTypeObj(game.Data.LocObj(hex.Location).Type).isSupplySource Then
                DrawMod.DrawRectangle(g, cx - ls, ty + 2, 2 * ls, ls, 255, 255, 255, 255, 1)
            End If
            If zoom >= 0 Then
                DrawMod.DrawTextColouredMarc(g, game.Data.LocObj(hex.Location).Name, game.MarcFont12, tx + w \ 4, ty + h - 12, Color.White)
            End If
        End If

        ' Counters: the selected unit when it stands here, else the first of the stack, with up
        ' to two more behind it. Enemy units in a shrouded hex are not drawn.
        If game.EditObj.HideUnit <> 0 And hex.UnitCounter > -1 Then
            Dim shrouded As Boolean = game.Data.ShrowdOn And game.Data.Turn > -1 AndAlso hex(game.Data.Turn) < 1
            Dim top As Integer = hex.UnitList(0)
            For i = 0 To hex.UnitCounter
                If hex.UnitList(i) = game.EditObj.UnitSelected Then top = hex.UnitList(i)
            Next
            If Not shrouded Or game.Data.UnitObj(top).Regime = game.Data.Turn Then
                Dim size As Integer = 18
                If zoom = 0 Then size = 38
                If zoom = 1 Then size = 76
                Dim ux As Integer = cx - size \ 2
                Dim uy As Integer = cy - size \ 2
                Dim behind As Integer = 0
                For i = Math.Min(hex.UnitCounter, 2) To 0 Step -1
                    Dim u As Integer = top
                    If i > 0 Then
                        u = hex.UnitList(i)
                        If u = top Then u = hex.UnitList(0)
                    End If
                    Dim off As Integer = i * (2 + zoom)
                    If zoom = -1 Then
                        DrawUnitSmall(u, False, g, ux + off, uy - off)
                    ElseIf zoom = 0 Then
                        DrawUnit(u, False, g, ux + off, uy - off)
                    Else
                        DrawUnitBig(u, False, g, ux + off, uy - off)
                    End If
                Next
            End If
        End If

        If IsNothing(toG) Then
            g.Dispose()
            Return bmp
        End If
        Return Nothing
    End Function

    ''' <summary>A plain colour for a landscape type, by the words of its name (no art).</summary>
    Private Function LandscapeColour(ByVal lt As Integer) As Color
        If lt < 0 Or lt > game.Data.LandscapeTypeObj.GetUpperBound(0) Then Return Color.FromArgb(255, 60, 60, 60)
        Dim l As LandscapeTypeClass = game.Data.LandscapeTypeObj(lt)
        If IsNothing(l) Then Return Color.FromArgb(255, 120, 160, 80)
        Dim n As String = LCase(l.Name)
        If l.IsSea Then Return Color.FromArgb(255, 50, 90, 150)
        If InStr(n, "forest") > 0 Or InStr(n, "wood") > 0 Then Return Color.FromArgb(255, 60, 110, 50)
        If InStr(n, "mountain") > 0 Then Return Color.FromArgb(255, 130, 115, 100)
        If InStr(n, "hill") > 0 Then Return Color.FromArgb(255, 150, 145, 90)
        If InStr(n, "swamp") > 0 Or InStr(n, "marsh") > 0 Then Return Color.FromArgb(255, 90, 110, 80)
        If InStr(n, "city") > 0 Or InStr(n, "urban") > 0 Or InStr(n, "town") > 0 Then Return Color.FromArgb(255, 150, 150, 150)
        If InStr(n, "desert") > 0 Or InStr(n, "sand") > 0 Then Return Color.FromArgb(255, 210, 190, 130)
        Return Color.FromArgb(255, 120, 160, 80)
    End Function
End Class
