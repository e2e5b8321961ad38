' Draws one action card into a new bitmap at large, medium or small size and returns it. The
' layers go on in a fixed order: a background picked by the card's colour scheme, then at most one
' illustration, then the title, cost and body text for the larger sizes, or percent and shading
' for the small size. Before any text is drawn, bracket tags in the card text are swapped for live
' values from game.Data in two repeated passes. The game-wide state it reads includes game.Data,
' BitmapStore, DrawMod and the DPIx/DPIy resolution. When rule variable 701 is set, all of this is
' skipped and another card renderer is used instead.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Irrklang

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' The size argument is 1 for large (190x266), 2 for medium (105x147), and anything else gives
    ''' the 33x46 bitmap and small background. Only size 3 gets the small-card blocks drawn at the
    ''' end, so other values return just the background and picture. Shaded affects only sizes 2 and
    ''' 3, and Percent only size 3.
    ''' </summary>
    Public Function DrawActionCardBradatro2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap 'nr = the card Nr

        ' With RuleVar(701) positive, the same arguments go to DrawActionCardDC4interface and that
        ' result is returned unchanged.
        If game.Data.RuleVar(701) > 0 Then Return DrawActionCardDC4interface(regnr, nr, roundnr, size, Shaded, Percent)

        Dim BitmapOfArea As Bitmap
        If size = 1 Then 'large card
            BitmapOfArea = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then 'Medium
            BitmapOfArea = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            BitmapOfArea = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If
        ' The bitmap gets the DPIx/DPIy resolution before the Graphics is created, because GDI+
        ' uses the target's resolution to scale point-sized fonts in MeasureString and DrawString.
        BitmapOfArea.SetResolution(DPIx, DPIy)
        Dim SS As Bitmap
        Dim TextString, TempString, OldString, TempString1, TempString2 As String
        ' Every later draw goes through this one Graphics, which is disposed just before the
        ' return.
        Dim g As Graphics = Graphics.FromImage(BitmapOfArea)
        Dim Found, A, B, C, C1 As Integer
        Dim Colomn As Integer
        Dim ColorR As Color
        Dim SizeF As New SizeF

        ' Each of these six checks assigns white, so ColorR is white for every scheme. It colours
        ' the title on sizes 1 and 2 and the top strip on size 3.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then ColorR = Color.White
        If game.Data.ActionCardObj(nr).ColorScheme = 1 Then ColorR = Color.White
        If game.Data.ActionCardObj(nr).ColorScheme = 2 Then ColorR = Color.White
        If game.Data.ActionCardObj(nr).ColorScheme = 3 Then ColorR = Color.White
        If game.Data.ActionCardObj(nr).ColorScheme = 4 Then ColorR = Color.White
        If game.Data.ActionCardObj(nr).ColorScheme > 4 Then ColorR = Color.White
        Dim NewTextLayer As TextAreaClass


        Dim ActionCost As String
        If size = 1 Then 'large card
            ' The background depends on ColorScheme: 0 or below uses MARCCARD1, schemes 1 to 5 use
            ' MARCCARD2 to MARCCARD6, and anything above 5 falls back to the scheme-4 art
            ' MARCCARD5. The A, B and C suffixes match the large, medium and small sizes, and the
            ' background is drawn at 0,0 first so everything else sits on top.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD1A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD2A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD3A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD4A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD5A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD6A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            Else
                SS = BitmapStore.GetBitmap(game.MARCCARD5A, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            End If

        ElseIf size = 2 Then 'Medium
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD1B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD2B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD3B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD4B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD5B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD6B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            Else
                SS = BitmapStore.GetBitmap(game.MARCCARD5B, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD1C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD2C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD3C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD4C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD5C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                SS = BitmapStore.GetBitmap(game.MARCCARD6C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            Else
                SS = BitmapStore.GetBitmap(game.MARCCARD5C, 0) : DrawMod.DrawSimple(g, SS, 0, 0)
            End If
        End If

        ' A regnr of -1 is read as regime 0, so the RegimeObj(regnr) checks below use index 0
        ' instead of -1.
        If regnr = -1 Then regnr = 0
        Dim ImageDrawn As Boolean


        ' Picture choice has three steps, and ImageDrawn makes sure only the first match draws.
        ' Step one uses EventPicNr when the round is above 0 and the regime does not use alternate
        ' pictures. Step two uses AlternateEventPicNr when the round is above 0 and the regime
        ' does use them. Step three uses EventPicNr whatever the round or regime. For example, in
        ' round 0 with EventPicNr 3, the first two steps are skipped and the third draws picture
        ' 3. With EventPicNr -1 and no alternate picture in use, no picture is drawn.
        ImageDrawn = False
        If game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 AndAlso game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False Then
            ImageDrawn = True
            If size = 1 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 4, 21, 92, 41, False)
            Else
                ' A small card prefers its SmallGfx picture, then its Nato symbol, and only then
                ' the event picture. Whichever is chosen is scaled into the same 29x14 area at
                ' 1,6.
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    SS = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    SS = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                Else
                    SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                End If
            End If
        End If
        ' This step is reached only when step one drew nothing. It needs both a valid alternate
        ' picture number and a regime that has UseAlternateActionCardPics set.
        If game.Data.Round > 0 AndAlso ImageDrawn = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics = True Then
            ImageDrawn = True
            If size = 1 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0) : DrawMod.DrawScaled(g, SS, 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0) : DrawMod.DrawScaled(g, SS, 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    SS = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    SS = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                Else
                    SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                End If
            End If
        End If
        ' This is the last fallback, with no round or regime condition. A card that has an
        ' EventPicNr therefore always gets a picture, even in round 0.
        If ImageDrawn = False And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            ImageDrawn = True
            If size = 1 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    SS = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    SS = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                Else
                    SS = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0) : DrawMod.DrawScaled(g, SS, 1, 6, 29, 14, False)
                End If
            End If
        End If


        ' The first loop expands numeric tags: [gamevar]n[/gamevar] becomes GameSlot(n),
        ' [tempvar]n[/tempvar] becomes TempVar(n), and [regimevar]r,c[/regimevar] becomes
        ' RegimeObj(r).RegimeSlot(c). Each pass replaces only the first occurrence of each tag
        ' kind. The loop repeats while any replacement was made, so repeated tags are all
        ' resolved. Trace for "Gain [gamevar]12[/gamevar] PP" with GameSlot(12)=5: A=6 and B=17,
        ' so Mid reads "12", and the text becomes "Gain 5 PP".
        TextString = game.Data.ActionCardObj(nr).Text
        Found = 1
        Do While Found = 1
            Found = 0
            A = InStr(TextString, "[gamevar]")
            B = InStr(TextString, "[/gamevar]")
            If A > 0 Then
                ' The first tag is replaced only if the first closing tag comes after it. If a
                ' closing tag is missing or comes first, that tag stays in the text and Found is
                ' not set by it, so it cannot keep the loop going forever.
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[gamevar]"), B - (A + Len("[gamevar]")))
                    ' Val turns non-numeric content into 0, so a malformed index reads slot 0.
                    ' Trim removes the leading space that Str puts before non-negative numbers.
                    C1 = CInt(Val(TempString))
                    TempString1 = Trim(Str(game.Data.GameSlot(C1)))
                    OldString = TextString
                    TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/gamevar]"))
                    Found = 1
                End If
            End If
            A = InStr(TextString, "[tempvar]")
            B = InStr(TextString, "[/tempvar]")
            If A > 0 Then 'tempvar
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[tempvar]"), B - (A + Len("[tempvar]")))
                    C1 = CInt(Val(TempString))
                    TempString1 = Trim(Str(game.Data.TempVar(C1)))
                    OldString = TextString
                    TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/tempvar]"))
                    Found = 1
                End If
            End If
            A = InStr(TextString, "[regimevar]")
            B = InStr(TextString, "[/regimevar]")
            If A > 0 Then
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[regimevar]"), B - (A + Len("[regimevar]")))
                    ' A regimevar tag needs a comma between the regime index and the slot column.
                    ' Without one the tag is left as it is and does not count as found.
                    C = InStr(TempString, ",")
                    If C > 0 Then
                        TempString1 = Left(TempString, C - 1)
                        C1 = CInt(Val(TempString1))
                        TempString1 = Mid(TempString, C + 1)
                        Colomn = CInt(Val(TempString1))
                        TempString1 = Trim(Str(game.Data.RegimeObj(C1).RegimeSlot(Colomn)))
                        OldString = TextString
                        TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/regimevar]"))
                        Found = 1
                    End If
                End If
            End If
        Loop
        ' The second loop expands name tags: [regimename]n becomes the regime's Name, [unitname]n
        ' becomes the unit's Name, and [hexname]x,y becomes HandyFunctionsObj.GetHexName. Because
        ' it runs after the numeric loop, any numeric tag inside an inserted name is not expanded.
        Found = 1
        Do While Found = 1
            Found = 0
            A = InStr(TextString, "[regimename]")
            B = InStr(TextString, "[/regimename]")
            If A > 0 Then
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[regimename]"), B - (A + Len("[regimename]")))
                    C1 = CInt(Val(TempString))
                    TempString1 = game.Data.RegimeObj(C1).Name
                    OldString = TextString
                    TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/regimename]"))
                    Found = 1
                End If
            End If
            A = InStr(TextString, "[unitname]")
            B = InStr(TextString, "[/unitname]")
            If A > 0 Then
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[unitname]"), B - (A + Len("[unitname]")))
                    C1 = CInt(Val(TempString))
                    TempString1 = game.Data.UnitObj(C1).Name
                    OldString = TextString
                    TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/unitname]"))
                    Found = 1
                End If
            End If
            A = InStr(TextString, "[hexname]")
            B = InStr(TextString, "[/hexname]")
            If A > 0 Then
                If B > A And B > 0 Then
                    TempString = Mid(TextString, A + Len("[hexname]"), B - (A + Len("[hexname]")))
                    ' Like regimevar, hexname needs an "x,y" pair. Text without a comma is left
                    ' untouched and ends the loop if nothing else matched.
                    C = InStr(TempString, ",")
                    If C > 0 Then
                        TempString1 = Left(TempString, C - 1)
                        C1 = CInt(Val(TempString1))
                        TempString1 = Mid(TempString, C + 1)
                        Colomn = CInt(Val(TempString1))
                        TempString1 = game.HandyFunctionsObj.GetHexName(C1, Colomn, 0, False)
                        OldString = TextString
                        TextString = Left(TextString, A - 1) & TempString1 & Mid(TextString, B + Len("[/hexname]"))
                        Found = 1
                    End If
                End If
            End If
        Loop

        ' On large cards the title is upper-cased, fitted, and centred around x=92, since A = 4 +
        ' 88 - width/2. For example, a 100-pixel title starts at A=42. The width used for centring
        ' is measured before "..." is added, so a cut title is slightly off centre.
        If size = 1 Then
            SizeF = New SizeF
            TempString2 = UCase(game.Data.ActionCardObj(nr).Title)
            SizeF = g.MeasureString(TempString2, game.BradatroFont16)
            A = 0
            ' The title is trimmed one character at a time until it fits 160 pixels in
            ' BradatroFont16. An ellipsis is added if anything was cut.
            Do While SizeF.Width > 160
                TempString2 = Left(TempString2, Len(TempString2) - 1)
                SizeF = g.MeasureString(TempString2, game.BradatroFont16)
                A = 1
            Loop
            If A = 1 Then TempString2 = TempString2 & "..."
            A = CInt(4 + (88 - SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, TempString2, game.BradatroFont16, A, 13, ColorR, False)

            ' The cost label shows "N/A" when PPCost is -1. When PPCost is 0 it shows "FREE", or
            ' the HisVarCostQty amount if HisVarCostType is set. Otherwise it shows the plain PP
            ' number.
            TempString = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            ActionCost = TempString
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                TempString = "N/A"
                ActionCost = ""
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                TempString = "FREE"
                ActionCost = ""
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    TempString = game.Data.ActionCardObj(nr).HisVarCostQty.ToString()
                End If
            End If
            ' Product values below 6 use the plain coloured text call, and the others use the
            ' Bradatro variant.
            If game.Data.Product < 6 Then
                SizeF = g.MeasureString(TempString, game.BradatroFont7)
                ' The cost is centred around x=91, which is 72 + 19. A label 20 pixels wide starts
                ' at A=81.
                A = CInt(72 + (19 - SizeF.Width / 2))
                DrawMod.DrawTextColoured(g, TempString, game.BradatroFont7, A, 109, Color.White)
            Else
                SizeF = g.MeasureString(TempString, game.BradatroFont7)
                A = CInt(72 + (19 - SizeF.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, TempString, game.BradatroFont7, A, 109, Color.White, False)
            End If
            'Text
            TempString2 = TextString

            ' The expanded body text is laid out by TextAreaClass. The -5,130 offset it is given
            ' matches where its painted bitmap is then drawn onto the card.
            NewTextLayer = New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, TempString2, Color.Black, 0, 13, BitmapOfArea, -5, 130, True, True, 0, True)
            SS = NewTextLayer.Paint()
            DrawMod.DrawSimple(g, SS, -5, 130)

        ElseIf size = 2 Then
            ' Medium cards upper-case the body text after tag expansion, so any inserted regime,
            ' unit or hex names also appear in capitals.
            TextString = UCase(TextString)
            SizeF = New SizeF
            TempString2 = UCase(game.Data.ActionCardObj(nr).Title)
            A = 0
            SizeF = g.MeasureString(TempString2, game.BradatroFont16)
            ' The title is fitted against 122 pixels in BradatroFont16 but drawn in BradatroFont5.
            ' The width is therefore measured again below for centring.
            Do While SizeF.Width > 122
                TempString2 = Left(TempString2, Len(TempString2) - 1)
                SizeF = g.MeasureString(TempString2, game.BradatroFont16)
                A = 1
            Loop
            If A = 1 Then TempString2 = TempString2 & "..."
            SizeF = g.MeasureString(TempString2, game.BradatroFont5)
            ' The medium title is centred around x=49 (3 + 46), using its BradatroFont5 width
            ' rather than the BradatroFont16 width used for fitting.
            A = CInt(3 + (46 - SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, TempString2, game.BradatroFont5, A, 6, ColorR, False)

            TempString = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            ActionCost = TempString
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                TempString = "N/A"
                ActionCost = ""
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                TempString = "FREE"
                ActionCost = ""
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    TempString = game.Data.ActionCardObj(nr).HisVarCostQty.ToString()
                End If
            End If
            ' The medium cost is centred around x=50 (39 + 11) using its BradatroFont10 width,
            ' even when Product 6 or higher draws it in BradatroFont11b.
            SizeF = g.MeasureString(TempString, game.BradatroFont10)
            A = CInt(39 + (11 - SizeF.Width / 2))
            If game.Data.Product < 6 Then
                DrawMod.DrawTextColoured(g, TempString, game.BradatroFont10, A, 59, Color.White)
            Else
                DrawMod.DrawTextColouredBradatro(g, TempString, game.BradatroFont11b, A, 59, Color.White, False)
            End If

            TempString2 = TextString
            Dim NewTextLayer2 As TextAreaClass = New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, TempString2, Color.Black, 0, 10, BitmapOfArea, -13, 68, True, True, 0, True)
            SS = NewTextLayer2.Paint()
            DrawMod.DrawSimple(g, SS, -13, 68)


            ' The shading gradient goes from alpha 100 to alpha 200 black. It covers 100x145 of
            ' the 105x147 medium bitmap.
            If Shaded = True Then DrawMod.DrawBlockGradient2(g, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
        ElseIf size = 3 Then
            ' Small cards get no title, cost or body text, only fixed blocks and the top strip in
            ' ColorR.
            DrawMod.DrawBlock(g, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(g, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawMod.DrawBlock(g, 3, 3, 16, 1, ColorR.R, ColorR.G, ColorR.B, 200)
            ' A percentage is drawn only when it is positive, so 0 or a negative value shows
            ' nothing.
            If Percent > 0 Then
                DrawMod.DrawTextColoured(g, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)
            End If
            ' On the small card the shading covers the whole 33x46 bitmap.
            If Shaded = True Then DrawMod.DrawBlockGradient2(g, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
        End If

        ' Only the Graphics is disposed here. The SS bitmaps come from BitmapStore or
        ' TextAreaClass and are left alone, and BitmapOfArea goes back to the caller.
        If IsNothing(g) = False Then g.Dispose() : g = Nothing

        Return BitmapOfArea
    End Function
End Class
