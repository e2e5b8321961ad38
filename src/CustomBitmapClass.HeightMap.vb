' Draws the height-map overlay for one hex onto a Graphics surface at tile position tx, ty. It
' lays down a tinted base fill for the hex's height level, then optional beach and sea-edge
' shading, then shadows and lines for each contour line, and finally coastal beach pieces. Height
' data for the hex and its six neighbours comes from HexHeightMapData objects. Sprite cells are
' chosen by passing six 0/1 neighbour flags to game.SPRITE64 and reading game.SHEETX/SHEETY.
' Per-level colours and opacities come from built-in tables or from game string lists selected by
' rule variables. A running opacity, cl, links the layers: each new shade is computed against what
' is already drawn, so the drawing order matters.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports WindowsApplication1.DrawMod
Partial Public Class CustomBitmapClass
    ''' <summary>
    ''' cx and cy pick the hex in map 0, which is used for every landscape and river lookup, while
    ''' cmap is only passed on to HexHeightMapData. tx and ty are the tile's top-left corner on
    ''' useg. Zoom 0 gives 64x48 tiles, Zoom -1 gives 32x24, and any other value gives 128x96.
    ''' forInteriorSea selects the interior-sea pass, which for sea hexes draws only the base fill,
    ''' unless SubProduct is 1 or more.
    ''' </summary>
    Public Sub DrawHeightMap(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, ByVal forInteriorSea As Boolean)

        If game.AllowHeightMap = False Then Exit Sub

        Dim i, j, a, b As Integer
        Dim c As Integer
        Dim useGame As Boolean = True
        Dim lh As Integer
        Dim cl As Integer
        ' Per-level tables are indexed by height 0 to 9: colourData holds fill and shadow opacity
        ' from 0 to 255, incolor_* the fill and shadow tint, and color_* the contour line colour
        ' and alpha (0 to 1).
        Dim colourData() As Integer
        Dim neighHeight() As Integer
        Dim color_r(), color_g(), color_b(), color_a() As Single
        Dim incolor_r(), incolor_g(), incolor_b() As Single
        Dim lineList() As Integer
        Dim prepass As Boolean
        Dim oppLineType As Integer
        Dim sea As Single
        Dim tempc As Integer
        Dim neighData() As HexHeightMapData
        Dim cData As HexHeightMapData
        Dim riv, riv2 As Integer
        ' matchCoord(i) = 1 marks the directions that get a coastal beach piece at the end, and
        ' doCoastalBeach records whether any direction did.
        Dim matchCoord() As Integer
        Dim massSeaCount() As Integer
        Dim seaMatch() As Boolean
        Dim doCoastalBeach As Boolean = False
        Dim c1neigh, c2neigh, c3neigh As Integer
        Dim shadowX, shadowY As Integer
        Dim baseC As Integer
        Dim beachR, beachG, beachB As Single
        Dim shadeC As Integer
        Dim cont As Boolean
        Dim contB As Boolean
        Dim baseShadow, baseShadow1 As Integer
        Dim coord1, coord2 As Integer
        ' These are per-line scratch arrays, reallocated for each contour line. lineList holds the
        ' segment state per direction: 0 none, 1 candidate, 2 plain, 3 matched to a neighbour line
        ' at another index. lineListType records which flank is higher, and lineTypeHigherLevel
        ' records the matched index.
        Dim lineListType() As Integer
        Dim lineTypeHigherLevel() As Integer
        Dim skipLine() As Boolean
        Dim anyTL3 As Boolean
        Dim tempTL3, tempBase3 As Integer
        Dim lowcHeight As Integer
        Dim lineMaskEx, lineMaskExType As Integer

        Dim doInteriorSeaEffect As Boolean = False

        ' The interior-sea effect applies to sea hexes. In the interior-sea pass, a hex whose
        ' landscape is also flagged Interior falls back to the normal treatment instead.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
            doInteriorSeaEffect = True
        End If
        If doInteriorSeaEffect = True And forInteriorSea = True Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True Then
                doInteriorSeaEffect = False
            End If
        End If

        ' cData supplies this hex's height, line levels, neighbour coordinates and river flags.
        ' The six neighbours get their own HexHeightMapData only after the base fill is drawn.
        cData = New HexHeightMapData(game, cx, cy, cmap, forInteriorSea)

        ' zoom at 64
        Dim cfacX(6) As Integer
        Dim cfacY(6) As Integer
        Dim cfacW(6) As Integer
        Dim cfacH(6) As Integer
        ' Seven sub-rectangles tile one hex sprite: 0 is the centre, 1 the top strip, 2 and 3 the
        ' right column (upper, lower), 4 the bottom strip, and 5 and 6 the left column (lower,
        ' upper). At Zoom 1 they exactly cover 128x96; the per-segment drawing path uses them as
        ' both source and destination offsets.
        If Zoom = 1 Then
            cfacX(0) = 32 : cfacY(0) = 16
            cfacW(0) = 64 : cfacH(0) = 64

            cfacX(1) = 32 : cfacY(1) = 0
            cfacW(1) = 64 : cfacH(1) = 16

            cfacX(2) = 96 : cfacY(2) = 0
            cfacW(2) = 32 : cfacH(2) = 48

            cfacX(3) = 96 : cfacY(3) = 48
            cfacW(3) = 32 : cfacH(3) = 48

            cfacX(4) = 32 : cfacY(4) = 80
            cfacW(4) = 64 : cfacH(4) = 16

            cfacX(5) = 0 : cfacY(5) = 48
            cfacW(5) = 32 : cfacH(5) = 48

            cfacX(6) = 0 : cfacY(6) = 0
            cfacW(6) = 32 : cfacH(6) = 48
            ' zoom at 32
        ElseIf Zoom = 0 Then
            cfacX(0) = 16 : cfacY(0) = 8
            cfacW(0) = 32 : cfacH(0) = 32

            cfacX(1) = 16 : cfacY(1) = 0
            cfacW(1) = 32 : cfacH(1) = 8

            cfacX(2) = 48 : cfacY(2) = 0
            cfacW(2) = 16 : cfacH(2) = 24

            cfacX(3) = 48 : cfacY(3) = 24
            cfacW(3) = 16 : cfacH(3) = 24

            cfacX(4) = 16 : cfacY(4) = 40
            cfacW(4) = 32 : cfacH(4) = 8

            cfacX(5) = 0 : cfacY(5) = 24
            cfacW(5) = 16 : cfacH(5) = 24

            cfacX(6) = 0 : cfacY(6) = 0
            cfacW(6) = 16 : cfacH(6) = 24
        ElseIf Zoom = -1 Then
            cfacX(0) = 8 : cfacY(0) = 4
            cfacW(0) = 16 : cfacH(0) = 16

            cfacX(1) = 8 : cfacY(1) = 0
            cfacW(1) = 16 : cfacH(1) = 4

            cfacX(2) = 24 : cfacY(2) = 0
            cfacW(2) = 8 : cfacH(2) = 12

            cfacX(3) = 24 : cfacY(3) = 12
            cfacW(3) = 8 : cfacH(3) = 12

            cfacX(4) = 8 : cfacY(4) = 20
            cfacW(4) = 16 : cfacH(4) = 4

            cfacX(5) = 0 : cfacY(5) = 12
            cfacW(5) = 8 : cfacH(5) = 12

            cfacX(6) = 0 : cfacY(6) = 0
            cfacW(6) = 8 : cfacH(6) = 12
        End If

        sea = 0.5F

        ' Line colours default to white at alpha 0.6, or 0.42 when SubProduct is 1 or more. Under
        ' the interior-sea effect they default to fully transparent black.
        ReDim color_r(9)
        ReDim color_g(9)
        ReDim color_b(9)
        ReDim color_a(9)
        For tempc = 0 To 9
            If doInteriorSeaEffect = True Then
                color_r(tempc) = 0
                color_g(tempc) = 0
                color_b(tempc) = 0
                color_a(tempc) = 0
            Else
                color_r(tempc) = 1
                color_g(tempc) = 1
                color_b(tempc) = 1
                color_a(tempc) = 0.6
                If game.Data.SubProduct >= 1 Then color_a(tempc) = 0.42
            End If
        Next
        ' When SubProduct is 1 or more, levels 0 to 4 get alphas falling from 0.62 in steps of
        ' 0.04, so lower contours are drawn slightly stronger.
        If game.Data.SubProduct >= 1 Then
            color_a(0) = 0.62
            color_a(1) = 0.58
            color_a(2) = 0.54
            color_a(3) = 0.5
            color_a(4) = 0.46
        End If

        ReDim incolor_r(9)
        ReDim incolor_g(9)
        ReDim incolor_b(9)
        ReDim colourData(9)

        ' This runs after the line colour tables are filled, so those tables still reflect the
        ' earlier sea decision. From here on, the hex is treated as not being an interior sea.
        If game.Data.SubProduct >= 1 Then
            doInteriorSeaEffect = False
            forInteriorSea = False
        End If

        cl = 0
        ' Under the interior-sea effect, fill opacity falls from 90 at level 0 to 0 at level 9.
        ' Otherwise lower levels are darker, and levels 6 and up get no fill (levels 3 and up when
        ' SubProduct is 1 or more). A level with opacity 0 draws neither fill nor shadow.
        If doInteriorSeaEffect = True Then
            colourData(0) = 90
            colourData(1) = 80
            colourData(2) = 70
            colourData(3) = 60
            colourData(4) = 50
            colourData(5) = 40
            colourData(6) = 30
            colourData(7) = 20
            colourData(8) = 10
            colourData(9) = 0
        Else
            colourData(0) = 70
            colourData(1) = 50
            colourData(2) = 32
            colourData(3) = 20
            colourData(4) = 10
            colourData(5) = 5
            colourData(6) = 0
            colourData(7) = 0
            colourData(8) = 0
            colourData(9) = 0
            If game.Data.SubProduct >= 1 Then
                colourData(0) = 35
                colourData(1) = 18
                colourData(2) = 8
                colourData(3) = 0
                colourData(4) = 0
                colourData(5) = 0
                colourData(6) = 0
                colourData(7) = 0
                colourData(8) = 0
                colourData(9) = 0
            End If
        End If

        ' This is the valid range for cHeight; a hex outside it draws nothing at all, because
        ' every drawing step below sits inside that range check.
        Dim minHeight As Integer = 0
        Dim maxHeight As Integer = 9

        ' When rule variable 415 (normal hexes) or 416 (interior-sea effect) is positive, it is
        ' read as a string list ID. If no list with that ID is found, the routine exits before
        ' drawing anything.
        Dim HList As Integer = -1

        ' load heightmap colour data for the fill up to the height
        If game.Data.RuleVar(415) > 0 And doInteriorSeaEffect = False Then
            HList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(415)))
            If HList = -1 Then
                Exit Sub
            End If
        End If

        If game.Data.RuleVar(416) > 0 And doInteriorSeaEffect = True Then
            HList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
            If HList = -1 Then
                Exit Sub
            End If
        End If

        Dim tH As Integer
        If HList > -1 Then
            ' Each string list row overrides one height level: row tH maps to level tH, or to 9 -
            ' tH under the interior-sea effect. Columns 0 to 2 are fill RGB, 3 is fill opacity, 4
            ' to 6 are line RGB and 7 is line alpha, all parsed from 0-255 text. Colours and line
            ' alpha are scaled to 0-1.
            For tH = 0 To game.Data.StringListObj(HList).Length
                tempc = tH
                If doInteriorSeaEffect = True Then tempc = 9 - tH
                incolor_r(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 0)) / 255
                incolor_g(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 1)) / 255
                incolor_b(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 2)) / 255
                colourData(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 3))

                color_r(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 4)) / 255
                color_g(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 5)) / 255
                color_b(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 6)) / 255
                color_a(tempc) = Val(game.Data.StringListObj(HList).Data(tH, 7)) / 255
            Next
        End If

        lh = 0

        Dim lineMaxX, lineMaxY As Integer
        If Zoom = 0 Then
            lineMaxX = 64
            lineMaxY = 48
        ElseIf Zoom = -1 Then
            lineMaxX = 32
            lineMaxY = 24
        Else
            lineMaxX = 128
            lineMaxY = 96
        End If

        If cData.cHeight >= minHeight And cData.cHeight <= maxHeight Then
            ' For the base fill, the white hex sprite is tinted with the level's fill colour at
            ' opacity c/255, and cl records the opacity now covering the tile. In the interior-sea
            ' pass, a sea hex uses level 0's opacity and stops right after this fill.
            c = colourData(cData.cHeight)
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And forInteriorSea = True Then
                c = colourData(0)
            End If
            If c > 0 And c < 255 Then
                DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), New Rectangle(0, 0, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), incolor_r(cData.cHeight), incolor_g(cData.cHeight), incolor_b(cData.cHeight), c / 255, Nothing)
                cl = c
            End If
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
                If forInteriorSea = True Then
                    Exit Sub
                End If
            End If


            ' Index 0 is unused; entries 1 to 6 follow cData.neighbourCoord in direction order.
            ReDim neighData(6)
            For i = 1 To 6
                neighData(i) = New HexHeightMapData(game, cData.neighbourCoord(i).x, cData.neighbourCoord(i).y, cData.neighbourCoord(i).map, forInteriorSea)
            Next
            ReDim matchCoord(6)

            ' Coastal beach detection only runs for normal hexes above height 0, and only looks at
            ' on-map neighbours that are also above height 0.
            If doInteriorSeaEffect = False Then
                If cData.cHeight > 0 Then
                    For i = 1 To 6
                        If cData.neighbourCoord(i).onmap = True And neighData(i).cHeight > 0 Then

                            ' This is direction arithmetic with wraparound in 1..6. a is one step
                            ' past the direction opposite i, c1neigh follows a, j precedes i,
                            ' c2neigh follows i, and c3neigh precedes j. For i = 2: the opposite
                            ' is 5, so a = 6, c1neigh = 1, j = 1, c2neigh = 3 and c3neigh = 6.
                            a = i + 3
                            If a > 6 Then
                                a = a - 6
                            End If
                            a = a + 1
                            If a > 6 Then
                                a = 1
                            End If
                            c1neigh = a + 1
                            If c1neigh > 6 Then
                                c1neigh = 1
                            End If
                            j = i - 1
                            If j < 1 Then
                                j = 6
                            End If
                            b = j + 3
                            c2neigh = i + 1
                            If c2neigh > 6 Then
                                c2neigh = 1
                            End If
                            If b > 6 Then
                                b = b - 6
                            End If
                            c3neigh = j - 1
                            If c3neigh < 1 Then
                                c3neigh = 6
                            End If

                            ' check for river
                            riv = game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1)
                            ' A river on side i counts only when GetRiverHeight for this hex and
                            ' side is at least 1; otherwise riv becomes -1 and the side is treated
                            ' as riverless. RiverType sides are 0-based, hence i - 1.
                            If riv > -1 Then
                                If game.Data.RiverTypeObj(riv).GetRiverHeight(game, cx, cy, i - 1) < 1 Then
                                    riv = -1
                                End If
                            End If
                            riv2 = game.Data.MapObj(0).HexObj(cx, cy).RiverType(j - 1)
                            If riv2 > -1 Then
                                If game.Data.RiverTypeObj(riv2).GetRiverHeight(game, cx, cy, j - 1) < 1 Then
                                    riv2 = -1
                                End If
                            End If

                            ' When neither side i nor side j carries a counted river, a beach
                            ' piece is considered only if neighbour i has river height applied on
                            ' its side a and this hex has none on sides i and j.
                            If riv = -1 And riv2 = -1 Then
                                ' use it any way for "merging" a water-hex with its neighbour
                                If neighData(i).riverHeightApplied(a) = 1 Then
                                    If cData.riverHeightApplied(i) = 0 Then
                                        If cData.riverHeightApplied(j) = 0 Then
                                            ' cont starts true and the later checks override it in
                                            ' order, so the last applicable check wins. A
                                            ' neighbour-j river flag on c2neigh can undo the two
                                            ' towering-coast vetoes. A neighbour with exactly
                                            ' three lines, or any of sides i, j and c2neigh being
                                            ' off the map, still vetoes it.
                                            cont = True
                                            If cData.lineHeightLevel(1) <= neighData(j).lineHeightLevel(1) And neighData(j).lineHeightLevel(1) >= 1 Then cont = False ' extra for towering coast-lines
                                            If cData.lineHeightLevel(1) <= neighData(i).lineHeightLevel(1) And neighData(i).lineHeightLevel(1) >= 1 Then cont = False ' extra for towering coast-lines
                                            If neighData(j).riverHeightApplied(c2neigh) = 1 Then cont = True
                                            If neighData(j).maxLines = 3 Then cont = False
                                            If neighData(a).maxLines = 3 Then cont = False
                                            If cData.neighbourCoord(i).onmap = False Then cont = False
                                            If cData.neighbourCoord(j).onmap = False Then cont = False
                                            If cData.neighbourCoord(c2neigh).onmap = False Then cont = False
                                            If cont = True Then
                                                doCoastalBeach = True
                                                matchCoord(i) = 1
                                            End If

                                        End If
                                    End If
                                End If
                            Else
                                Dim riv3 = game.Data.MapObj(0).HexObj(cData.neighbourCoord(i).x, cData.neighbourCoord(i).y).RiverType(a - 1)
                                If riv3 > -1 Then
                                    If game.Data.RiverTypeObj(riv3).GetRiverHeight(game, cData.neighbourCoord(i).x, cData.neighbourCoord(i).y, a - 1) < 1 Then
                                        riv3 = -1
                                    End If
                                End If

                                If riv3 > -1 Then
                                    contB = False
                                    If Math.Max(neighData(j).cHeight, neighData(i).cHeight) = cData.cHeight Then
                                        contB = True
                                    End If
                                    If neighData(c2neigh).maxLines = 3 Then contB = True
                                    If neighData(c3neigh).maxLines = 3 Then contB = True
                                    If Math.Abs(neighData(j).cHeight - neighData(i).cHeight) <> 1 Then contB = False
                                    If cData.cHeight > neighData(i).cHeight + 1 And cData.cHeight <= neighData(j).cHeight Then contB = True
                                    If riv2 > -1 And cData.riverHeightApplied(j) < 1 Or riv > -1 And cData.riverHeightApplied(i) < 1 Then
                                        If neighData(i).riverHeightApplied(a) > 0 Or neighData(i).riverHeightApplied(c1neigh) > 0 Then contB = True
                                    End If
                                    If neighData(j).cHeight = 0 Or neighData(i).cHeight = 0 Then contB = False
                                    If riv2 > -1 Then
                                        If neighData(c3neigh).cHeight <= neighData(j).cHeight And neighData(c3neigh).cHeight < cData.cHeight Then contB = False
                                    End If
                                    If neighData(i).cHeight - cData.cHeight = 3 Then contB = False
                                    If neighData(j).cHeight - cData.cHeight = 3 Then contB = False
                                    If cData.maxLines > 0 And cData.lineHeightLevel(1) = 0 Then contB = False

                                    If cData.lineHeightLevel(1) = neighData(j).lineHeightLevel(1) And neighData(j).lineHeightLevel(1) >= 1 Then If game.Data.MapObj(0).HexObj(cx, cy).RiverType(j - 1) = -1 Then contB = False
                                    If cData.lineHeightLevel(1) = neighData(i).lineHeightLevel(1) And neighData(i).lineHeightLevel(1) >= 1 Then If game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 Then contB = False

                                    If cData.lineHeightLevel(1) = neighData(j).lineHeightLevel(2) And neighData(j).lineHeightLevel(2) >= 1 Then If game.Data.MapObj(0).HexObj(cx, cy).RiverType(j - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 Then contB = False
                                    If cData.lineHeightLevel(1) = neighData(i).lineHeightLevel(2) And neighData(i).lineHeightLevel(2) >= 1 Then If game.Data.MapObj(0).HexObj(cx, cy).RiverType(j - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 Then contB = False

                                    If cData.maxLines = 3 Then contB = False

                                    If (riv = -1 And riv2 = -1) Or (riv2 = -1 And riv3 = -1) Or (riv = -1 And riv3 = -1) Then
                                    Else
                                        contB = False
                                    End If

                                    If cData.neighbourCoord(i).onmap = False Then contB = False

                                    If contB = True Then
                                        doCoastalBeach = True
                                        matchCoord(i) = 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' The beach and sea-edge layer is drawn only when the interior-sea effect is off and
            ' this hex is not itself an interior sea. It also needs rule variable 417 to name an
            ' existing string list.
            If useGame = True And doInteriorSeaEffect = False And (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True) = False Then
                HList = -1
                If game.Data.RuleVar(417) > 0 Then
                    HList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(417)))
                End If
                If HList > -1 Then

                    ReDim massSeaCount(6)
                    Dim seaCount As Integer = 0
                    ReDim seaMatch(6)
                    Dim maxLowest As Integer = 0
                    ' massSeaCount is 0 for a sea neighbour when this hex is at height 0, and 1
                    ' otherwise; together the six values pick a HEIGHTMAP_BEACH cell. seaMatch
                    ' marks neighbours not counted that way which still form a lowland/sea edge
                    ' through their own side j.
                    For i = 1 To 6
                        massSeaCount(i) = 1
                        seaMatch(i) = False
                        If neighData(i).seaHex = True And cData.cHeight = 0 Then        ' neigh is sea and centre is lowland
                            massSeaCount(i) = 0
                            seaCount = seaCount + 1
                        Else
                            ' j is one step past the side of neighbour i opposite i; for example,
                            ' i = 4 gives 7 - 6 = 1, then j = 2. The first case matches when
                            ' neighbour i is at height 0 and the hex on its side j is sea.
                            ' maxLowest counts every match from both cases.
                            j = i + 3 ' check for beach-neigh to sea
                            If j > 6 Then j = j - 6
                            j = j + 1
                            If j > 6 Then j = 1
                            If neighData(i).neighbourCoord(j).onmap = True And neighData(i).cHeight = 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighData(i).neighbourCoord(j).x, neighData(i).neighbourCoord(j).y).LandscapeType).IsSea = True Then
                                    seaMatch(i) = True
                                    maxLowest = maxLowest + 1
                                End If
                            End If
                            ' The second case matches when neighbour i is sea, this hex is above
                            ' height 0, and the hex on neighbour i's side j is land with
                            ' HeightLevel 0.
                            If neighData(i).neighbourCoord(j).onmap = True And neighData(i).seaHex = True And cData.cHeight > 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighData(i).neighbourCoord(j).x, neighData(i).neighbourCoord(j).y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(0).HexObj(neighData(i).neighbourCoord(j).x, neighData(i).neighbourCoord(j).y).HeightLevel = 0 Then
                                        seaMatch(i) = True
                                        maxLowest = maxLowest + 1
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' trying sea before merging
                    If seaCount > 0 Or maxLowest > 0 Then
                        ' The beach tint defaults to (0.9, 0.8, 0.7) at opacity 175, and is
                        ' replaced by columns 0 to 3 of the string list as the loop walks its
                        ' rows.
                        beachR = 0.9
                        beachG = 0.8
                        beachB = 0.7
                        baseC = 175
                        If HList > -1 Then
                            For tH = 0 To game.Data.StringListObj(HList).Length
                                tempc = tH
                                If doInteriorSeaEffect = True Then tempc = 9 - tH
                                beachR = Val(game.Data.StringListObj(HList).Data(tH, 0)) / 255
                                beachG = Val(game.Data.StringListObj(HList).Data(tH, 1)) / 255
                                beachB = Val(game.Data.StringListObj(HList).Data(tH, 2)) / 255
                                baseC = Val(game.Data.StringListObj(HList).Data(tH, 3))
                            Next
                        End If

                        ' When any sea neighbour was counted, one whole HEIGHTMAP_BEACH cell
                        ' chosen by the sea/non-sea pattern is drawn. The per-direction pieces are
                        ' cleared so they are not drawn on top of it. An opacity of 0 skips the
                        ' draw.
                        If seaCount > 0 Then
                            For i = 1 To 6
                                seaMatch(i) = False
                            Next
                            shadowY = game.SPRITE64(massSeaCount(1), massSeaCount(2), massSeaCount(3), massSeaCount(4), massSeaCount(5), massSeaCount(6))
                            If baseC > 0 Then
                                DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_BEACH, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX, game.SHEETY(shadowY) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), beachR, beachG, beachB, baseC / 255)
                            End If
                        End If
                        ' Each matched direction draws the HEIGHTMAP_TRANS_SHADOW cell at column
                        ' 4, row i - 1. For example, direction 3 at Zoom 0 reads the source
                        ' rectangle (256, 96, 64, 48).
                        For i = 1 To 6
                            If seaMatch(i) = True Then
                                shadowX = 4
                                shadowY = i - 1

                                DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(shadowX * lineMaxX, shadowY * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), beachR, beachG, beachB, baseC / 255)
                            End If
                        Next
                    End If
                End If
            End If

            ' Contour lines are processed from the highest line index down to 1. cl carries the
            ' opacity already laid down, so each line's shadow adds only the difference. The
            ' full-cell sheet choices below exist for indices 1 to 3.
            For i = cData.maxLines To 1 Step -1

                ' A level of -999 or below marks an empty line slot, and that slot is skipped.
                If cData.lineHeightLevel(i) > -999 Then

                    ReDim neighHeight(6)
                    prepass = False
                    ReDim lineList(6)       'no height lines needing to be drawn yet
                    ReDim lineTypeHigherLevel(6)
                    ReDim lineListType(6)
                    ReDim skipLine(6)

                    ' neighHeight(j) = 1 if the neighbour j is higher than the current line level
                    For j = 1 To 6
                        ' prepass becomes true when at least one neighbour is at or below this
                        ' line's level. If none is, the hex is ringed by higher ground at this
                        ' level and nothing is drawn for the line. lineList starts as a copy of
                        ' neighHeight.
                        If cData.neighbourHeight(j) <= cData.lineHeightLevel(i) Then
                            neighHeight(j) = 0
                            prepass = True
                            lineList(j) = 0
                        Else
                            neighHeight(j) = 1
                            lineList(j) = 1
                        End If
                    Next

                    For j = 1 To 6
                        If neighHeight(j) = 1 Then
                            c1neigh = j - 1
                            c2neigh = j + 1
                            If c1neigh < 1 Then c1neigh = 6
                            If c2neigh > 6 Then c2neigh = 1

                            ' A higher neighbour flanked by two lower ones is dropped when it has
                            ' lines of its own and its line at the same index sits at a different
                            ' level. This way a lone bump does not get a contour segment here.
                            If neighHeight(c1neigh) = 0 And neighHeight(c2neigh) = 0 Then
                                If neighData(j).maxLines > 0 Then
                                    If neighData(j).lineHeightLevel(i) <> cData.lineHeightLevel(i) Then
                                        neighHeight(j) = 0
                                        lineList(j) = 0
                                        skipLine(j) = True
                                    End If
                                End If
                            End If

                            If neighHeight(j) = 1 Then
                                b = j + 3
                                If b > 6 Then b = b - 6
                                ' b is neighbour j's side opposite j, and baseShadow and
                                ' baseShadow1 are the sides on either side of b; for example, j =
                                ' 2 gives b = 5, then 4 and 6.
                                baseShadow = b - 1
                                If baseShadow < 1 Then baseShadow = 6
                                baseShadow1 = b + 1
                                If baseShadow1 > 6 Then baseShadow1 = 1

                                ' This passes when each flank is lower, or when neighbour j has
                                ' river height on the paired side. If neighbour j also has lines,
                                ' has river height on one of those sides, and stands less than two
                                ' levels above this line, a flank with the same level at index i
                                ' suppresses the segment. The exception is a first line shared at
                                ' equal level.
                                If (neighHeight(c2neigh) = 0 Or neighData(j).HexRiverHeight(baseShadow) > 0) And (neighHeight(c1neigh) = 0 Or neighData(j).HexRiverHeight(baseShadow1) > 0) Then
                                    If neighData(j).maxLines > 0 And (neighData(j).HexRiverHeight(baseShadow) > 0 Or neighData(j).HexRiverHeight(baseShadow1) > 0) Then
                                        If neighData(j).cHeight - 2 < cData.lineHeightLevel(i) Then
                                            If Not (i = 1 And neighData(j).lineHeightLevel(i) = cData.lineHeightLevel(i)) Then

                                                ' avoiding too many double lines
                                                If cData.lineHeightLevel(i) = neighData(c2neigh).lineHeightLevel(i) Then
                                                    neighHeight(j) = 0
                                                    skipLine(j) = True
                                                    lineList(j) = 0
                                                End If

                                                ' avoiding too many double lines
                                                If cData.lineHeightLevel(i) = neighData(c1neigh).lineHeightLevel(i) Then
                                                    neighHeight(j) = 0
                                                    skipLine(j) = True
                                                    lineList(j) = 0
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    'define what to draw for each direction
                    For j = 1 To 6
                        ' lineListType is 1 when the flank before (c1neigh) is higher, 2 when the
                        ' flank after (c2neigh) is higher, and 0 when they are equal. It later
                        ' selects the row variant in the TRANS sheets.
                        lineListType(j) = 0
                        If lineList(j) = 1 Then
                            c1neigh = j - 1
                            c2neigh = j + 1
                            If c1neigh < 1 Then c1neigh = 6
                            If c2neigh > 6 Then c2neigh = 1

                            ' Under the interior-sea effect, any land flank counts as height 9, so
                            ' a sea flank is always the lower one when set against land.
                            If doInteriorSeaEffect = True Then
                                coord1 = neighData(c1neigh).cHeight
                                coord2 = neighData(c2neigh).cHeight
                                If neighData(c1neigh).seaHex = False Then coord1 = 9
                                If neighData(c2neigh).seaHex = False Then coord2 = 9

                                If coord1 > coord2 Then lineListType(j) = 1
                                If coord1 < coord2 Then lineListType(j) = 2
                            Else
                                ' check which side is higher
                                If neighData(c1neigh).cHeight > neighData(c2neigh).cHeight Then lineListType(j) = 1
                                If neighData(c1neigh).cHeight < neighData(c2neigh).cHeight Then lineListType(j) = 2
                            End If

                            ' adapt for rivers
                            If doInteriorSeaEffect = False Then
                                ' A counted river on this hex's side toward a flank overrides the
                                ' type when the line lies exactly one level below this hex. A
                                ' river toward c1neigh gives 2 and one toward c2neigh gives 1;
                                ' c2neigh is checked last, so it wins when both apply. Example:
                                ' cHeight 3, line level 2, river toward c2neigh only gives type 1.
                                Dim rivC = game.Data.MapObj(0).HexObj(cx, cy).RiverType(c1neigh - 1)
                                If rivC > -1 Then
                                    If game.Data.RiverTypeObj(rivC).GetRiverHeight(game, cx, cy, c1neigh - 1) < 1 Then
                                        rivC = -1
                                    End If
                                End If
                                Dim rivC2 As Integer
                                rivC2 = game.Data.MapObj(0).HexObj(cx, cy).RiverType(c2neigh - 1)
                                If rivC2 > -1 Then
                                    If game.Data.RiverTypeObj(rivC2).GetRiverHeight(game, cx, cy, c2neigh - 1) < 1 Then
                                        rivC2 = -1
                                    End If
                                End If

                                If rivC > -1 Then
                                    baseShadow = 1
                                    If cData.lineHeightLevel(i) = cData.cHeight - baseShadow Then
                                        lineListType(j) = 2
                                    End If
                                End If
                                If rivC2 > -1 Then
                                    baseShadow = 1
                                    If cData.lineHeightLevel(i) = cData.cHeight - baseShadow Then
                                        lineListType(j) = 1
                                    End If
                                End If
                            End If

                            If neighHeight(c1neigh) > 0 And neighHeight(c2neigh) > 0 Then lineList(j) = 0 'no lines for middle parts of plains

                            If cData.neighbourCoord(j).onmap = True Then
                            Else
                                lineList(j) = 0 'no lines if neigh is off map
                            End If

                        End If
                    Next

                    anyTL3 = False
                    For j = 1 To 6
                        If lineList(j) = 1 Then
                            tempTL3 = 999
                            ' Each surviving segment looks through neighbour j's lines for the
                            ' first one at this line's level. If that match is at a different
                            ' index k, the segment becomes 3 and k is recorded. Otherwise,
                            ' including when there is no match, it becomes 2. Any 3 switches the
                            ' line to the per-segment path below.
                            For k As Integer = 1 To neighData(j).maxLines
                                ' select the line which will be matched
                                If neighData(j).lineHeightLevel(k) = cData.lineHeightLevel(i) Then
                                    tempTL3 = k
                                    Exit For
                                End If
                            Next

                            If tempTL3 < 999 And tempTL3 <> i Then
                                lineList(j) = 3
                                lineTypeHigherLevel(j) = tempTL3
                                anyTL3 = True
                            Else
                                lineList(j) = 2
                            End If
                        End If
                    Next

                    If prepass = True Then
                        If anyTL3 = False Then
                            ' With no segment of type 3, the whole tile comes from one sheet cell.
                            ' SPRITE64 turns the six 0/1 higher-neighbour flags into a cell index,
                            ' and SHEETX/SHEETY give its column and row, scaled by the tile size.
                            ' The cell depends on neighHeight, not lineList, so the plain and
                            ' off-map clearing does not affect this path.
                            tempc = game.SPRITE64(neighHeight(1), neighHeight(2), neighHeight(3), neighHeight(4), neighHeight(5), neighHeight(6))

                            c = colourData(cData.lineHeightLevel(i))

                            tempBase3 = cData.lineHeightLevel(i)
                            If c > 0 And c < 255 Then
                                ' shadeC is the extra opacity that, when alpha-blended over the cl
                                ' already drawn, brings total coverage to c. Example with default
                                ' tables: a level-2 hex fill leaves cl = 32, then a line at level
                                ' 1 has c = 50, so shadeC = CInt(255 * 18 / 223) = 21. When c is 0
                                ' or 255, no shadow is drawn and cl stays unchanged.
                                shadeC = CInt(255 * (c - cl) / (255 - cl))
                                If i = 1 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), incolor_r(tempBase3), incolor_g(tempBase3), incolor_b(tempBase3), shadeC / 255, Nothing)
                                End If
                                If i = 2 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), incolor_r(tempBase3), incolor_g(tempBase3), incolor_b(tempBase3), shadeC / 255, Nothing)
                                End If
                                If i = 3 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), incolor_r(tempBase3), incolor_g(tempBase3), incolor_b(tempBase3), shadeC / 255, Nothing)
                                End If
                                cl = c
                            End If
                            ' A line alpha of exactly 1 draws the line sprite untinted; any other
                            ' alpha tints it with the level's color_* values. Shadows always use
                            ' the incolor_* tint instead.
                            If color_a(tempBase3) = 1 Then
                                If i = 1 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY))
                                End If
                                If i = 2 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY))
                                End If
                                If i = 3 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY))
                                End If
                            Else
                                If i = 1 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), color_r(tempBase3), color_g(tempBase3), color_b(tempBase3), color_a(tempBase3), Nothing)
                                End If
                                If i = 2 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), color_r(tempBase3), color_g(tempBase3), color_b(tempBase3), color_a(tempBase3), Nothing)
                                End If
                                If i = 3 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(tempc) * lineMaxX, game.SHEETY(tempc) * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), color_r(tempBase3), color_g(tempBase3), color_b(tempBase3), color_a(tempBase3), Nothing)
                                End If
                            End If
                        ElseIf anyTL3 = True Then
                            ' On the per-segment path, each of the seven cfac rectangles is drawn
                            ' separately. They do not overlap, so every segment's shadeC uses the
                            ' same starting cl. lowcHeight keeps the highest opacity reached so cl
                            ' can advance once at the end.
                            lowcHeight = cl
                            For j = 0 To 6

                                ' Segments 1 to 3 of type 3 on lines after the first come from the
                                ' TRANS sheets. lineMaskEx picks the row: two rows per segment,
                                ' plus 1 for type 1. lineMaskExType picks the column from the
                                ' matched index and i; unlisted combinations stay at column 0.
                                ' Example: j = 2, type 1, matched index 3, i = 2 gives row 3 and
                                ' column 1, so Zoom 1 reads (224, 288, 32, 48).
                                If j >= 1 And j <= 3 And lineList(j) = 3 And i > 1 Then   'just draw the lower double lines

                                    coord1 = 0 ' additional coord conditions for the special cases
                                    coord2 = 0
                                    baseShadow = 0
                                    lineMaskEx = ((j - 1) * 2)
                                    lineMaskExType = 0
                                    If lineListType(j) = 1 Then lineMaskEx += 1
                                    If lineTypeHigherLevel(j) = 1 And i = 2 Then lineMaskExType = 0     ' top
                                    If lineTypeHigherLevel(j) = 3 And i = 2 Then lineMaskExType = 1     ' bottom
                                    If lineTypeHigherLevel(j) = 1 And i = 3 Then lineMaskExType = 2     ' top
                                    If lineTypeHigherLevel(j) = 2 And i = 3 Then lineMaskExType = 3     ' bottom

                                    c = colourData(cData.lineHeightLevel(i))
                                    oppLineType = cData.lineHeightLevel(i)
                                    If c > 0 And c < 255 Then
                                        shadeC = CInt(255 * (c - cl) / (255 - cl))
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), incolor_r(oppLineType), incolor_g(oppLineType), incolor_b(oppLineType), shadeC / 255, Nothing)   ' shadowline
                                        If c > lowcHeight Then
                                            lowcHeight = c
                                        End If
                                    End If

                                    If color_a(oppLineType) = 1 Then
                                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)))   ' shadowline
                                    Else
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), color_r(oppLineType), color_g(oppLineType), color_b(oppLineType), color_a(oppLineType), Nothing)   ' shadowline
                                    End If
                                ElseIf j >= 4 And j <= 6 And lineList(j) = 3 And lineTypeHigherLevel(j) = 1 Then 'only draw the upper double lines for the parts at the higher level
                                    coord1 = 0 ' additional coord conditions for the special cases
                                    coord2 = 0
                                    baseShadow = 0
                                    lineMaskEx = ((j - 1) * 2)
                                    lineMaskExType = 0
                                    If j = 5 Then lineMaskEx += 2
                                    If j = 6 Then lineMaskEx -= 2
                                    If lineListType(j) = 2 Then lineMaskEx += 1

                                    If j = 4 Then
                                        If lineTypeHigherLevel(j) = 1 And i = 2 Then lineMaskExType = 0     ' left
                                        If lineTypeHigherLevel(j) = 3 And i = 2 Then lineMaskExType = 1     ' left
                                        If lineTypeHigherLevel(j) = 1 And i = 3 Then lineMaskExType = 2     ' left
                                        If lineTypeHigherLevel(j) = 2 And i = 3 Then lineMaskExType = 3     ' left

                                    ElseIf j = 5 Or j = 6 Then
                                        If lineTypeHigherLevel(j) = 1 And i = 2 Then lineMaskExType = 3     ' right
                                        If lineTypeHigherLevel(j) = 3 And i = 2 Then lineMaskExType = 2     ' right
                                        If lineTypeHigherLevel(j) = 1 And i = 3 Then lineMaskExType = 1     ' right
                                        If lineTypeHigherLevel(j) = 2 And i = 3 Then lineMaskExType = 0     ' right
                                    End If

                                    c = colourData(cData.lineHeightLevel(i))
                                    oppLineType = cData.lineHeightLevel(i)
                                    If c > 0 And c < 255 Then
                                        shadeC = CInt(255 * (c - cl) / (255 - cl))
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), incolor_r(oppLineType), incolor_g(oppLineType), incolor_b(oppLineType), shadeC / 255, Nothing)   ' shadowline
                                        If c > lowcHeight Then
                                            lowcHeight = c
                                        End If
                                    End If

                                    If color_a(oppLineType) = 1 Then
                                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)))   ' shadowline
                                    Else
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(lineMaskExType * lineMaxX + cfacX(j), lineMaskEx * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), color_r(oppLineType), color_g(oppLineType), color_b(oppLineType), color_a(oppLineType), Nothing)   ' shadowline
                                    End If

                                Else         ' draw the short parts at a different height

                                    ' Every other segment is cut from the same full sheet cell the
                                    ' plain path would use, offset by that segment's cfac
                                    ' rectangle. This includes the centre, segments of types 0 and
                                    ' 2, and type-3 segments not handled above, so the tile is
                                    ' assembled piece by piece.
                                    shadowY = game.SPRITE64(neighHeight(1), neighHeight(2), neighHeight(3), neighHeight(4), neighHeight(5), neighHeight(6))
                                    c = colourData(cData.lineHeightLevel(i))
                                    oppLineType = cData.lineHeightLevel(i)
                                    If c > 0 And c < 255 Then
                                        shadeC = CInt(255 * (c - cl) / (255 - cl))
                                        If i = 1 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), incolor_r(oppLineType), incolor_g(oppLineType), incolor_b(oppLineType), shadeC / 255, Nothing)
                                        End If
                                        If i = 2 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), incolor_r(oppLineType), incolor_g(oppLineType), incolor_b(oppLineType), shadeC / 255, Nothing)
                                        End If
                                        If i = 3 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), incolor_r(oppLineType), incolor_g(oppLineType), incolor_b(oppLineType), shadeC / 255, Nothing)
                                        End If
                                        If c > lowcHeight Then
                                            lowcHeight = c
                                        End If
                                    End If

                                    ' line part at this level
                                    If color_a(oppLineType) = 1 Then
                                        If i = 1 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)))
                                        End If
                                        If i = 2 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)))
                                        End If
                                        If i = 3 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)))
                                        End If
                                    Else
                                        If i = 1 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), color_r(oppLineType), color_g(oppLineType), color_b(oppLineType), color_a(oppLineType), Nothing)
                                        End If
                                        If i = 2 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), color_r(oppLineType), color_g(oppLineType), color_b(oppLineType), color_a(oppLineType), Nothing)
                                        End If
                                        If i = 3 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(shadowY) * lineMaxX + cfacX(j), game.SHEETY(shadowY) * lineMaxY + cfacY(j), cfacW(j), cfacH(j)), New Rectangle(tx + cfacX(j), ty + cfacY(j), cfacW(j), cfacH(j)), color_r(oppLineType), color_g(oppLineType), color_b(oppLineType), color_a(oppLineType), Nothing)
                                        End If
                                    End If
                                End If
                            Next
                            ' cl advances to the highest segment opacity drawn for this line,
                            ' which is never below its earlier value.
                            cl = lowcHeight

                        End If
                    End If
                End If

            Next

            ' Coastal beach pieces marked in matchCoord are drawn last, over the contour lines,
            ' and only for hexes above height 0. Column 4 is the default, and the row is i - 1.
            ' Column 5 is used when this hex and neighbours i and i - 1 share one height and
            ' neighbour i's second line is one level lower.
            If doCoastalBeach = True And doInteriorSeaEffect = False Then
                For i = 1 To 6
                    If matchCoord(i) = 1 And cData.cHeight > 0 Then
                        shadowX = 4
                        shadowY = i - 1
                        c1neigh = i - 1
                        If c1neigh < 1 Then c1neigh = 6
                        If cData.cHeight = neighData(i).cHeight And cData.cHeight = neighData(c1neigh).cHeight And neighData(i).maxLines > 1 Then
                            If neighData(i).lineHeightLevel(2) = cData.cHeight - 1 Then
                                shadowX = 5
                            End If
                        End If

                        ' cl is reset to this hex's base fill opacity rather than the running
                        ' value, and the piece is shaded with the level one below. Example with
                        ' default tables: cHeight 2 gives cl = 32 and c = 50, so shadeC = 21.
                        cl = colourData(cData.cHeight)
                        c = colourData(cData.cHeight - 1)
                        tempBase3 = cData.cHeight - 1
                        If c > 0 And c < 255 Then
                            shadeC = CInt(255 * (c - cl) / (255 - cl))

                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(shadowX * lineMaxX, shadowY * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), incolor_r(tempBase3), incolor_g(tempBase3), incolor_b(tempBase3), shadeC / 255, Nothing)   ' shadowline
                            cl = c
                        End If
                        If color_a(tempBase3) = 1 Then
                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(shadowX * lineMaxX, shadowY * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY))   ' shadowline
                        Else
                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(shadowX * lineMaxX, shadowY * lineMaxY, lineMaxX, lineMaxY), New Rectangle(tx, ty, lineMaxX, lineMaxY), color_r(tempBase3), color_g(tempBase3), color_b(tempBase3), color_a(tempBase3), Nothing)   ' shadowline
                        End If

                    End If
                Next
            End If


        End If
    End Sub

End Class
