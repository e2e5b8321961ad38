' Draws a horizontal row of small status icons for one hex and also supplies a key handler that
' does nothing. DrawHexOverlayIcons reads map 0 of game.Data in a fixed sequence: supply location,
' industry or entrenchment, airfield, rivers, railroad and road, traffic congestion, bridges,
' broken bridges and deep snow. Each group that applies copies one 36-pixel cell from the HEXICONS
' sheet with DrawMod.DrawSimplePart2, registers a tooltip rectangle through AddMouse, and moves
' iconX right by one slot. Because iconX is passed ByRef, the caller learns where the row ended,
' and the order of the groups fixes the left-to-right order of the icons.
Partial Public Class RightSideBar
    Inherits WindowClass
    ''' <summary>
    ''' Builds a new WindowReturnClass and returns it without reading nr or fromTimer, so a key
    ''' press never changes this window.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Return ret
    End Function
    ''' <summary>
    ''' Draws a hex's status icons left to right. Each drawn icon advances iconX by add, and the
    ''' caller gets the advanced x back. locnr, loctype and hidden are returned as set by the last
    ''' location slot read (Location). hidden is true when the hex regime is not the regime whose
    ''' turn it is.
    ''' </summary>
    Private Sub DrawHexOverlayIcons(ByVal g As Graphics, ByVal game As GameClass, ByRef iconX As Integer, ByVal ty As Integer, ByVal scaleHeight As Integer, ByVal hexX As Integer, ByVal hexY As Integer, ByVal zoom As Integer, ByRef locnr As Integer, ByRef loctype As Integer, ByRef hidden As Boolean)
        ' At zoom 1 an icon is drawn 36 pixels square with 38-pixel spacing, which leaves a
        ' 2-pixel gap between icons; at any other zoom both sizes are halved to 18 and 19.
        Dim val As Integer = CType(IIf(zoom = 1, 36, 18), Integer)
        Dim add As Integer = CType(IIf(zoom = 1, 38, 19), Integer)
        ' Every icon is drawn this many pixels left of iconX, but the tooltip rectangles use the
        ' same shifted x, so they still line up with the icons.
        Dim adjUFImg As Integer = CType(IIf(zoom = 1, 4, 2), Integer)
        ' Bottom-aligns the row: icons end 7 pixels above ty + scaleHeight. For example, with ty
        ' 100, scaleHeight 80 and zoom 1, ty2 is 100 + 80 - 7 - 36 = 137.
        Dim ty2 As Integer = ty + scaleHeight - 7 - val
        Dim rail As Integer = 0
        Dim bridge As Integer = 0
        Dim canContinue As Boolean
        Dim i As Integer
        Dim tmpList As SimpleList
        Dim brokenbridge As Integer
        Dim trafficcount As Integer
        Dim locCongestion As Integer
        Dim railcount As Integer
        Dim roadcount As Integer
        Dim sealedroad As Integer
        Dim dirtroad As Integer
        Dim riverfrozen As Integer
        Dim river As Integer
        Dim sideHasRoad() As Boolean
        Dim tmpRec As Rectangle
        Dim tmpRec2 As Rectangle
        Dim bmp As Bitmap
        Dim iconNr As Integer
        Dim str1 As String
        Dim str2 As String
        Dim traffic As Integer
        Dim iconInt As Integer
        Dim supplyBaseMode As Integer
        ' These offsets place the traffic bitmap inside the congestion icon: a 32x24 overlay at
        ' +2,+6 at zoom 1, or a 16x12 overlay at +1,+3 otherwise.
        Dim extraXR As Integer = CType(IIf(zoom = 1, 2, 1), Integer)
        Dim extraYR As Integer = CType(IIf(zoom = 1, 6, 3), Integer)
        Dim extraXRS As Integer = CType(IIf(zoom = 1, 32, 16), Integer)
        Dim extraYRS As Integer = CType(IIf(zoom = 1, 24, 12), Integer)
        ' These set the inset and circle size of the broken-bridge marks, and extraOL is the pen
        ' width passed to drawLine and DrawCircle.
        Dim extraX As Integer = CType(IIf(zoom = 1, 6, 3), Integer)
        Dim extraY As Integer = CType(IIf(zoom = 1, 24, 12), Integer)
        Dim extraOL As Integer = CType(IIf(zoom = 1, 2, 1), Integer)
        str1 = ""
        str2 = ""
        ' Location2 is the first of three location slots read; a value of -1 means the slot is
        ' empty, and the LocObj lookup is skipped.
        locnr = game.Data.MapObj(0).HexObj(hexX, hexY).Location2
        loctype = -1
        If locnr > -1 Then
            loctype = game.Data.LocObj(locnr).Type
        End If
        canContinue = True
        ' The regime test gives the same result for every slot because it only reads the hex owner
        ' and game.Data.Turn, so hidden ends the same in all three blocks.
        hidden = True
        If game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn Then
            canContinue = True
            hidden = False
        Else
            canContinue = False
            hidden = True
        End If
        If loctype > -1 Then
            iconInt = game.Data.LocTypeObj(loctype).SmallGraphic
            supplyBaseMode = game.Data.LocObj(locnr).supplyBaseMode
            ' A base in mode 1 whose supply and fuel are both at their type maximums is treated as
            ' mode 0, and a hex that is hidden always gets mode 0.
            If supplyBaseMode = 1 AndAlso game.Data.LocObj(locnr).supply >= game.Data.LocTypeObj(loctype).maxSupply AndAlso game.Data.LocObj(locnr).fuel >= game.Data.LocTypeObj(loctype).maxFuel Then
                supplyBaseMode = 0
            End If
            If hidden = True Then
                supplyBaseMode = 0
            End If
            ' A supply source takes precedence over a supply base, so at most one of these two
            ' icons is drawn. Cell x is 36 * iconNr, for example 180 for the source icon 5.
            If game.Data.LocTypeObj(loctype).isSupplySource = True Then
                iconNr = 5
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec, str2, "There is an entry hex for a supply source in this hex.", -1, -1)

                iconX += add
            ElseIf game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                iconNr = 4
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "There is a supply base in this hex.", -1, -1)

                iconX += add
            End If
        End If
        ' In Location3 the type name is matched by lowercase substring in the order industry,
        ' fortification, fieldworks, and the first match wins, so at most one icon comes from this
        ' slot.
        locnr = game.Data.MapObj(0).HexObj(hexX, hexY).Location3
        loctype = -1
        If locnr > -1 Then
            loctype = game.Data.LocObj(locnr).Type
        End If
        canContinue = True
        hidden = True
        If game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn Then
            canContinue = True
            hidden = False
        Else
            canContinue = False
            hidden = True
        End If
        If loctype > -1 Then
            If InStr(game.Data.LocTypeObj(loctype).Name.ToLower, "industry") > 0 Then 'industry
                iconNr = 2
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "Industry present in hex. It increases entrenchment.", -1, -1)

                iconX += add
            ElseIf InStr(game.Data.LocTypeObj(loctype).Name.ToLower, "fortification") > 0 Then 'entrenchment
                iconNr = 1
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "Fortification is present in hex. It increases entrenchment.", -1, -1)

                iconX += add
            ElseIf InStr(game.Data.LocTypeObj(loctype).Name.ToLower, "fieldworks") > 0 Then 'entrenchment
                iconNr = 0
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "Fieldworks are present in hex. It increases entrenchment. Can eventually become fortification.", -1, -1)

                iconX += add
            End If
        End If
        ' In the Location slot, airfield is tested before fortification. A fortification here
        ' draws its own icon even if Location3 already drew one.
        locnr = game.Data.MapObj(0).HexObj(hexX, hexY).Location
        loctype = -1
        If locnr > -1 Then
            loctype = game.Data.LocObj(locnr).Type
        End If
        canContinue = True
        hidden = True
        If game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn Then
            canContinue = True
            hidden = False
        Else
            canContinue = False
            hidden = True
        End If
        If loctype > -1 Then
            If InStr(game.Data.LocTypeObj(loctype).Name.ToLower, "airfield") > 0 Then
                iconNr = 3
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "Airfield present in hex. It makes the air supply card, if played on it, much stronger.", -1, -1)

                iconX += add
            ElseIf InStr(game.Data.LocTypeObj(loctype).Name.ToLower, "fortification") > 0 Then 'entrenchment
                iconNr = 1
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec2 = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec, tmpRec2)
                str2 = game.Data.LocTypeObj(loctype).Name
                AddMouse(tmpRec2, str2, "Fortification is present in hex. It increases entrenchment.", -1, -1)

                iconX += add
            End If
        End If
        ' The river pass visits the six sides in index order 0 to 5 (North, North-East,
        ' South-East, South, South-West, North-West) and counts frozen and unfrozen rivers
        ' separately.
        tmpList = New SimpleList
        riverfrozen = 0
        river = 0
        i = 0
        Do While i <= 5
            If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(i) > -1 Then
                tmpList.AddWeight(game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(i), 1, 0, 0, 0, 0, 0, True, False, False)
                ' A river counts as frozen when its type name contains "frozen" in any case.
                If InStr(game.Data.RiverTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(i)).Name.ToLower, "frozen") > 0 Then
                    riverfrozen += 1
                Else
                    river += 1
                End If
            End If
            i += 1
        Loop
        tmpList.ReverseSortHighSpeed(False)
        ' The icon is drawn only when at least one side added a river type to tmpList.
        If tmpList.Counter > -1 Then
            iconNr = 6
            str2 = "River"
            ' A tie goes to the frozen icon; for example, one frozen and one open river show
            ' "Frozen river".
            If riverfrozen >= river Then
                iconNr = 7
                str2 = "Frozen river"
            End If
            bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
            tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
            tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
            DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
            ' The tooltip lists every river side with its compass label and river type name, one
            ' per line.
            str1 = "Hex has the following rivers:" & vbNewLine
            i = 0
            Do While i <= 5
                If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(i) > -1 Then
                    If i = 0 Then str1 &= "North: "
                    If i = 1 Then str1 &= "North-East: "
                    If i = 2 Then str1 &= "South-East: "
                    If i = 3 Then str1 &= "South: "
                    If i = 4 Then str1 &= "South-West: "
                    If i = 5 Then str1 &= "North-West: "
                    str1 &= game.Data.RiverTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(i)).Name
                    str1 &= vbNewLine

                End If
                i += 1
            Loop
            AddMouse(tmpRec, str2, str1, -1, -1)

            iconX += add
        End If
        ' The road tally gives each rail side a weight of 4, so a railroad outweighs up to three
        ' road sides in the icon choice below. sideHasRoad is reset here and filled per side.
        tmpList = New SimpleList
        rail = 0
        sealedroad = 0
        dirtroad = 0
        locCongestion = 0
        ReDim sideHasRoad(7)
        i = 0
        Do While i <= 5
            If game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i) > -1 Then
                tmpList.AddWeight(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i), 1, 0, 0, 0, 0, 0, True, False, False)
                ' A rail type whose name also contains minor, major or dirt adds to the road
                ' counts as well as to rail.
                If InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "rail") > 0 Then
                    rail += 4
                    If InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "minor") > 0 Then
                        sealedroad += 1
                        sideHasRoad(i) = True
                    End If
                    If InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "major") > 0 Then
                        sealedroad += 1
                        sideHasRoad(i) = True
                    End If
                    If InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "dirt") > 0 Then
                        dirtroad += 1
                        sideHasRoad(i) = True
                    End If
                Else
                    ' A side that is not rail always counts as a road: minor or major counts as
                    ' sealed, and any other name counts as dirt.
                    If InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "minor") > 0 Then
                        sealedroad += 1
                        sideHasRoad(i) = True
                    ElseIf InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "major") > 0 Then
                        sealedroad += 1
                        sideHasRoad(i) = True
                    Else
                        dirtroad += 1
                        sideHasRoad(i) = True
                    End If
                End If
            End If
            i += 1
        Loop
        tmpList.ReverseSortHighSpeed(False)
        ' Pass 1 can only draw the railroad icon, and pass 2 can only draw a road icon, so a hex
        ' may show both, railroad first. Example: one rail side and two dirt sides give rail 4,
        ' which is at least dirtroad 2, so pass 1 draws Railroad; pass 2 then picks Dirt road
        ' because sealedroad is 0.
        For iconInt = 1 To 2
            If tmpList.Counter > -1 Then
                iconNr = 0
                If dirtroad > 0 Then
                    iconNr = 8
                    str2 = "Dirt road"
                End If
                ' Ties go to sealed. When both road counts are 0 no road icon is picked.
                If sealedroad > 0 AndAlso sealedroad >= dirtroad Then
                    iconNr = 9
                    str2 = "Sealed road"
                End If
                ' Rail can win only in pass 1, and only if it is at least as large as both road
                ' counts, so a hex with no rail side never reaches the railroad icon here.
                If iconInt = 1 And rail >= dirtroad And rail >= sealedroad Then
                    iconNr = 10
                    str2 = "Railroad"
                End If
                ' And binds tighter than Or in VB, so this reads (pass 1 and railroad) or (pass 2
                ' and any road icon).
                If iconInt = 1 And iconNr = 10 Or iconInt = 2 And iconNr > 0 Then
                    bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                    tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
                    tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
                    DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
                    If iconInt = 1 Then str1 = "Hex has the following railroads:" & vbNewLine
                    If iconInt = 2 Then str1 = "Hex has the following roads:" & vbNewLine
                    For i = 0 To 5
                        ' Pass 1 lists only sides whose road type name contains "rail", while pass
                        ' 2 lists every road side, rail included.
                        If game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i) > -1 AndAlso (InStr(game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name.ToLower, "rail") > 0 And iconInt = 1 Or iconInt = 2) Then
                            If i = 0 Then str1 &= "North: "
                            If i = 1 Then str1 &= "North-East: "
                            If i = 2 Then str1 &= "South-East: "
                            If i = 3 Then str1 &= "South: "
                            If i = 4 Then str1 &= "South-West: "
                            If i = 5 Then str1 &= "North-West: "
                            str1 &= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)).Name
                            str1 &= vbNewLine
                            ' supplyBaseMode is reused here to hold the road type index of side i.
                            supplyBaseMode = game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i)
                            If game.Data.RoadTypeObj(supplyBaseMode).trafficPoints > 0 Then
                                ' The traffic load comes from LISpoints, or from LISpull when the
                                ' supply layer is shown, and it is compared against the road type
                                ' capacity.
                                trafficcount = game.Data.MapObj(0).HexObj(hexX, hexY).LISpoints(i)
                                If game.EditObj.LayerSupplyOn = True Then
                                    trafficcount = game.Data.MapObj(0).HexObj(hexX, hexY).LISpull(i)
                                End If
                                If trafficcount >= game.Data.RoadTypeObj(supplyBaseMode).trafficPoints Then
                                    ' Congestion is the load as a rounded-up percent of capacity,
                                    ' and it is recorded only when it reaches 100. For example,
                                    ' load 75 on capacity 30 gives ceil(250) = 250. locCongestion
                                    ' keeps the highest value over all sides and both passes.
                                    iconNr = CInt(Math.Ceiling(CDbl(100 * trafficcount) / CDbl(game.Data.RoadTypeObj(supplyBaseMode).trafficPoints)))
                                    If iconNr > locCongestion Then
                                        locCongestion = iconNr
                                    End If
                                End If
                            End If
                        End If
                    Next
                    AddMouse(tmpRec, str2, str1, -1, -1)

                    iconX += add
                End If
            End If
        Next
        ' Bands run from 100 to 199, 200 to 299, 300 to 399, and 400 or more, and each band
        ' chooses a TRAFFIC bitmap and the matching tooltip text.
        If locCongestion > 0 Then
            iconNr = locCongestion
            traffic = 0
            If iconNr >= 400 Then
                traffic = game.TRAFFIC4
                str1 = "Road overrule gets used 100% less."
            ElseIf iconNr >= 300 Then
                traffic = game.TRAFFIC3
                str1 = "Road overrule gets used 75% less."
            ElseIf iconNr >= 200 Then
                traffic = game.TRAFFIC2
                str1 = "Road overrule gets used 50% less."
            Else
                traffic = game.TRAFFIC1
                str1 = "Road overrule gets used 25% less."
            End If
            ' A band with no bitmap (value 0) draws nothing and does not advance iconX.
            If traffic > 0 Then
                iconNr = 14
                bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
                tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
                tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)

                ' The band bitmap is scaled from its 32x24 source and drawn over the congestion
                ' icon using the inset offsets set at the top.
                bmp = BitmapStore.GetBitmap(traffic, 1)
                tmpRec2 = New Rectangle(0, 0, 32, 24)
                tmpRec = New Rectangle(iconX - adjUFImg + extraXR, ty2 + extraYR, extraXRS, extraYRS)
                DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
                str2 = "Traffic Congestion"
                ' The tooltip rectangle is rebuilt here because tmpRec now holds the smaller
                ' overlay rectangle.
                AddMouse(New Rectangle(iconX - adjUFImg, ty2, val, val), str2, str1, -1, -1)
                iconX += add
            End If
        End If
        ' Bridge tally: BridgeType 1 counts toward railcount and is shown as a weak bridge, and
        ' any other type counts as a normal bridge.
        tmpList = New SimpleList
        bridge = 0
        railcount = 0
        roadcount = 0
        i = 0
        Do While i <= 5
            If game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(i) = True Then
                tmpList.AddWeight(game.Data.MapObj(0).HexObj(hexX, hexY).BridgeType(i), 1, 0, 0, 0, 0, 0, True, False, False)
                If game.Data.MapObj(0).HexObj(hexX, hexY).BridgeType(i) = 1 Then
                    railcount += 1
                Else
                    bridge += 1
                End If
            Else
                ' For each side without a bridge, roadcount goes up by one whenever
                ' HasHexBrokenBridge reports true for this hex. The call takes no side argument,
                ' so its answer is the same for all six sides.
                If game.HandyFunctionsObj.HasHexBrokenBridge(hexX, hexY, 0) = True Then
                    roadcount += 1
                End If
            End If
            i += 1
        Loop
        tmpList.ReverseSortHighSpeed(False)
        If tmpList.Counter > -1 Then
            iconNr = 12
            str2 = "Weak bridge"
            ' A tie goes to the normal bridge icon; for example, one weak and one normal bridge
            ' show "Normal bridge".
            If bridge >= railcount Then
                iconNr = 11
                str2 = "Normal bridge"
            End If
            bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
            tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
            tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
            DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
            str1 = "Hex has the following bridges:" & vbNewLine
            For i = 0 To 5
                If game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(i) = True Then
                    If i = 0 Then str1 &= "North: "
                    If i = 1 Then str1 &= "North-East: "
                    If i = 2 Then str1 &= "South-East: "
                    If i = 3 Then str1 &= "South: "
                    If i = 4 Then str1 &= "South-West: "
                    If i = 5 Then str1 &= "North-West: "
                    If game.Data.MapObj(0).HexObj(hexX, hexY).BridgeType(i) = 1 Then
                        str1 &= "Weak bridge"
                    Else
                        str1 &= "Normal bridge"
                    End If
                    str1 &= vbNewLine
                End If
            Next
            AddMouse(tmpRec, str2, str1, -1, -1)

            iconX += add
        End If
        ' The broken-bridge marker reuses the normal bridge cell 11 and then draws a diagonal line
        ' and a circle over it to set it apart.
        If roadcount > 0 Then
            iconNr = 11
            str2 = "Broken bridge"
            bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
            tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
            tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
            DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
            ' The line runs from the top-left to the bottom-right of the icon, each end inset by
            ' extraX.
            DrawMod.drawLine(g, iconX - adjUFImg + extraX, ty2 + extraX, iconX - adjUFImg + val - extraX, ty2 + val - extraX, 255, 128, 0, 255, extraOL)
            DrawMod.DrawCircle(g, iconX - adjUFImg + extraX, ty2 + extraX, extraY, extraY, 255, 128, 0, 255, extraOL)
            str1 = "Hex has at least one broken bridge. Use engineer or card to repair."
            AddMouse(New Rectangle(iconX - adjUFImg, ty2, val, val), str2, str1, -1, -1)

            iconX += add
        End If
        ' brokenbridge is reused to hold the index of the Snow library variable, which is then
        ' read from this hex.
        brokenbridge = game.Data.FindLibVar("Snow", "VR Weather Library")
        iconInt = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(brokenbridge)
        ' A snow value of 400 or more draws the deep-snow icon; any lower value draws nothing.
        If iconInt >= 400 Then 'deep snow
            iconNr = 13
            str2 = "Deep snow"
            bmp = BitmapStore.GetBitmap(game.HEXICONS, 1)
            tmpRec2 = New Rectangle(36 * iconNr, 0, 36, 36)
            tmpRec = New Rectangle(iconX - adjUFImg, ty2, val, val)
            DrawMod.DrawSimplePart2(g, bmp, tmpRec2, tmpRec)
            str1 = "Over 40cm of snow in hex. Deep snow rules apply."
            AddMouse(New Rectangle(iconX - adjUFImg, ty2, val, val), str2, str1, -1, -1)

            iconX += add
        End If
    End Sub
End Class
