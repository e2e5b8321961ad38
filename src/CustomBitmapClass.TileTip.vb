' Builds the small bitmaps the interface shows for units and tile tips, mostly by layering stored
' sprites onto a graphics object and returning the finished bitmap. DrawHistoryForce and
' DrawBigCounter start from a regime's cached counter art, which each regime builds on first use.
' MessFrontPic_minus1001 composes a 420x240 scene from the landscape layers of the high command
' unit's hex, with a figure in the middle. TileTipDC5 sizes and clears a reusable bitmap, then
' hands it to one of the TileTipDC5 helpers by graphic type. TileTipDC5dynamicImage keeps the last
' loaded file in a one-entry cache shared between calls.
Partial Public Class CustomBitmapClass

    'START: Dynamic Area ///////////////////////////////////////////////////
    'Make sure any sub/function is completly inside here, so that
    'I dont loose them with 3rd party code pasting.

    Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer, Optional ByVal overruleHis As Integer = -1) As Bitmap


        Dim i, j, sfgfx As Integer
        Dim ForceStr As Integer
        Dim ForceStrSize As SizeF
        Dim outlineBlue, outlineRed As Integer
        Dim fillRed, fillGreen As Single
        Dim HighCommand As Boolean
        Dim fillBlue As Single

        'dc4
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            ' When rule variable 492 is positive and Product is at least 6, the whole drawing goes
            ' to DrawUnit_DC4 with unit number -1 and the given regime, force, type and history
            ' override, so none of the counter code below runs.
            If game.EditObj.Zoom = 1 Then Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            If game.EditObj.Zoom = 0 Then Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
        End If


        Dim SFCountArr(0) As Integer
        ' The array always gets at least 101 entries (indexes 0 to 100), growing to SFTypeCounter
        ' when that is larger.
        If game.Data.SFTypeCounter < 101 Then
            ReDim SFCountArr(100)
        Else
            ReDim SFCountArr(game.Data.SFTypeCounter)
        End If

        ' Draws onto the tmpbmp2 field and returns that same object, not a new bitmap, so a caller
        ' holding an earlier result sees it drawn over by the next call.
        g2 = Graphics.FromImage(tmpbmp2)
        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), 0, 0)
        Else
            ' Regime counter art is built lazily the first time a regime is drawn and reused
            ' afterwards.
            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) = True Then
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If
            If HighCommand = False Then
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If
        ' A force of -9999 skips both the type symbol and the number, leaving only the counter
        ' background.
        If force <> -9999 Then
            If sftype > -1 Then 'Vehicle specific symbol or regime vehicle symbol if no sftype
                sfgfx = game.Data.SFTypeObj(sftype).SymbolSpriteID
                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                        ' Every extra entry is checked and the loop does not stop early, so if
                        ' several extra codes match the regime's ExtraGraphicUse, the last match
                        ' sets the sprite.
                        For i = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                            If game.Data.SFTypeObj(sftype).ExtraCode(i) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                                sfgfx = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(i)
                            End If
                        Next i
                    End If
                End If
                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).Mirror = True Then
                        Dim NewMatrix As New System.Drawing.Drawing2D.Matrix()
                        NewMatrix.Scale(-1, 1)
                        ' Scale is applied after the translation, so a point maps to 38 - x: x=0
                        ' lands at 38 and x=38 at 0, mirroring the symbol within the 38-pixel
                        ' counter width.
                        NewMatrix.Translate(-38, 0)
                        g2.Transform = NewMatrix
                    End If
                    ' Tint values are fractions of 256 passed as -1 + fraction, so an overruled
                    ' symbol sends 0 for each channel, while Red2 = 128 sends -0.5.
                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        fillRed = 1
                        fillGreen = 1
                        fillBlue = 1
                    Else
                        fillRed = game.Data.RegimeObj(regnr).Red2 / 256
                        fillGreen = game.Data.RegimeObj(regnr).Green2 / 256
                        fillBlue = game.Data.RegimeObj(regnr).Blue2 / 256
                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sfgfx, 0), -3, 0, -1 + fillRed, -1 + fillGreen, -1 + fillBlue, 1)
                    ' The mirror transform is cleared right after the symbol, so the force number
                    ' below is never flipped.
                    g2.ResetTransform()
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sfgfx, 0), -3, 0)
                End If
            End If
            ' The number is drawn in the regime's Red2/Green2/Blue2 colour. The outline is white
            ' only when all three channels are below 128 and black otherwise: (100, 50, 200) gets
            ' black because blue is 200.
            If force > -1 Then
                fillRed = game.Data.RegimeObj(regnr).Red2
                fillGreen = game.Data.RegimeObj(regnr).Green2
                fillBlue = game.Data.RegimeObj(regnr).Blue2
                outlineRed = 0
                outlineBlue = 0
                i = 0
                If fillRed < 128 And fillGreen < 128 And fillBlue < 128 Then
                    outlineRed = 255
                    outlineBlue = 255
                    i = 255
                End If
                ' Clamping keeps the text at four digits at most: 12345 is shown as 9999.
                If force > 9999 Then force = 9999
                ForceStr = force
                Dim forceFont As New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                ForceStrSize = g2.MeasureString(Trim(Str(ForceStr)), forceFont)

                ' Centres the text on x = 18. A measured width of 20 pixels gives j = 18 - 10 = 8.
                j = CInt(18 - ForceStrSize.Width / 2)
                ' Four copies shifted one pixel left, right, up and down form the outline, and the
                ' fifth, drawn last at the centre position, is the fill.
                DrawMod.DrawTextColoured(g2, Trim(Str(ForceStr)), forceFont, j - 1, 23, Color.FromArgb(255, outlineRed, i, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(ForceStr)), forceFont, j + 1, 23, Color.FromArgb(255, outlineRed, i, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(ForceStr)), forceFont, j, 22, Color.FromArgb(255, outlineRed, i, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(ForceStr)), forceFont, j, 24, Color.FromArgb(255, outlineRed, i, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(ForceStr)), forceFont, j, 23, Color.FromArgb(255, CInt(fillRed), CInt(fillGreen), CInt(fillBlue)))
                forceFont.Dispose()
            End If
        Else
            If regnr > -1 Then
                fillRed = game.Data.RegimeObj(regnr).Red2
                fillGreen = game.Data.RegimeObj(regnr).Green2
                fillBlue = game.Data.RegimeObj(regnr).Blue2
                outlineRed = 0
                outlineBlue = 0
                i = 0
                If fillRed < 128 And fillGreen < 128 And fillBlue < 128 Then
                    outlineRed = 255
                    outlineBlue = 255
                    i = 255
                End If
            Else
                fillRed = 255
                fillGreen = 255
                fillBlue = 255
            End If
        End If
        g2.Dispose()
        Return tmpbmp2
    End Function

    Public Function DrawBigCounter(ByVal regnr As Integer) As Bitmap
        Dim SFCountArr(0) As Integer

        ' A fresh 80x80 transparent bitmap is made on each call, so the caller owns and must
        ' dispose the result.
        Dim TargetBmp As New Bitmap(80, 80, Imaging.PixelFormat.Format32bppPArgb)
        g2 = Graphics.FromImage(TargetBmp)
        g2.Clear(Color.Transparent)

        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), 0, 0)
        Else
            If IsNothing(game.Data.RegimeObj(regnr).TempCounterBig) = True Then
                game.Data.RegimeObj(regnr).DoTempCounterBig()
            End If
            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterBig, 0, 0)
        End If

        g2.Dispose()
        Return TargetBmp

    End Function

    Function MessFrontPic_minus1001() As Bitmap
        Dim OutBmp As New Bitmap(420, 240, Imaging.PixelFormat.Format32bppPArgb)
        OutBmp.SetResolution(DPIx, DPIy)
        Dim figBmp As Bitmap = Nothing
        Dim figG As Graphics = Nothing
        Dim g As Graphics = Graphics.FromImage(OutBmp)
        g.Clear(Color.FromArgb(255, 255, 40, 20))

        ' If there is no high command unit for the current turn, landscape type 0 supplies the
        ' layers and no figure is drawn.
        Dim turnUnitnr As Integer = game.HandyFunctionsObj.GetHighCommand_dc5(game.Data.Turn)
        Dim lt As Integer = 0
        If turnUnitnr > -1 Then lt = game.Data.MapObj(0).HexObj(game.Data.UnitObj(turnUnitnr).X, game.Data.UnitObj(turnUnitnr).Y).LandscapeType
        Dim dx As Integer = 0
        Dim dy As Integer = 0
        Dim sizex As Integer = 420
        Dim sizey As Integer = 240
        Dim cellsizey As Integer = 240

        Dim ymove As Integer = 0
        Dim ymove2 As Integer = 0
        Dim idx As Integer = 0
        Dim nx As Integer
        Dim ny As Integer

        idx = game.Data.LandscapeTypeObj(lt).NewGfxSkyEventPic
        nx = game.Data.LandscapeTypeObj(lt).NewGfxSkyX
        ny = game.Data.LandscapeTypeObj(lt).NewGfxSkyY
        ' Each layer picks a 420x240 cell from an event picture sheet by column nx and row ny. For
        ' example, nx=2, ny=1 reads the source rectangle at (840, 240). A negative picture index
        ' skips that layer.
        If idx > -1 Then
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(idx), 0), New Rectangle((nx) * 420, (ny) * 240 + ymove, 420, cellsizey), New Rectangle(dx, dy + ymove2, sizex, sizey))
        End If

        ' Layer order sets what covers what: sky, background and weather background go below the
        ' unit figure, and the foreground layers drawn after it go on top.
        idx = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundEventPic
        nx = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundX
        ny = game.Data.LandscapeTypeObj(lt).NewGfxBackgroundY
        If idx > -1 Then
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(idx), 0), New Rectangle((nx) * 420, (ny) * 240 + ymove, 420, cellsizey), New Rectangle(dx, dy + ymove2, sizex, sizey))
        End If

        idx = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundEventPic
        nx = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundX
        ny = game.Data.LandscapeTypeObj(lt).NewGfxWeatherBackgroundY
        If idx > -1 Then
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(idx), 0), New Rectangle((nx) * 420, (ny) * 240 + ymove, 420, cellsizey), New Rectangle(dx, dy + ymove2, sizex, sizey))
        End If

        Dim gameobj_unit As Integer = turnUnitnr
        If gameobj_unit > -1 Then
            Dim hashistory As Boolean = False
            Dim sf As Integer = -1
            ' Picks the first subformation whose type has staff points. If none has any, sf ends
            ' as the last entry in the list; it stays -1 only when the loop never runs.
            For i As Integer = 0 To game.Data.UnitObj(gameobj_unit).SFCount
                sf = game.Data.UnitObj(gameobj_unit).SFList(i)
                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts > 0 Then Exit For
            Next
            If sf > -1 Then
                Dim sftype As Integer = game.Data.SFObj(sf).Type
                Dim artid As Integer = game.Data.SFTypeObj(sftype).SidewaysSpriteID
                Dim people As Integer = game.Data.SFObj(sf).People
                ' The figurine path needs a figurines list with at least one entry, a historical
                ' unit and rule variable 728 above zero. Otherwise the type's sideways sprite is
                ' drawn instead.
                If IsNothing(game.Data.SFTypeObj(sftype).FigurinesList) = False And _
                    game.Data.UnitObj(gameobj_unit).Historical > -1 AndAlso _
                    (game.Data.RuleVar(728) > 0 And _
                    game.Data.SFTypeObj(sftype).FigurinesList.Counter > -1) Then
                    'create the local bitmap for specialunit drawing
                    If IsNothing(figBmp) Then
                        figBmp = New Bitmap(420, 240, Imaging.PixelFormat.Format32bppPArgb)
                        figBmp.SetResolution(DPIx, DPIy)
                        figG = Graphics.FromImage(figBmp)
                    End If
                    figG.Clear(Color.FromArgb(0, 128, 128, 128))
                    Dim mirror As Boolean = False
                    If game.Data.RegimeObj(game.Data.UnitObj(gameobj_unit).Regime).Mirror = True Then mirror = True
                    Dim artcode As Integer = game.Data.PeopleObj(people).artCode
                    Dim specx, specy As Integer
                    ' Historical variables 4502 and 4505 are passed as the position arguments and
                    ' 4503 and 4504 as the size arguments of DrawDynamicGfx, in that order.
                    specx = game.Data.HistoricalUnitObj(game.Data.UnitObj(gameobj_unit).Historical).GiveHisVarValue(4502)
                    specy = game.Data.HistoricalUnitObj(game.Data.UnitObj(gameobj_unit).Historical).GiveHisVarValue(4505)
                    Dim specSX, specSY As Integer
                    specSX = game.Data.HistoricalUnitObj(game.Data.UnitObj(gameobj_unit).Historical).GiveHisVarValue(4503)
                    specSY = game.Data.HistoricalUnitObj(game.Data.UnitObj(gameobj_unit).Historical).GiveHisVarValue(4504)
                    game.CustomBitmapObj.DrawDynamicGfx(figG, figBmp, 0, 0, -1, -1, sftype, artcode, 0, specx, specy, specSX, specSY, -1, mirror, -1, False, True)
                    ' The figure and the sideways sprite are both drawn 15 pixels lower than the
                    ' landscape layers.
                    DrawMod.DrawScaled(g, figBmp, dx, dy + ymove2 + 15, sizex, sizey, False)
                    hashistory = True
                End If
                If hashistory = False Then
                    If game.Data.RegimeObj(game.Data.UnitObj(gameobj_unit).Regime).Mirror = True Then
                        Dim NewMatrix As New System.Drawing.Drawing2D.Matrix()
                        NewMatrix.Scale(-1, 1)
                        ' Translating by -(2*dx + sizex) = -420 before scaling maps x to 420 - x,
                        ' flipping the sprite across the full picture width.
                        NewMatrix.Translate(-(dx * 2 + sizex), 0)
                        g.Transform = NewMatrix

                        DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(artid, 0), 420, 240, sftype, people, dx, dy + ymove2 + 15, sizex, sizey, gameobj_unit)

                        g.ResetTransform()
                    Else

                        DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(artid, 0), 420, 240, sftype, people, dx, dy + ymove2 + 15, sizex, sizey, gameobj_unit)

                    End If
                End If
            End If
        End If

        idx = game.Data.LandscapeTypeObj(lt).NewGfxForegroundEventPic
        nx = game.Data.LandscapeTypeObj(lt).NewGfxForegroundX
        ny = game.Data.LandscapeTypeObj(lt).NewGfxForegroundY
        If idx > -1 Then
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(idx), 0), New Rectangle((nx) * 420, (ny) * 240 + ymove, 420, cellsizey), New Rectangle(dx, dy + ymove2, sizex, sizey))
        End If

        idx = game.Data.LandscapeTypeObj(lt).NewGfxWeatherForegroundEventPic
        nx = game.Data.LandscapeTypeObj(lt).NewGfxWeatherForegroundX
        ny = game.Data.LandscapeTypeObj(lt).NewGfxWeatherForegroundY
        If idx > -1 Then
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(idx), 0), New Rectangle((nx) * 420, (ny) * 240 + ymove, 420, cellsizey), New Rectangle(dx, dy + ymove2, sizex, sizey))
        End If

        g.Dispose()
        ' The temporary figure bitmap and its graphics are released here; only OutBmp goes back to
        ' the caller.
        If IsNothing(figBmp) = False Then figBmp.Dispose()
        If IsNothing(figG) = False Then figG.Dispose()

        Return OutBmp
    End Function

    Public Function TileTipDC5(ByRef bmp As Bitmap, ByVal gfxType As Integer, ByVal data1 As String, ByVal data2 As String, ByVal data3 As Integer) As Bitmap
        Dim resx As Integer
        Dim resy As Integer
        ' Sizes by type: 1 is 400x32, 2 is 80x80, 3 is 320x80 (four 80-pixel unit cells side by
        ' side) and 4 is 400x300.
        If gfxType = 1 Then
            'help productiontype
            resx = 400
            resy = 32
        End If
        If gfxType = 2 Then
            'history unit
            resx = 80
            resy = 80
        End If
        If gfxType = 3 Then
            'history unit with subpart unit_gfxno
            resx = 80 * 4
            resy = 80
        End If
        If gfxType = 4 Then
            resx = 400
            resy = 300
        End If
        ' Because bmp is passed ByRef, the caller's bitmap is reused when its size already
        ' matches. Otherwise the old one is disposed and the caller's variable is replaced with a
        ' new bitmap.
        If IsNothing(bmp) Then
            bmp = New Bitmap(resx, resy, Imaging.PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DPIx, DPIy)
        ElseIf bmp.Width <> resx Or bmp.Height <> resy Then
            bmp.Dispose()
            bmp = Nothing
            bmp = New Bitmap(resx, resy, Imaging.PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DPIx, DPIy)
        End If
        Dim g As Graphics = Graphics.FromImage(bmp)
        ' Every tip starts from the same opaque dark background, which is all that remains if the
        ' chosen helper draws nothing.
        g.Clear(Color.FromArgb(255, 40, 40, 20))
        If gfxType = 1 Then TileTipDC5DrawVP(g)
        ' The data strings are parsed with Val, which reads leading digits: "12abc" gives 12, and
        ' text with no leading number gives 0.
        If gfxType = 2 Then TileTipDC5DrawUnit(g, CInt(Val(data1)), CInt(Val(data2)))
        If gfxType = 3 Then TileTipDC5DrawUnit(g, CInt(Val(data1)), -1)
        If gfxType = 4 Then TileTipDC5dynamicImage(g, data1, 400)
        g.Dispose()
        Return bmp
    End Function

    Sub TileTipDC5dynamicImage(ByRef g As Graphics, ByVal filename As String, ByVal width As Integer)
        Dim appdata As String = game.AppPath & "graphics/"
        Dim fullfilename As String = appdata & filename
        Dim nimg As Bitmap
        Dim loaded As Boolean = False
        Dim src As Bitmap
        ' The cache holds one image only. Asking for the same file name again skips disk access,
        ' while any other name reloads and replaces the cached image.
        If IsNothing(dcTileTipDynamicImgCache) = False Then
            If dcTileTipDynamicImgFileName = filename Then loaded = True
        End If
        If loaded = False Then
            ' A missing file or a failed load returns without drawing, so the tip shows only its
            ' cleared background.
            If IO.File.Exists(fullfilename) = False Then Exit Sub
            Dim fstream As IO.FileStream = Nothing
            Try
                fstream = New IO.FileStream(fullfilename, IO.FileMode.Open, IO.FileAccess.Read)
                src = CType(Image.FromStream(fstream), Bitmap)
            Catch ex As Exception
                If IsNothing(fstream) = False Then fstream.Dispose()
                Exit Sub
            End Try
            ' Copying into a new premultiplied 32-bit bitmap lets the cached image be kept after
            ' the source bitmap and its file stream are disposed.
            nimg = New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
            Dim g2 As Graphics = Graphics.FromImage(nimg)
            If IsNothing(src) Then
                DrawMod.Clear(g2, 128, 108, 88, 255)
            Else
                g2.DrawImage(src, New Rectangle(0, 0, src.Width, src.Height))
            End If
            dcTileTipDynamicImgCache = nimg
            dcTileTipDynamicImgFileName = filename
            g2.Dispose()
            g2 = Nothing
            If IsNothing(src) = False Then src.Dispose()
            fstream.Dispose()
            nimg = Nothing
        End If

        Dim nx, ny As Integer
        nx = width
        ' Height follows the aspect ratio of the cached image: an 800x600 image at width 400 gives
        ' ny = 600 * 0.5 = 300, filling the 400x300 tip. A width below 1 keeps the image's own
        ' width.
        If nx < 1 Then nx = dcTileTipDynamicImgCache.Width
        ny = CInt(dcTileTipDynamicImgCache.Height * (nx / dcTileTipDynamicImgCache.Width))
        DrawMod.DrawScaled(g, dcTileTipDynamicImgCache, 0, 0, nx, ny, True)

    End Sub

    Sub TileTipDC5DrawUnit(ByRef g As Graphics, ByVal hisId As Integer, ByVal subpartNr As Integer)
        ' The ID from the tip data is first turned into a historical unit index, which is then
        ' used to look up the units that belong to it.
        Dim hisnr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
        Dim unitnr As Integer
        Dim x, y As Integer
        x = 0
        y = 0
        ' With subpart -1, the parts with indexes 0 to 9 are tried in turn. Each one found is
        ' drawn 80 pixels to the right of the previous one, so gaps in the numbering leave no
        ' empty cells.
        If subpartNr = -1 Then
            Dim i As Integer
            For i = 0 To 9
                unitnr = game.HandyFunctionsObj.GetUnitByHistorical(hisnr, i)
                If unitnr > -1 Then
                    game.CustomBitmapObj.DrawUnit_DC4(unitnr, 1, False, g, x, y, False, False, -1, -1, -1, -1, True)
                    x += 80
                End If
            Next
        Else
            ' A single subpart is always drawn at the left edge. If no unit has that part, nothing
            ' is drawn.
            unitnr = game.HandyFunctionsObj.GetUnitByHistorical(hisnr, subpartNr)
            If unitnr > -1 Then
                game.CustomBitmapObj.DrawUnit_DC4(unitnr, 1, False, g, x, y, False, False, -1, -1, -1, -1, True)
            End If
        End If


    End Sub


    'END: Dynamic Area ///////////////////////////////////////////////////

End Class
