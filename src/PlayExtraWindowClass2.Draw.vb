' Rebuilds the strip's drawing and adds the unit detail panels that show event-generated text.
' dostuff removes each sub part whose id is held in the stand and sfid fields, then repaints the
' background, tiles the top bar and hands off to DrawViewPanel1280. SmallRightUds and
' UnitUDSBottomTab each run a rule-selected event with EditObj's area set to the selected hex.
' They then place a UDSPartClass built from EditObj.UDSbottomText as it stands after that event.
Imports System
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Math
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub dostuff()
        ' An id of 0 marks an empty slot; each removed part's id goes back to 0 so a later call
        ' does not remove it again.
        If stand1 > 0 Then
            RemoveSubPart(stand1)
            stand1 = 0
        End If
        If stand1b > 0 Then
            RemoveSubPart(stand1b)
            stand1b = 0
        End If
        If stand2 > 0 Then
            RemoveSubPart(stand2)
            stand2 = 0
        End If
        If stand3 > 0 Then
            RemoveSubPart(stand3)
            stand3 = 0
        End If
        If stand4 > 0 Then
            RemoveSubPart(stand4)
            stand4 = 0
        End If

        If sfid1 > 0 Then
            RemoveSubPart(sfid1)
            sfid1 = 0
        End If
        If sfid2 > 0 Then
            RemoveSubPart(sfid2)
            sfid2 = 0
        End If
        If sfid3 > 0 Then
            RemoveSubPart(sfid3)
            sfid3 = 0
        End If

        If sfid1b > 0 Then
            RemoveSubPart(sfid1b)
            sfid1b = 0
        End If
        If sfid2b > 0 Then
            RemoveSubPart(sfid2b)
            sfid2b = 0
        End If
        If sfid3b > 0 Then
            RemoveSubPart(sfid3b)
            sfid3b = 0
        End If

        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        ClearMouse()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim x As Integer = 0
        Dim y As Integer = 0
        ' The bar bitmap is drawn every 256 pixels from x 0 until x reaches the screen width; at
        ' 1920 that is 8 copies at 0 to 1792, the last one running past the edge and clipped.
        While x < game.ScreenWidth
            Dim bmp As Bitmap = BitmapStore.GetBitmap(game.DC4_SMALLBARHORIZ, 0)
            DrawMod.DrawSimple(g, bmp, x, y)
            x += 256
        End While
        DrawViewPanel1280(g)
        g.Dispose()
    End Sub

    Public Sub SmallRightUds(ByVal g As Graphics)
        ' tx starts as the left edge of a 1024-wide block centred in the strip and is moved to its
        ' right edge; at w 1920 tx is 448, then 1472, and the panel goes at x 1344.
        Dim tx As Integer = CInt((w - 1024) / 2)
        tx += 1024
        Dim ruleid As Integer = CInt(Val(game.Data.RuleVar(450)))
        Dim sx As Integer = game.EditObj.AreaX 'store stuff
        Dim sy As Integer = game.EditObj.AreaY
        ' The event check runs with AreaX and AreaY set to the selected hex, and the earlier
        ' values are put back right after it.
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(ruleid, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = sx
        game.EditObj.AreaY = sy

        ' The panel text is read only after the event check has run, and the new part's id is kept
        ' in smallTabId.
        smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, tx - 128, 7, True, False, False, False, False, False), tx - 128, 7, 154, 210, 1)
    End Sub

    Public Sub UnitUDSBottomTab(ByVal g As Graphics)
        Dim tx As Integer = CInt((w - 1024) / 2)
        Dim ruleid As Integer = CInt(Val(game.Data.RuleVar(410)))
        Dim sx As Integer = game.EditObj.AreaX 'store stuff
        Dim sy As Integer = game.EditObj.AreaY
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(ruleid, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = sx
        game.EditObj.AreaY = sy
        ' TroopTab draws first, then the 1280-wide panel is added at tx - 128, which is x 320 at w
        ' 1920.
        TroopTab(g, -26, 4)
        extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, tx - 128, 7, True, False, False, False, False, False), tx - 128, 7, 1280, 210, 1)

        Dim showAdditionalRight As Integer = -1
        ' The extra right panel needs both a positive RuleVar(450) and a screen at least 1920
        ' wide; at 1920 it sits at 448 + 16 + 1280 - 128 = 1616 and ends at 1770.
        If game.Data.RuleVar(450) > 0 And game.ScreenWidth >= 1920 Then
            showAdditionalRight = CInt(Val(game.Data.RuleVar(450)))
        End If
        If showAdditionalRight > 0 Then
            sx = game.EditObj.AreaX
            sy = game.EditObj.AreaY
            game.EditObj.AreaX = game.SelectX
            game.EditObj.AreaY = game.SelectY
            ' The area swap is repeated with the second rule so the small panel gets its own
            ' UDSbottomText, and its id replaces smallTabId.
            game.EventRelatedObj.DoCheckSpecificEvent(showAdditionalRight, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
            game.EditObj.AreaX = sx
            game.EditObj.AreaY = sy
            smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, tx + 16 + 1280 - 128, 7, True, False, False, False, False, False), tx + 16 + 1280 - 128, 7, 154, 210, 1)

        End If


    End Sub


End Class
