' Draws the figurines that make up a unit type's picture onto the caller's Graphics, one
' FigurinesList entry at a time, and returns a SimpleList recording where each drawn figurine
' landed. An entry either uses the type's sideways sprite (id 500101) or names a row in a
' string-list sheet table. That row is swapped for a cache row that matches its hex number, its
' art number and a snow level rolled from the winter parameters. Layout comes from each entry's
' anchor, scale percent and mirror flag, and an optional global mirror reflects everything around
' x = 210. DrawDynamicGfx_Fast multiplies all geometry by sizeMod, while DrawDynamicGfx works at
' native size and can keep only a chosen group of figurines.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Scaled variant: every position and size is first laid out at native size, then multiplied by
    ''' sizeMod, and the mirror axis moves to 210 * sizeMod. The result holds one entry per figurine
    ''' actually drawn. An empty FigurinesList (Counter -1) runs the loop zero times and returns an
    ''' empty list.
    ''' </summary>
    Public Function DrawDynamicGfx_Fast(ByVal sizeMod As Single, ByRef g As System.Drawing.Graphics, ByRef bmp As System.Drawing.Bitmap, ByVal tx As Integer, ByVal ty As Integer, ByVal unr As Integer, ByVal sfnr As Integer, Optional ByVal typ As Integer = -1, Optional ByVal artCode As Integer = -1, Optional ByVal hexSnow As Integer = -1, Optional ByVal winterPrep As Integer = -1, Optional ByVal winterClothing As Integer = -1, Optional ByVal snowCamoFoot As Integer = -1, Optional ByVal snowCamoVehicle As Integer = -1, Optional ByVal highLightFigurineNr As Integer = -1, Optional ByVal overruleMirror As Boolean = False, Optional ByVal overruleRandom As Integer = -1, Optional ByVal bounding As Boolean = False) As SimpleList
        Dim id As Integer
        Dim gfxNr As Integer
        Dim sheetFigurineId As Integer
        Dim spriteNr As Integer
        Dim figX As Integer
        Dim figY As Integer
        Dim figScale As Integer
        Dim rx1 As Integer
        Dim ry1 As Integer
        Dim rx2 As Integer
        Dim ry2 As Integer
        Dim bx1 As Integer
        Dim by1 As Integer
        Dim sizeX As Integer
        Dim sizeY As Integer
        Dim artNr As Integer
        Dim hexNr As Integer
        Dim snowNr As Integer
        Dim boundX As Integer
        Dim boundY As Integer
        Dim boundW As Integer
        Dim boundH As Integer
        Dim mirror As Integer
        Dim matrix As Drawing2D.Matrix

        DrawDynamicGfx_Fast = New SimpleList

        ' Builds the cache on the first call so the dynamicGfxCache lookup inside the loop has
        ' data; once the set flag is true, later calls skip this.
        If Me.game.Data.dynamicGfxCacheSet = False Then Me.game.Data.CheckDynamicGfxCache()

        Dim i As Integer
        Dim rn As Integer
        Dim rnd As Random
        ' The rule variable selects which string list serves as the figurine sheet table; the
        ' sheet ids used below are row numbers in it.
        rn = DrawMod.TGame.Data.RuleVar(728)
        ' Seeding from the type and winter values makes the snow rolls repeatable, so the same
        ' arguments always give the same picture. An overruleRandom of zero or more replaces this
        ' seed.
        rnd = New Random(typ + winterPrep + snowCamoFoot + winterClothing)
        If overruleRandom > -1 Then
            rnd = New Random(overruleRandom)
        End If
        ' These modes stay set on the caller's Graphics after the function returns.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' The loop runs up to and including Counter, which is the last index. Each entry supplies
        ' the id, anchor x (Data1), bottom y (Data2), scale percent (Data3) and mirror flag
        ' (Data4).
        For i = 0 To Game.Data.SFTypeObj(typ).FigurinesList.Counter
            id = Game.Data.SFTypeObj(typ).FigurinesList.Id(i)
            figX = Game.Data.SFTypeObj(typ).FigurinesList.Data1(i)
            figY = Game.Data.SFTypeObj(typ).FigurinesList.Data2(i)
            figScale = Game.Data.SFTypeObj(typ).FigurinesList.Data3(i)
            mirror = Game.Data.SFTypeObj(typ).FigurinesList.Data4(i)

            ' Id 500101 means the type's sideways sprite instead of a sheet row. It is drawn only
            ' if a sideways sprite exists and its file name does not contain "trans"; otherwise
            ' the entry is skipped and adds nothing to the list.
            If id = 500101 Then
                If Game.Data.SFTypeObj(typ).SidewaysSpriteID > -1 And InStr(Game.Data.SFTypeObj(typ).SidewaysFileName.ToLower, "trans") < 1 Then
                    rx2 = BitmapStore.GetWidth(Game.Data.SFTypeObj(typ).SidewaysSpriteID, 0)
                    ry2 = BitmapStore.Getheight(Game.Data.SFTypeObj(typ).SidewaysSpriteID, 0)
                    ' The floating quotient is rounded on Integer assignment. Example: a 60 by 80
                    ' sprite at figScale 75 gives 45 by 60. Then tx = figX + Floor(15 / 2) = figX
                    ' + 7 centres it within the full width, and ty = figY - 60 keeps its bottom on
                    ' figY.
                    sizeX = rx2 * figScale / 100
                    sizeY = ry2 * figScale / 100
                    tx = figX + Floor((rx2 - sizeX) / 2)
                    ty = figY - sizeY
                    spriteNr = Game.Data.SFTypeObj(typ).SidewaysSpriteID
                    ' Scaling comes after the layout, so each value is rounded on its own. At
                    ' sizeMod 0.5, a tx of 107 becomes 54, because 53.5 rounds to the even
                    ' integer.
                    tx = tx * sizeMod
                    ty = ty * sizeMod
                    sizeX = sizeX * sizeMod
                    sizeY = sizeY * sizeMod
                    ' Reflects the figurine around x = 210 * sizeMod: the new left edge is twice
                    ' the axis minus the old right edge, and both branches compute exactly that.
                    ' Example at sizeMod 1: tx 100 and sizeX 50 give a right edge of 150 and a new
                    ' tx of 270, so the span 100..150 becomes 270..320.
                    If overruleMirror Then
                        ry1 = tx + sizeX
                        If ry1 > CInt(210 * sizeMod) Then
                            ry1 = CInt(210 * sizeMod) - (ry1 - CInt(210 * sizeMod))
                        Else
                            ry1 = CInt(210 * sizeMod) + (CInt(210 * sizeMod) - ry1)
                        End If
                        tx = ry1
                    End If

                    ' The flip below mirrors the sprite within this same rectangle, so the
                    ' recorded values match the area that is drawn.
                    DrawDynamicGfx_Fast.Add(i, 1, tx, ty, sizeX, sizeY, 0, False, False)
                    ' Flips only when exactly one of the entry's mirror flag and overruleMirror is
                    ' set, so a global mirror also turns already mirrored figurines back.
                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        matrix = New Drawing2D.Matrix
                        matrix.Scale(-1, 1)
                        ' Translate is prepended to the scale, so a point maps to x' = 2 * tx +
                        ' sizeX - x. Thus x = tx lands on tx + sizeX and the reverse, which flips
                        ' the sprite inside its own destination rectangle.
                        matrix.Translate(-(2 * tx + sizeX), 0)
                        g.Transform = matrix
                        matrix.Dispose()
                    End If
                    ' The highlighted figurine is drawn once normally, then a second time over the
                    ' same rectangle through DrawSimplePart2ColouredNew.
                    If highLightFigurineNr = i Then
                        ' Here the source rectangle is fixed at 420 by 240, independent of the
                        ' sprite's measured width and height.
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY))
                        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY), 2, 2, 2, 0.5)
                    Else
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY))
                    End If
                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        ' ResetTransform returns to identity so the next figurine is not flipped;
                        ' this also clears any transform the caller had set on g.
                        g.ResetTransform()
                    End If
                End If
            Else
                gfxNr = id
                ' Maps the entry id to a sheet-table row. That row's art, hex and snow columns are
                ' the starting point for choosing a variant.
                sheetFigurineId = Game.Data.dynamicGfxId(gfxNr)

                artNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 6))
                hexNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 7))
                snowNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 8))
                '1 no snow 2 light snow 3 medium snow 4 deep snow
                snowNr = 1
                ' A non-negative artCode forces that art number for every sheet figurine.
                If artCode > -1 And Not artNr = artCode Then artNr = artCode
                ' VB's And evaluates both sides, so all three rnd.Next calls happen for every
                ' figurine whatever the winter values. Later tests overwrite earlier ones, leaving
                ' the highest level that passed. Next(0, 75) yields 0 to 74, so a winterPrep of 50
                ' passes 50 times in 75. Next(40, 75) needs winterPrep above 40. Next(75, 100)
                ' needs at least 76 and always passes at 100. Levels 3 and 4 also need
                ' snowCamoFoot above 4.
                If winterClothing > 4 And winterPrep > rnd.Next(0, 75) Then snowNr = 2
                If winterClothing > 4 And snowCamoFoot > 4 And winterPrep > rnd.Next(40, 75) Then snowNr = 3
                If winterClothing > 4 And snowCamoFoot > 4 And winterPrep > rnd.Next(75, 100) Then snowNr = 4
                ' Looks up the row for this hex, art and snow combination. A negative result means
                ' no such row exists, and the entry's own row is used instead.
                sheetFigurineId = Game.Data.dynamicGfxCache(hexNr, artNr, snowNr)
                If sheetFigurineId < 0 Then
                    gfxNr = id
                    sheetFigurineId = Game.Data.dynamicGfxId(gfxNr)
                End If
                ' Reloads every column from the chosen row. Columns 2 and 3 are the source x and y
                ' on the sheet, and 4 and 5 are its width and height. Column 1 minus one indexes
                ' EventPicNr to find the bitmap to read from.
                rx1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 0))
                ry1 = CInt(Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 1))) - 1
                bx1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 2))
                by1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 3))
                rx2 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 4))
                ry2 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 5))
                artNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 6))
                hexNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 7))
                snowNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 8))
                spriteNr = Game.Data.EventPicNr(ry1)
                ' The bounds box is the sprite at 100 percent with its bottom-left corner on the
                ' anchor, scaled by sizeMod. It is only drawn for the highlighted figurine when
                ' bounding is on.
                boundW = rx2 * sizeMod
                boundH = ry2 * sizeMod
                boundX = figX * sizeMod
                boundY = (figY - ry2) * sizeMod
                sizeX = rx2 * figScale / 100
                sizeY = ry2 * figScale / 100
                tx = figX + Floor((rx2 - sizeX) / 2)
                ty = figY - sizeY

                tx = tx * sizeMod
                ty = ty * sizeMod
                sizeX = sizeX * sizeMod
                sizeY = sizeY * sizeMod

                ' Applies the same reflection around 210 * sizeMod as the sideways branch. Here
                ' the axis terms are not rounded first, so the Integer assignment rounds the whole
                ' expression.
                If overruleMirror Then
                    ry1 = tx + sizeX
                    If ry1 > CInt(210 * sizeMod) Then
                        ry1 = (210 * sizeMod) - (ry1 - (210 * sizeMod))
                    Else
                        ry1 = (210 * sizeMod) + ((210 * sizeMod) - ry1)
                    End If
                    tx = ry1
                End If

                If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                    matrix = New Drawing2D.Matrix
                    matrix.Scale(-1, 1)
                    matrix.Translate(-(2 * tx + sizeX), 0)
                    g.Transform = matrix
                    matrix.Dispose()
                End If

                DrawDynamicGfx_Fast.Add(i, 1, tx, ty, sizeX, sizeY, 0, False, False)

                If highLightFigurineNr = i Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY))
                    DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY), 2, 2, 2, 0.5)
                Else
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY))
                End If

                If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                    g.ResetTransform()
                End If

                ' Debug overlay: outlines the destination rectangle and writes the entry index
                ' centred at its top. The highlighted figurine gets different rectangle arguments,
                ' a different label colour and the bounds box. Sideways-sprite entries never get
                ' this overlay.
                If bounding = True Then
                    If highLightFigurineNr = i Then
                        DrawMod.DrawRectangle(g, tx, ty, sizeX, sizeY, 255, 0, 255, 64, 2)
                        DrawMod.DrawTextColouredMarcCenter(g, "#" & i.ToString, Game.MarcFont5, tx + CInt(sizeX / 2), ty, Color.FromArgb(255, 200, 0, 200), False)
                        DrawMod.DrawRectangle(g, boundX, boundY, boundW, boundH, 255, 0, 255, 64, 1)
                    Else
                        DrawMod.DrawRectangle(g, tx, ty, sizeX, sizeY, 255, 0, 255, 32, 1)
                        DrawMod.DrawTextColouredMarcCenter(g, "#" & i.ToString, Game.MarcFont5, tx + CInt(sizeX / 2), ty, Color.FromArgb(255, 125, 0, 125), False)
                    End If
                End If
            End If
        Next i

    End Function
    ''' <summary>
    ''' Native-size variant with the same lookup and snow rules; it mirrors around x = 210 and draws
    ''' bounds unscaled. With staffOnly set, only sheet figurines whose starting row passes the hex
    ''' and art test below are drawn. In that mode the sideways-sprite branch is bypassed, so id
    ''' 500101 is also looked up as a sheet id.
    ''' </summary>
    Public Function DrawDynamicGfx(ByRef g As System.Drawing.Graphics, ByRef bmp As System.Drawing.Bitmap, ByVal tx As Integer, ByVal ty As Integer, ByVal unr As Integer, ByVal sfnr As Integer, Optional ByVal typ As Integer = -1, Optional ByVal artCode As Integer = -1, Optional ByVal hexSnow As Integer = -1, Optional ByVal winterPrep As Integer = -1, Optional ByVal winterClothing As Integer = -1, Optional ByVal snowCamoFoot As Integer = -1, Optional ByVal snowCamoVehicle As Integer = -1, Optional ByVal highLightFigurineNr As Integer = -1, Optional ByVal overruleMirror As Boolean = False, Optional ByVal overruleRandom As Integer = -1, Optional ByVal bounding As Boolean = False, Optional ByVal staffOnly As Boolean = False) As SimpleList
        Dim id As Integer
        Dim gfxNr As Integer
        Dim sheetFigurineId As Integer
        Dim spriteNr As Integer
        Dim figX As Integer
        Dim figY As Integer
        Dim figScale As Integer
        Dim rx1 As Integer
        Dim ry1 As Integer
        Dim rx2 As Integer
        Dim ry2 As Integer
        Dim bx1 As Integer
        Dim by1 As Integer
        Dim sizeX As Integer
        Dim sizeY As Integer
        Dim artNr As Integer
        Dim hexNr As Integer
        Dim snowNr As Integer
        Dim boundX As Integer
        Dim boundY As Integer
        Dim boundW As Integer
        Dim boundH As Integer
        Dim mirror As Integer
        Dim matrix As Drawing2D.Matrix

        DrawDynamicGfx = New SimpleList

        If Me.game.Data.dynamicGfxCacheSet = False Then Me.game.Data.CheckDynamicGfxCache()

        Dim i As Integer
        Dim rn As Integer
        Dim rnd As Random
        ' cont stays True unless the staffOnly filter rejects the figurine. A rejected figurine is
        ' not drawn, is not added to the result and makes no random draws, which shifts the rolls
        ' seen by later figurines.
        Dim cont As Boolean
        rn = DrawMod.TGame.Data.RuleVar(728)
        rnd = New Random(typ + winterPrep + snowCamoFoot + winterClothing)
        If overruleRandom > -1 Then
            rnd = New Random(overruleRandom)
        End If
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        For i = 0 To Game.Data.SFTypeObj(typ).FigurinesList.Counter
            id = Game.Data.SFTypeObj(typ).FigurinesList.Id(i)
            figX = Game.Data.SFTypeObj(typ).FigurinesList.Data1(i)
            figY = Game.Data.SFTypeObj(typ).FigurinesList.Data2(i)
            figScale = Game.Data.SFTypeObj(typ).FigurinesList.Data3(i)
            mirror = Game.Data.SFTypeObj(typ).FigurinesList.Data4(i)

            ' The sideways sprite is handled here only when staffOnly is off.
            If id = 500101 And staffOnly = False Then
                If Game.Data.SFTypeObj(typ).SidewaysSpriteID > -1 And InStr(Game.Data.SFTypeObj(typ).SidewaysFileName.ToLower, "trans") < 1 Then
                    rx2 = BitmapStore.GetWidth(Game.Data.SFTypeObj(typ).SidewaysSpriteID, 0)
                    ry2 = BitmapStore.Getheight(Game.Data.SFTypeObj(typ).SidewaysSpriteID, 0)
                    sizeX = rx2 * figScale / 100
                    sizeY = ry2 * figScale / 100
                    tx = figX + Floor((rx2 - sizeX) / 2)
                    ty = figY - sizeY
                    spriteNr = Game.Data.SFTypeObj(typ).SidewaysSpriteID

                    ' Reflects around the unscaled axis x = 210, with no sizeMod involved.
                    If overruleMirror Then
                        ry1 = tx + sizeX
                        If ry1 > 210 Then
                            ry1 = 210 - (ry1 - 210)
                        Else
                            ry1 = 210 + (210 - ry1)
                        End If
                        tx = ry1
                    End If

                    DrawDynamicGfx.Add(i, 1, tx, ty, sizeX, sizeY, 0, False, False)
                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        matrix = New Drawing2D.Matrix
                        matrix.Scale(-1, 1)
                        matrix.Translate(-(2 * tx + sizeX), 0)
                        g.Transform = matrix
                        matrix.Dispose()
                    End If
                    If highLightFigurineNr = i Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY))
                        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY), 2, 2, 2, 0.5)
                    Else
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(0, 0, 420, 240), New Rectangle(tx, ty, sizeX, sizeY))
                    End If
                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        g.ResetTransform()
                    End If
                End If
            Else
                gfxNr = id
                sheetFigurineId = Game.Data.dynamicGfxId(gfxNr)

                artNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 6))
                hexNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 7))
                snowNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 8))
                '1 no snow 2 light snow 3 medium snow 4 deep snow
                snowNr = 1
                cont = True
                ' The filter checks the entry's own row, before artCode or the cache lookup can
                ' change hex and art. Entries that pass jump over cont = False: hex 20 or 21
                ' always pass, and hex 3 or 5 pass only with art 20 or more.
                If staffOnly = True Then
                    'wizard1 wizard2 alchemist1 alchemist2
                    If hexNr = 21 Or hexNr = 20 Then GoTo LastWizardAndAlch
                    If (hexNr = 3 Or hexNr = 5) And artNr >= 20 Then GoTo LastWizardAndAlch
                    cont = False
                End If
LastWizardAndAlch:

                If cont = True Then
                    If artCode > -1 And Not artNr = artCode Then artNr = artCode
                    If winterClothing > 4 And winterPrep > rnd.Next(0, 75) Then snowNr = 2
                    If winterClothing > 4 And snowCamoFoot > 4 And winterPrep > rnd.Next(40, 75) Then snowNr = 3
                    If winterClothing > 4 And snowCamoFoot > 4 And winterPrep > rnd.Next(75, 100) Then snowNr = 4
                    sheetFigurineId = Game.Data.dynamicGfxCache(hexNr, artNr, snowNr)
                    If sheetFigurineId < 0 Then
                        gfxNr = id
                        sheetFigurineId = Game.Data.dynamicGfxId(gfxNr)
                    End If
                    rx1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 0))
                    ry1 = CInt(Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 1))) - 1
                    bx1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 2))
                    by1 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 3))
                    rx2 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 4))
                    ry2 = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 5))
                    artNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 6))
                    hexNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 7))
                    snowNr = Val(Game.Data.StringListObj(rn).Data(sheetFigurineId, 8))
                    spriteNr = Game.Data.EventPicNr(ry1)
                    ' Unlike the scaled variant, the bounds box stays in native pixels.
                    boundW = rx2
                    boundH = ry2
                    boundX = figX
                    boundY = figY - boundH
                    sizeX = rx2 * figScale / 100
                    sizeY = ry2 * figScale / 100
                    tx = figX + Floor((rx2 - sizeX) / 2)
                    ty = figY - sizeY

                    ' Example of the reflection: tx 300 and sizeX 40 give a right edge of 340 and
                    ' a new tx of 210 - 130 = 80.
                    If overruleMirror Then
                        ry1 = tx + sizeX
                        If ry1 > 210 Then
                            ry1 = 210 - (ry1 - 210)
                        Else
                            ry1 = 210 + (210 - ry1)
                        End If
                        tx = ry1
                    End If

                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        matrix = New Drawing2D.Matrix
                        matrix.Scale(-1, 1)
                        matrix.Translate(-(2 * tx + sizeX), 0)
                        g.Transform = matrix
                        matrix.Dispose()
                    End If
                    ' The values recorded here do not depend on the transform set just above.
                    DrawDynamicGfx.Add(i, 1, tx, ty, sizeX, sizeY, 0, False, False)

                    If highLightFigurineNr = i Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY))
                        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY), 2, 2, 2, 0.5)
                    Else
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(spriteNr, 0), New Rectangle(bx1, by1, rx2, ry2), New Rectangle(tx, ty, sizeX, sizeY))
                    End If

                    If (mirror = 1 And overruleMirror = False) Or (mirror = 0 And overruleMirror = True) Then
                        g.ResetTransform()
                    End If

                    ' Same overlay as the scaled variant, in native coordinates.
                    If bounding = True Then
                        If highLightFigurineNr = i Then
                            DrawMod.DrawRectangle(g, tx, ty, sizeX, sizeY, 255, 0, 255, 64, 2)
                            DrawMod.DrawTextColouredMarcCenter(g, "#" & i.ToString, Game.MarcFont5, tx + CInt(sizeX / 2), ty, Color.FromArgb(255, 200, 0, 200), False)
                            DrawMod.DrawRectangle(g, boundX, boundY, boundW, boundH, 255, 0, 255, 64, 1)
                        Else
                            DrawMod.DrawRectangle(g, tx, ty, sizeX, sizeY, 255, 0, 255, 32, 1)
                            DrawMod.DrawTextColouredMarcCenter(g, "#" & i.ToString, Game.MarcFont5, tx + CInt(sizeX / 2), ty, Color.FromArgb(255, 125, 0, 125), False)
                        End If
                    End If
                End If
            End If
        Next i

    End Function

End Class
