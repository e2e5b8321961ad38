' Draws height-based shading on map hexes and holds shared drawing state: graphics objects,
' scratch bitmaps, fonts and hex images. DrawHeightMapLate shades a land hex on map 0 along each
' edge it shares with a sea neighbour. The tint and strength of each edge depend on that
' neighbour's height level. They come from built-in opacity tables, optionally replaced by a
' string list named in a rule variable. Zoom decides both the sprite-sheet cell size and the size
' drawn at tx, ty.
Partial Public Class CustomBitmapClass
    Private game As GameClass


    Private g2, g3 As System.Drawing.Graphics
    Private tmpbmp2 As System.Drawing.Bitmap
    Private tmpbmp2b As System.Drawing.Bitmap
    Private tmpbmp3 As System.Drawing.Bitmap

    Public stdFont1 As Drawing.Font
    Public stdFont2 As Drawing.Font
    Public Stdfont3 As Drawing.Font
    Public Stdfont4 As Drawing.Font
    Public stdFont1b As Drawing.Font

    Public tempHex As Bitmap
    Public tempHexSmall As Bitmap
    Public tempHexMed As Bitmap
    Public tempHexBig As Bitmap

    Private dcTileTipDynamicImgCache As Bitmap

    Private dcTileTipDynamicImgFileName As String


    Public Sub DrawHeightMapLate(ByRef useg As Graphics, cx As Integer, cy As Integer, cmap As Integer, tx As Integer, ty As Integer, Zoom As Integer)
        If game.AllowHeightMap = False Then
            Exit Sub
        End If
        Dim nh As Integer
        Dim i, n As Integer
        Dim unstandardheights As Boolean = False
        ' Sea and blacked-out centre hexes get no shading; either check sets the flag that makes
        ' the sub exit.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
            unstandardheights = True
        End If
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).BlackedOut = True Then
            unstandardheights = True
        End If
        If unstandardheights = True Then
            Exit Sub
        End If

        Dim ER() As Single
        Dim EG() As Single
        Dim EB() As Single
        Dim EZ() As Integer


        ReDim ER(9)
        ReDim EG(9)
        ReDim EB(9)
        ReDim EZ(9)
        'default
        ' Default opacities are indexed by 9 minus height, so height 9 gets 90 and height 0 gets
        ' 0, which draws nothing. The colour arrays stay 0, giving a black tint unless a palette
        ' is set.
        EZ(0) = 90
        EZ(1) = 80
        EZ(2) = 70
        EZ(3) = 60
        EZ(4) = 50
        EZ(5) = 40
        EZ(6) = 30
        EZ(7) = 20
        EZ(8) = 10
        EZ(9) = 0

        ' When SubProduct is 1 or more, only heights 9, 8 and 7 are shaded, with opacities 35, 18
        ' and 8.
        If game.Data.SubProduct >= 1 Then
            EZ(0) = 35
            EZ(1) = 18
            EZ(2) = 8
            EZ(3) = 0
            EZ(4) = 0
            EZ(5) = 0
            EZ(6) = 0
            EZ(7) = 0
            EZ(8) = 0
            EZ(9) = 0
        End If

        Dim usestringlist As Integer = -1


        If game.Data.SubProduct >= 1 Then
            unstandardheights = False
        End If

        ' A positive rule variable 416 names a string list whose row n writes index 9 - n, so row
        ' n describes height level n. Columns 0 to 2 are 0-255 colour parts scaled to 0-1, and
        ' column 3 is opacity kept in 0-255.
        If game.Data.RuleVar(416) > 0 Then
            usestringlist = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
        End If
        Dim p As Integer
        Dim val1 As Coordinate
        Dim sheetColumn, sheetRow As Integer
        If usestringlist > -1 Then
            For n = 0 To game.Data.StringListObj(usestringlist).Length
                i = 9 - n
                ER(i) = Val(game.Data.StringListObj(usestringlist).Data(n, 0)) / 255
                EG(i) = Val(game.Data.StringListObj(usestringlist).Data(n, 1)) / 255
                EB(i) = Val(game.Data.StringListObj(usestringlist).Data(n, 2)) / 255
                EZ(i) = CInt(Val(game.Data.StringListObj(usestringlist).Data(n, 3)))
            Next

        End If


        Dim ox1, oy1 As Integer

        ' Zoom 0 gives 64x48 cells, -1 gives 32x24, and any other value gives 128x96. The same
        ' size is used for source and destination, so sprites are drawn unscaled.
        If Zoom = 0 Then
            ox1 = 64
            oy1 = 48
        ElseIf Zoom = -1 Then
            ox1 = 32
            oy1 = 24
        Else
            ox1 = 128
            oy1 = 96
        End If
        For p = 1 To 6

            val1 = game.HandyFunctionsObj.HexNeighbour(cx, cy, 0, p)
            If val1.onmap = True Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(val1.x, val1.y).LandscapeType).IsSea = True Then

                    nh = game.Data.MapObj(0).HexObj(val1.x, val1.y).HeightLevel


                    ' This expects HeightLevel to be 0 to 9 to index the arrays. For example,
                    ' height 7 gives nh 2, and the default EZ(2) of 70 draws at alpha 70/255,
                    ' about 0.27.
                    nh = 9 - nh
                    If EZ(nh) > 0 Then
                        ' Column p - 1 on row 11 of the shadow sheet holds the edge sprite for
                        ' direction p, so each of the six directions uses its own cell.
                        sheetColumn = p - 1
                        sheetRow = 11

                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(sheetColumn * ox1, sheetRow * oy1, ox1, oy1), New Rectangle(tx, ty, ox1, oy1), ER(nh), EG(nh), EB(nh), EZ(nh) / 255, Nothing)
                    End If
                End If
            End If
        Next p


    End Sub

End Class
