' Draws two panels of unit icons on the combat tab: the target hex's units that the current turn's
' side can see, and the units in the temporary attacking list. Each section first counts its
' units, then draws them in a second pass, eight icons per row spaced 48 pixels apart with a
' second row below. Each icon gets a mouse region whose return value is 0 for the selected unit
' and 10000 plus the unit number otherwise, so a click can identify which unit to show.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' The target section reads the hex at EditObj.TargetX/TargetY on the selected map, and the
    ''' attacking section reads EditObj.TempUnitList.
    ''' </summary>
    Public Sub CombatTab1280(ByVal g As System.Drawing.Graphics)
        Dim i2 As Integer
        Dim tsize As New SizeF
        Dim a As Integer
        Dim unitcounter As Integer
        Dim row As Integer
        Dim col As Integer
        Dim sx As Integer
        Dim sy As Integer
        Dim showf As Boolean
        Dim showcount As Integer
        Dim un As Integer
        Dim uc As Integer
        Dim ls As Integer
        Dim ss As Integer
        Dim count2 As Integer
        Dim xcoord As Integer
        Dim PicNr As Integer

        'Base Menu
        xcoord = 790

        col = 0
        DrawMod.DrawTextColouredMarc(g, "TARGET", game.MarcFont4, xcoord - 90, 35, Color.White, False)
        DrawMod.DrawTextColouredMarc(g, "HEX", game.MarcFont4, xcoord - 80, 55, Color.White, False)
        DrawMod.DrawTextColouredMarc(g, "ATTACKING", game.MarcFont4, xcoord - 105, 140, Color.White, False)
        DrawMod.DrawTextColouredMarc(g, "UNITS", game.MarcFont4, xcoord - 85, 160, Color.White, False)

        ' Landscape and sprite numbers of the target hex; the icon branch below needs both to be
        ' above -1.
        ls = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        ss = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
        ' showcount ends as the number of visible units minus one, so it stays -1 when none are
        ' visible; UnitCounter is used as the last index of UnitList.
        showcount = -1
        unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
        For a = 0 To unitcounter
            uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(a)
            If game.HandyFunctionsObj.CanWeSeeUnit(uc, game.Data.Turn, -1, -1) > 0 Then showcount += 1
        Next

        ' The background panel is drawn in both branches, but target icons are drawn only when the
        ' hex has a landscape, a sprite and at least one visible unit.
        If ls > -1 And ss > -1 And showcount > -1 Then
            PicNr = game.Data.LandscapeTypeObj(ls).BasicPicID(ss)

            DrawMod.DrawLeather(g, xcoord + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, xcoord + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xcoord + 20, 5, 400, 100, -1, -1)

            count2 = showcount
            ' showcount is reset so the second pass can reuse it as the slot index of each visible
            ' unit.
            showcount = -1
            unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            For a = 0 To unitcounter
                uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(a)
                If game.HandyFunctionsObj.CanWeSeeUnit(uc, game.Data.Turn, -1, -1) > 0 Then
                    showcount += 1
                    ' Slots 0 to 7 go on the top row, and later slots wrap to y 55; for example,
                    ' slot 9 lands at x 790+30+1*48 = 868.
                    If showcount <= 7 Then
                        sx = xcoord + 30 + showcount * 48
                        sy = 10
                    Else
                        sx = xcoord + 30 + (showcount - 8) * 48
                        sy = 55
                    End If
                    showf = False
                    ' The selected unit is drawn highlighted and its region returns 0, so clicking
                    ' it changes nothing.
                    If game.EditObj.UnitSelected = uc Then showf = True
                    game.CustomBitmapObj.DrawUnit(uc, showf, g, sx, sy, True, -1, -1, -1, False, -1)
                    If game.EditObj.UnitSelected = uc Then
                        AddMouse(New Rectangle(sx, sy, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)
                    Else
                        ' A return value of 10000 plus the unit number lets the click handler
                        ' recover which unit was clicked.
                        AddMouse(New Rectangle(sx, sy, 37, 37), "TARGET UNIT", "Click for details.", 10000 + uc, -1)
                    End If

                End If
            Next


        Else
            If ls > -1 And ss > -1 Then PicNr = game.Data.LandscapeTypeObj(ls).BasicPicID(ss)

            DrawMod.DrawLeather(g, xcoord + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, xcoord + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xcoord + 20, 5, 400, 100, -1, -1)
        End If


        'Base Menu
        xcoord = 790

        col = 0
        ' Unlike the target hex, every entry in the attacking list is counted, with no visibility
        ' check.
        showcount = -1
        unitcounter = game.EditObj.TempUnitList.counter
        For a = 0 To unitcounter
            uc = game.EditObj.TempUnitList.unr(a)
            showcount += 1
        Next

        ' The attacking panel sits 105 pixels below the target panel and is drawn even when the
        ' list is empty.
        DrawMod.DrawLeather(g, xcoord + 20, 110, 410, 110)
        DrawMod.DrawBlockGradient2(g, xcoord + 20, 110, 399, 99, game.MarcCol1, game.MarcCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xcoord + 20, 110, 400, 100, -1, -1)

        If showcount > -1 Then
            count2 = showcount
            showcount = -1
            unitcounter = game.EditObj.TempUnitList.counter
            For a = 0 To unitcounter
                uc = game.EditObj.TempUnitList.unr(a)
                showcount += 1
                ' Same layout as the target row, shifted down: top row at y 115 and wrapped slots
                ' at y 160.
                If showcount <= 7 Then
                    sx = xcoord + 30 + showcount * 48
                    sy = 115
                Else
                    sx = xcoord + 30 + (showcount - 8) * 48
                    sy = 160
                End If
                showf = False
                If game.EditObj.UnitSelected = uc Then showf = True
                game.CustomBitmapObj.DrawUnit(uc, showf, g, sx, sy, True, -1, -1, -1, False, -1)
                If game.EditObj.UnitSelected = uc Then
                    AddMouse(New Rectangle(sx, sy, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)
                Else
                    AddMouse(New Rectangle(sx, sy, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + uc, -1)
                End If
            Next
        End If
    End Sub


End Class
