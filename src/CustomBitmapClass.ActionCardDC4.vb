' Renders an action card into a new premultiplied-ARGB bitmap and prepares pixel caches for
' terrain textures. The card routine picks one picture layer and overlays a frame chosen by colour
' scheme and size. It then expands bracketed placeholders in the card text against game data, and
' fits and centres the title, cost and body text; the caller gets the finished bitmap. The texture
' routine works only when RuleVar(998) is 1. It creates three scratch hex bitmaps once and fills
' BitmapStore byte caches per sprite id, where the simpleByteCacheSet flag for each id makes
' repeat calls skip caches already built.
Option Strict Off
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Size 1 builds a 190x266 card, size 2 a 105x147 card, and any other value a 33x46 bitmap.
    ''' Shaded applies only to size 2. regnr selects the regime whose picture preference is used,
    ''' and nr indexes ActionCardObj.
    ''' </summary>
    Public Function DrawActionCardDC4interface(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional Shaded As Boolean = False, Optional Percent As Integer = 0) As Bitmap
        'Draws action card of id nr, for regime regnr, onto a blank bmp called IM

        Dim IM As Bitmap
        If size = 1 Then
            IM = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            IM = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            IM = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If

        ' Matching DrawMod's DPI keeps point-sized fonts measured and drawn through G at the same
        ' pixel size as on other surfaces built the same way.
        IM.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim G As Graphics = Graphics.FromImage(IM)
        Dim s As String
        Dim CardColor As Color
        ' CardColor is later used for the title text in both sizes.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            CardColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            CardColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            CardColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            CardColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            CardColor = Color.White
        Else
            CardColor = Color.White
        End If
        ' A regnr of -1 is read as regime 0, so the RegimeObj lookups below always get an index of
        ' zero or more.
        If regnr = -1 Then
            regnr = 0
        End If
        Dim pictureDrawn As Boolean = False
        ' Picture priority during play (Round > 0): a regime without alternate pictures gets
        ' EventPicNr, and one with them gets AlternateEventPicNr if that is set. In every other
        ' case, including before round 1, it falls back to EventPicNr. Card ids go through
        ' game.Data.EventPicNr to reach a BitmapStore index.
        If (game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 AndAlso game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False) Then
            pictureDrawn = True
            If size = 1 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0)
            ElseIf size = 2 Then
                ' Size 2 scales the full-size picture down to the 105x147 card instead of cropping
                ' it.
                DrawMod.DrawScaled(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0, 105, 147, False)
            End If
        End If
        ' pictureDrawn keeps later branches from painting a second picture. Example: Round 0 with
        ' alternate pictures on fails both this test and the one above, so the EventPicNr branch
        ' draws.
        If (game.Data.Round > 0 AndAlso (pictureDrawn = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics = True)) Then
            pictureDrawn = True
            If size = 1 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 0, 0)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 0, 0, 105, 147, False)
            End If
        End If
        If (pictureDrawn = False And game.Data.ActionCardObj(nr).EventPicNr > -1) Then
            pictureDrawn = True
            If size = 1 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(G, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0, 105, 147, False)
            End If
        End If


        ' The frame is drawn after the picture so it sits on top. Scheme 0 or below uses set 1,
        ' schemes 1 to 5 use sets 2 to 6, and anything above 5 reuses set 5. The A bitmaps are for
        ' size 1 and the B bitmaps for size 2.
        If size = 1 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD1A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD2A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD3A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD4A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD6A, 0), 0, 0)
            Else
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            End If
        ElseIf size = 2 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD1B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD2B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD3B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD4B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD6B, 0), 0, 0)
            Else
                DrawMod.DrawSimple(G, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            End If
        End If

        Dim CardText As String = game.Data.ActionCardObj(nr).Text
        Dim ss As String
        Dim htext As String
        Dim GameTextStr As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim commapos As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        Dim tx As Integer


        'Replace gamevars
        i = 1
        ' Each pass replaces only the first tag of each kind, and the loop repeats while any pass
        ' changed the text, so three [gamevar] tags take three passes. Example:
        ' "[gamevar]4[/gamevar] pts" with GameSlot(4)=12 becomes "12 pts". If the first closing
        ' tag comes before the opening tag, k > j fails and that tag kind stays as written.
        While i = 1
            i = 0
            j = InStr(CardText, "[gamevar]")
            If j > 0 Then
                k = InStr(CardText, "[/gamevar]")
                If k > j And k > 0 Then
                    htext = Mid(CardText, j + Len("[gamevar]"), k - (j + Len("[gamevar]")))
                    temp = Val(htext)
                    ' Str gives non-negative numbers a leading space, which Trim removes. Val
                    ' returns 0 for non-numeric content, so a tag with no number reads slot 0.
                    GameTextStr = Trim(Str(game.Data.GameSlot(temp)))
                    ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/gamevar]"))
                    CardText = ss
                    i = 1
                End If
            End If

            j = InStr(CardText, "[tempvar]")
            If j > 0 Then
                k = InStr(CardText, "[/tempvar]")
                If k > j And k > 0 Then
                    htext = Mid(CardText, j + Len("[tempvar]"), k - (j + Len("[tempvar]")))
                    temp = Val(htext)
                    GameTextStr = Trim(Str(game.Data.TempVar(temp)))
                    ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/tempvar]"))
                    CardText = ss
                    i = 1
                End If
            End If

            ' The content must be "regime,slot". For example, "[regimevar]2,5[/regimevar]" reads
            ' RegimeObj(2).RegimeSlot(5). Without a comma the tag stays and does not count as a
            ' change.
            j = InStr(CardText, "[regimevar]")
            If j > 0 Then
                k = InStr(CardText, "[/regimevar]")
                If k > j And k > 0 Then
                    htext = Mid(CardText, j + Len("[regimevar]"), k - (j + Len("[regimevar]")))
                    commapos = InStr(htext, ",")
                    If commapos > 0 Then
                        GameTextStr = Left(htext, commapos - 1)
                        temp = Val(GameTextStr)
                        GameTextStr = Mid(htext, commapos + 1)
                        temp2 = Val(GameTextStr)
                        GameTextStr = Trim(Str(game.Data.RegimeObj(temp).RegimeSlot(temp2)))
                        ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/regimevar]"))
                        CardText = ss
                        i = 1
                    End If
                End If
            End If
        End While

        'Replace regimename, unitname and hexname
        '------------------
        i = 1
        ' This loop runs only after the numeric tags are fully expanded, so a name tag may hold a
        ' numeric tag. For example, "[unitname][gamevar]3[/gamevar][/unitname]" first becomes a
        ' unit index from GameSlot(3) and then that unit's name.
        While i = 1
            i = 0
            'regimename
            j = InStr(CardText, "[regimename]")
            If j > 0 Then
                k = InStr(CardText, "[/regimename]")
                If k > j And k > 0 Then
                    htext = Mid(CardText, j + Len("[regimename]"), k - (j + Len("[regimename]")))
                    temp = Val(htext)
                    ' Names go in verbatim. If a name holds one of these tags, a later pass
                    ' expands it.
                    GameTextStr = game.Data.RegimeObj(temp).Name
                    ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/regimename]"))
                    CardText = ss
                    i = 1
                End If
            End If

            'unitname
            j = InStr(CardText, "[unitname]")
            If j > 0 Then
                k = InStr(CardText, "[/unitname]")
                If k > j And k > 0 Then
                    htext = Mid(CardText, j + Len("[unitname]"), k - (j + Len("[unitname]")))
                    temp = Val(htext)
                    GameTextStr = game.Data.UnitObj(temp).Name
                    ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/unitname]"))
                    CardText = ss
                    i = 1
                End If
            End If

            'hexname
            j = InStr(CardText, "[hexname]")
            If j > 0 Then
                k = InStr(CardText, "[/hexname]")
                If k > j And k > 0 Then
                    ' The content must be "x,y", which is passed to GetHexName as the two
                    ' coordinates. A tag without a comma is left in the text.
                    htext = Mid(CardText, j + Len("[hexname]"), k - (j + Len("[hexname]")))
                    commapos = InStr(htext, ",")
                    If commapos > 0 Then
                        GameTextStr = Left(htext, commapos - 1)
                        temp = Val(GameTextStr)
                        GameTextStr = Mid(htext, commapos + 1)
                        temp2 = Val(GameTextStr)

                        GameTextStr = game.HandyFunctionsObj.GetHexName(temp, temp2, 0, False)
                        ss = Left(CardText, j - 1) & GameTextStr & Mid(CardText, k + Len("[/hexname]"))
                        CardText = ss
                        i = 1
                    End If
                End If
            End If
        End While

        'Title
        '-------------
        If size = 1 Then
            Dim tsize As SizeF = New SizeF()
            ' The title is upper-cased before measuring, so the width check sees the glyphs that
            ' are drawn.
            s = UCase(game.Data.ActionCardObj(nr).Title)

            tsize = G.MeasureString(s, game.BradatroFont16)
            tx = 0
            ' Each pass cuts a character and then measures, so the loop stops as soon as the text
            ' fits. tsize then holds that width, without the "...".
            While tsize.Width > 160
                s = Left(s, Len(s) - 1)
                tsize = G.MeasureString(s, game.BradatroFont16)
                tx = 1
            End While
            If tx = 1 Then s = s & "..."
            ' The title is centred on x=109. Example: a 100-pixel title gives tx = 40 + 69 - 50 =
            ' 59.
            tx = 40 + (69 - tsize.Width / 2)

            DrawMod.DrawTextColouredBradatro(G, s, game.BradatroFont16, tx, 5, CardColor, False)

            ' Cost text: -1 shows "N/A", and 0 shows "*" unless HisVarCostType is set, in which
            ' case HisVarCostQty is shown. Other values show the number, centred on x=21.
            s = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then s = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                s = "*"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    s = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            tsize = G.MeasureString(s, game.BradatroFont3)
            tx = 4 + (17 - tsize.Width / 2)
            DrawMod.DrawTextColouredBradatro(G, s, game.BradatroFont3, tx, 4, Color.White, False)


            ''GAME TEXT
            '------------
            s = CardText

            ' This first text area is used only to read HeightUsed. The second one is placed so
            ' the text is centred in the 56-pixel band from y=196. Example: HeightUsed 30 gives
            ' y=209, and 27 gives (56-27)/2 = 14.5, which CInt rounds to even as 14.
            Dim TAC As TextAreaClass = New TextAreaClass(game, 220, 8, game.BradatroFont8c, "", False, s, Color.Black, 0, 13, IM, -17, 196, True, True, 0, True)
            Dim HeightUsed As Integer
            HeightUsed = TAC.HeightUsed
            ' Each measuring text area is disposed before the next one is built, so only one is
            ' alive at a time.
            TAC.Dispose()
            TAC = Nothing
            TAC = New TextAreaClass(game, 220, 8, game.BradatroFont8c, "", False, s, Color.Black, 0, 13, IM, -17, 196 + CInt((56 - HeightUsed) / 2), True, True, 0, True)
            DrawMod.DrawSimple(G, TAC.Paint, -17, 196 + CInt((56 - HeightUsed) / 2))
            TAC.Dispose()
        ElseIf size = 2 Then
            ' Size 2 uses smaller bands. The title is centred on x=61 and the cost on x=13.
            Dim tsize As New SizeF()
            s = UCase(game.Data.ActionCardObj(nr).Title)
            tx = 0

            tsize = G.MeasureString(s, game.BradatroFont16)
            ' Truncation is judged with BradatroFont16, but the title is drawn and centred with
            ' BradatroFont5.
            While tsize.Width > 108
                s = Left(s, Len(s) - 1)
                tsize = G.MeasureString(s, game.BradatroFont16)
                tx = 1
            End While
            If tx = 1 Then s = s & "..."

            tsize = G.MeasureString(s, game.BradatroFont5)
            tx = 24 + (37 - tsize.Width / 2)
            ' The title is drawn twice: once in black one pixel right and down as a shadow, then
            ' sharp in CardColor on top.
            DrawMod.DrawTextColouredConsole(G, s, game.BradatroFont5, tx + 1, 5, Color.Black)
            DrawMod.DrawTextColouredConsoleSharp(G, s, game.BradatroFont5, tx, 4, CardColor)

            s = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then s = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                ' At this size a zero cost reads "FREE" instead of "*", with the same
                ' HisVarCostQty override.
                s = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    s = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            tsize = G.MeasureString(s, game.BradatroFont7)
            tx = 3 + (10 - tsize.Width / 2)
            DrawMod.DrawTextColouredBradatro(G, s, game.BradatroFont7, tx, 2, Color.White, False)


            ''GAME TEXT
            '------------
            s = CardText
            Dim maxlines As Integer = 9
            If s.Length < 50 Then
                maxlines = 11
            ElseIf s.Length < 80 Then
                maxlines = 10
            End If
            maxlines = 11

            ' This measuring pass at y=99 gives the HeightUsed that the shortening loop below
            ' checks.
            Dim TAC As TextAreaClass = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, s, Color.Black, 0, maxlines, IM, -22, 99, True, True, 0, True)
            Dim HeightUsed As Integer
            HeightUsed = TAC.HeightUsed

            ' The text is cut to about 80% of its length plus "..." until it fits 35 pixels or a
            ' cut no longer shortens it. For example, 100 characters become 80 + "..." = 83.
            While HeightUsed > 35
                ' This guard stops the loop when a cut plus "..." would not be shorter. Left
                ' rounds 0.8*length to an integer, so text under 18 characters is never cut.
                ' Example: 17 becomes Left(s,14) + 3 = 17, so the loop exits, while 18 becomes 14
                ' + 3 = 17 and is cut.
                If Left(s, 0.8 * (s.Length)).Length + 3 >= s.Length Then Exit While
                TAC.Dispose()
                TAC = Nothing

                ' A later cut can remove part of an earlier "...", so only one trailing ellipsis
                ' shows.
                s = Left(s, 0.8 * (s.Length)) & "..."
                TAC = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, s, Color.Black, 0, maxlines, IM, -22, 99, True, True, 0, True)
                HeightUsed = TAC.HeightUsed
            End While
            TAC.Dispose()
            TAC = Nothing

            ' Centres the final text in a 45-pixel band starting at y=99. HeightUsed here is above
            ' 35 only when the text could not be shortened further.
            TAC = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, s, Color.Black, 0, maxlines, IM, -22, 99 + CInt((45 - HeightUsed) / 2), True, True, 0, True)
            DrawMod.DrawSimple(G, TAC.Paint, -22, 99 + CInt((45 - HeightUsed) / 2))
            TAC.Dispose()

            ' Shading lays a black gradient over most of the card, from alpha 100 to alpha 200.
            If Shaded = True Then
                DrawMod.DrawBlockGradient2(G, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If

        ElseIf size = 3 Then
        End If


        ' Only the Graphics is released here. IM goes back to the caller, who must dispose it.
        If IsNothing(G) = False Then
            G.Dispose()
            G = Nothing
        End If

        Return (IM)
    End Function

    ''' <summary>
    ''' Builds the byte caches that terrain drawing reads, keyed by sprite id. It can be called
    ''' again, because each cache is built only while its simpleByteCacheSet flag is False.
    ''' </summary>
    Public Sub InitializeTextureRelatedStuff()
        Dim i As Integer
        Dim tempInt1 As Integer
        Dim LandSheetInt As Integer
        Dim basicSpriteNr As Integer
        Dim sheetSpriteNr As Integer

        If game.Data.RuleVar(998) = 1 Then
            Try
                ' Cursor changes are wrapped so that a missing or unusable form does not stop
                ' cache building.
                DrawMod.TGame.FormRef.Cursor = Cursors.WaitCursor
            Catch
            End Try

            ' Only tempHexSmall is checked, because all three scratch bitmaps (32x24, 64x48,
            ' 128x96) are always created together.
            If IsNothing(game.CustomBitmapObj.tempHexSmall) Then
                game.CustomBitmapObj.tempHexSmall = New Bitmap(32, 24, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexSmall.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

                game.CustomBitmapObj.tempHexMed = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexMed.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

                game.CustomBitmapObj.tempHexBig = New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexBig.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            End If
        End If


        If game.Data.RuleVar(998) = 1 Then
            ' The loop bound is inclusive, so LandscapeTypeCounter is the last valid index rather
            ' than a count.
            For i = 0 To game.Data.LandscapeTypeCounter
                If game.Data.LandscapeTypeObj(i).UsePreHexTexture Or game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture Then
                    tempInt1 = game.Data.LandscapeTypeObj(i).PreHexTextureID
                    LandSheetInt = game.Data.LandscapeTypeObj(i).SheetSpriteID
                    ' A pre-hex texture gets a multi-RGB cache built from bitmap variants 0, 1 and
                    ' -1. Because the flag is set afterwards, a texture id shared by several
                    ' landscape types is built only once.
                    If BitmapStore.simpleByteCacheSet(tempInt1) = False AndAlso game.Data.LandscapeTypeObj(i).UsePreHexTexture = True Then
                        BitmapStore.simpleByteCacheObj(tempInt1) = New SimpleByteCache
                        BitmapStore.simpleByteCacheObj(tempInt1).SetMultiRGBCache(BitmapStore.GetBitmap(tempInt1, 0), BitmapStore.GetBitmap(tempInt1, 1), BitmapStore.GetBitmap(tempInt1, -1), tempInt1) 'LOADNINITIALIZE
                        BitmapStore.simpleByteCacheSet(tempInt1) = True
                    End If
                    ' A border texture needs both UseSheet and UsePreHexBorderTexture. The cache
                    ' is keyed by SheetSpriteID but built with landscape index i, so a sheet
                    ' shared by several types keeps the index of the first type in the loop.
                    If BitmapStore.simpleByteCacheSet(LandSheetInt) = False AndAlso (game.Data.LandscapeTypeObj(i).UseSheet = True And game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture = True) Then
                        BitmapStore.simpleByteCacheObj(LandSheetInt) = New SimpleByteCache
                        BitmapStore.simpleByteCacheObj(LandSheetInt).SetSingleFredAlphaCache(i, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 0), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 1), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, -1), game.Data.LandscapeTypeObj(i).SheetSpriteID, False) 'LOADNINITIALIZE
                        BitmapStore.simpleByteCacheSet(LandSheetInt) = True
                    End If
                End If
                ' Sub-products add sheet textures. Each type gets caches for SheetTextureID
                ' (multi-RGB), BasicSpriteID(0) (alpha strip) and SheetSpriteID (single alpha).
                If game.Data.SubProduct >= 1 Then
                    If game.Data.LandscapeTypeObj(i).useSheetTexture = True And game.Data.LandscapeTypeObj(i).UseSheet = True And game.Data.SubProduct >= 1 Then
                        LandSheetInt = game.Data.LandscapeTypeObj(i).SheetTextureID
                        basicSpriteNr = game.Data.LandscapeTypeObj(i).BasicSpriteID(0)
                        sheetSpriteNr = game.Data.LandscapeTypeObj(i).SheetSpriteID
                        If BitmapStore.simpleByteCacheSet(LandSheetInt) = False Then
                            BitmapStore.simpleByteCacheObj(LandSheetInt) = New SimpleByteCache
                            BitmapStore.simpleByteCacheObj(LandSheetInt).SetMultiRGBCache(BitmapStore.GetBitmap(LandSheetInt, 0), BitmapStore.GetBitmap(LandSheetInt, 1), BitmapStore.GetBitmap(LandSheetInt, -1), LandSheetInt) 'LOADNINITIALIZE
                            BitmapStore.simpleByteCacheSet(LandSheetInt) = True
                        End If
                        If BitmapStore.simpleByteCacheSet(basicSpriteNr) = False Then
                            BitmapStore.simpleByteCacheObj(basicSpriteNr) = New SimpleByteCache
                            BitmapStore.simpleByteCacheObj(basicSpriteNr).SetSingleFredAlphaCacheStrip(BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).BasicSpriteID(0), 0), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).BasicSpriteID(0), 1), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).BasicSpriteID(0), -1), game.Data.LandscapeTypeObj(i).BasicSpriteID(0)) 'LOADNINITIALIZE
                            BitmapStore.simpleByteCacheSet(basicSpriteNr) = True
                        End If
                        ' This uses the same flag array as the border step above, so a sheet
                        ' sprite already cached there is not rebuilt.
                        If BitmapStore.simpleByteCacheSet(sheetSpriteNr) = False Then
                            BitmapStore.simpleByteCacheObj(sheetSpriteNr) = New SimpleByteCache
                            BitmapStore.simpleByteCacheObj(sheetSpriteNr).SetSingleFredAlphaCache(i, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 0), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 1), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, -1), game.Data.LandscapeTypeObj(i).SheetSpriteID, False) 'LOADNINITIALIZE
                            BitmapStore.simpleByteCacheSet(sheetSpriteNr) = True
                        End If

                    End If
                End If
            Next


            ' The white hex alpha cache is built once and is independent of the landscape types.
            If BitmapStore.simpleByteCacheSet(game.WHITEHEX) = False Then
                BitmapStore.simpleByteCacheObj(game.WHITEHEX) = New SimpleByteCache
                BitmapStore.simpleByteCacheObj(game.WHITEHEX).SetSingleAlphaCache(BitmapStore.GetBitmap(game.WHITEHEX, 0), BitmapStore.GetBitmap(game.WHITEHEX, 1), BitmapStore.GetBitmap(game.WHITEHEX, -1)) 'LOADNINITIALIZE
                BitmapStore.simpleByteCacheSet(game.WHITEHEX) = True
            End If


            Try
                ' The default cursor comes back only inside the RuleVar(998) branch, the same
                ' branch that set the wait cursor.
                DrawMod.TGame.FormRef.Cursor = Cursors.Default
            Catch
            End Try
        End If
    End Sub

End Class
