' Builds the graphics helpers and fonts that this class uses, and renders an action card from
' game.Data.ActionCardObj into a new bitmap. DrawActionCard draws at full size (300x450) or
' thumbnail size (40x60). The background is picked by ColorScheme and the card's picture is drawn
' over it. For full size only, the title, the cost and the body text follow; placeholder tags in
' the body are first replaced with live game values, then the text is laid out by TextAreaClass.
' The constructor must run first because it sets game, which every draw reads.
Imports System
Imports System.Drawing

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' game must not be Nothing. The font family is taken at index 1 of game.FontCol.Families, so
    ''' the collection needs at least two families.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        ' Scratch surfaces at the class's DPIx and DPIy resolution: 38x38 and 76x76 bitmaps, plus
        ' a 64x48 one. Only tmpbmp2 and tmpbmp3 get Graphics objects here (g2 and g3).
        tmpbmp2 = New Bitmap(38, 38, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DPIx, DPIy)
        tmpbmp2b = New Bitmap(76, 76, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DPIx, DPIy)
        g2 = Graphics.FromImage(tmpbmp2)
        tmpbmp3 = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DPIx, DPIy)
        g3 = Graphics.FromImage(tmpbmp3)
        ' Both branches build the same 11-pixel bold font, so IsWin10 makes no difference to
        ' stdFont1.
        If game.IsWin10 Then
            stdFont1 = New Font(game.FontCol.Families(1), 11, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            stdFont1 = New Font(game.FontCol.Families(1), 11, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        stdFont1b = New Font(game.FontCol.Families(1), 10, FontStyle.Bold, GraphicsUnit.Pixel)
        stdFont2 = New Font(game.FontCol.Families(1), 9, FontStyle.Regular, GraphicsUnit.Pixel)
        Stdfont3 = New Font(game.FontCol.Families(1), 16, FontStyle.Bold, GraphicsUnit.Pixel)
        Stdfont4 = New Font(game.FontCol.Families(1), 14, FontStyle.Bold, GraphicsUnit.Pixel)
    End Sub

    '#################### ACTION CARD OBJECT #######################
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap
        ' nr indexes ActionCardObj. roundnr is not read anywhere in this body. Only g is disposed
        ' here; the returned bitmap belongs to the caller.
        Dim bmp As Bitmap
        If small = False Then
            bmp = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        Else
            bmp = New Bitmap(40, 60, Imaging.PixelFormat.Format32bppPArgb)
        End If
        bmp.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(bmp)
        If small = False Then
            ' The mapping is: ColorScheme 0 or below gives CARD1, 1 to 3 give CARD2 to CARD4, and
            ' 4 and above give CARD5. For example, scheme 7 gets CARD5.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, game.CARD1, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, game.CARD2, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, game.CARD3, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, game.CARD4, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, game.CARD5, 0, 0)
            Else
                DrawSimple(g, game.CARD5, 0, 0)
            End If
        Else
            ' The thumbnail uses the same scheme mapping, with the background scaled down into the
            ' 40x60 bitmap.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            Else
                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            End If
        End If

        ' An EventPicNr of -1 or below skips all picture drawing. In the thumbnail this also skips
        ' the NATO symbol and the small bars. The card's value is an index into
        ' game.Data.EventPicNr, which gives the BitmapStore slot.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            'now draw the icon..
            If small = False Then
                Dim ptr As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                ' The picture is scaled into a 260x194 box at (17,66). The frame is then drawn at
                ' the same origin after it, so it lies on top of the picture.
                DrawScaled(g, ptr, 17, 66, 260, 194, False)

                ptr = BitmapStore.GetBitmap(game.ACTIONFRAME, 0) 'draw the frame
                DrawSimple(g, ptr, 17, 66)
            Else
                Dim ptr As Bitmap
                ' The thumbnail shows the NATO symbol instead of the event picture when Nato is
                ' above -1. Either image goes into a 34x22 box at (3,11).
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    ptr = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawScaled(g, ptr, 3, 11, 34, 22, False)
                Else
                    ptr = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawScaled(g, ptr, 3, 11, 34, 22, False)
                End If
                ' These are four one-pixel-high bars. One is white and 12 wide at y 4. Three are
                ' black, of widths 29, 27 and 14, at y 37, 41 and 45, all below the picture box,
                ' which ends at y 33.
                DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If

        If small = False Then
            Dim s As SizeF = New SizeF
            ' The title takes the first font in which it is under 200 pixels wide. PridaniaFont3
            ' is used without measuring.
            s = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont1)
            If s.Width < 200 Then
                DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont1, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
            Else
                s = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont2)
                If s.Width < 200 Then
                    DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont2, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                Else
                    DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont3, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                End If
            End If


            ' Str puts a leading space before non-negative numbers, and Trim removes it. Only
            ' exactly -1 shows as "N/A"; other negatives print as digits, such as "-2". The cost
            ' shares the title's y of 30, at x 223.
            Dim costtxt As String = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                costtxt = "N/A"
            End If
            DrawTextPridania2(g, costtxt, game.PridaniaFont1, 223, 30, game.PridaniaColor2, game.PridaniaColor2Shade)

            Dim ts2 As String
            ' ts is the working copy. ts2 holds the latest result and stays equal to the raw text
            ' if no tag is replaced.
            ts2 = game.Data.ActionCardObj(nr).Text
            Dim ts As String = ts2
            Dim pos1 As Integer
            Dim pos2 As Integer

            ' Each pass replaces at most the first occurrence of each tag kind. The loop repeats
            ' only while some replacement happened. Example: "Gold: [gamevar]3[/gamevar]" gives
            ' pos1=7, content starting at 16 and pos2=17, so var is "3". With GameSlot(3)=120 the
            ' text becomes "Gold: 120".
            Dim x As Integer = 1
            While x = 1
                x = 0
                pos1 = InStr(ts$, "[gamevar]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/gamevar]")
                    ' The closing tag found is its first occurrence anywhere. If that comes before
                    ' the opening tag, this kind is left unchanged in this pass and does not set
                    ' x.
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[gamevar]"), pos2 - (pos1 + Len("[gamevar]")))
                        ' Val reads the leading number, so non-numeric content yields 0 and reads
                        ' slot 0.
                        Dim num As Integer = Val(var)
                        Dim rep As String = Trim(Str(game.Data.GameSlot(num)))
                        ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/gamevar]"))
                        ts$ = ts2
                        x = 1
                    End If
                End If

                pos1 = InStr(ts$, "[tempvar]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/tempvar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[tempvar]"), pos2 - (pos1 + Len("[tempvar]")))
                        Dim num As Integer = Val(var)
                        Dim rep As String = Trim(Str(game.Data.TempVar(num)))
                        ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/tempvar]"))
                        ts$ = ts2
                        x = 1
                    End If
                End If

                pos1 = InStr(ts$, "[regimevar]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/regimevar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[regimevar]"), pos2 - (pos1 + Len("[regimevar]")))
                        ' Content must be "regime,slot", for example "2,5", which reads
                        ' RegimeObj(2).RegimeSlot(5). Without a comma the tag stays in the text.
                        ' If it is the only tag left, x stays 0 and the loop ends.
                        Dim pos3 As Integer = InStr(var, ",")
                        If pos3 > 0 Then
                            Dim num1 As String = Left(var, pos3 - 1)
                            Dim num2 As Integer = Val(num1)
                            Dim num3 As String = Mid(var, pos3 + 1)
                            Dim num4 As Integer = Val(num3)
                            Dim rep As String = Trim(Str(game.Data.RegimeObj(num2).RegimeSlot(num4)))
                            ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/regimevar]"))
                            ts$ = ts2
                            x = 1
                        End If
                    End If
                End If
            End While

            ' Names are replaced only after every numeric tag is resolved. So
            ' "[unitname][gamevar]4[/gamevar][/unitname]" first becomes a unit number from
            ' GameSlot(4), then that unit's name. Text inserted here is not scanned again for
            ' numeric tags.
            x = 1
            While x = 1
                x = 0
                pos1 = InStr(ts$, "[regimename]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/regimename]")
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[regimename]"), pos2 - (pos1 + Len("[regimename]")))
                        Dim num2 As Integer = Val(var)
                        Dim rep As String = game.Data.RegimeObj(num2).Name
                        ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/regimename]"))
                        ts$ = ts2
                        x = 1
                    End If
                End If

                pos1 = InStr(ts$, "[unitname]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/unitname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[unitname]"), pos2 - (pos1 + Len("[unitname]")))
                        Dim num2 As Integer = Val(var)
                        Dim rep As String = game.Data.UnitObj(num2).Name
                        ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/unitname]"))
                        ts$ = ts2
                        x = 1
                    End If
                End If

                pos1 = InStr(ts$, "[hexname]")
                If pos1 > 0 Then
                    pos2 = InStr(ts$, "[/hexname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        Dim var As String = Mid(ts$, pos1 + Len("[hexname]"), pos2 - (pos1 + Len("[hexname]")))
                        ' Content must be "x,y", both passed to GetHexName with 0 and False.
                        ' Without a comma the tag is kept and does not set x.
                        Dim pos3 As Integer = InStr(var, ",")
                        If pos3 > 0 Then
                            Dim num1 As String = Left(var, pos3 - 1)
                            Dim num2 As Integer = Val(num1)
                            Dim num3 As String = Mid(var, pos3 + 1)
                            Dim num4 As Integer = Val(num3)
                            Dim rep As String = game.HandyFunctionsObj.GetHexName(num2, num4, 0, False)
                            ts2 = Left(ts$, pos1 - 1) & rep & Mid(ts$, pos2 + Len("[/hexname]"))
                            ts$ = ts2
                            x = 1
                        End If
                    End If
                End If
            End While

            ' ts2 equals ts after the last replacement, or the original text when there were no
            ' tags.
            Dim tstring As String = ts2

            Dim ta As TextAreaClass
            ' Texts under 200 characters use PridaniaFont2 with 20. Longer texts use the smaller
            ' PridaniaFont3 with 16.
            If Len(tstring) < 75 Then
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, tstring, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            ElseIf Len(tstring) < 125 Then
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, tstring, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            ElseIf Len(tstring) < 200 Then
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, tstring, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            Else
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont3, "", False, tstring, Color.Black, 0, 16, bmp, 15, 275, False, True, 0, False)
            End If
            DrawSimple(g, ta.Paint(), 15, 275)
        End If

        ' g is always set at this point. Disposing it frees the drawing surface but leaves bmp
        ' usable for the caller.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        Return bmp
    End Function


End Class
