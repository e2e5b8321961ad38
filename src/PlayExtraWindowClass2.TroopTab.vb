' Draws the troop tab of the selected unit's panel. It shows subformation cards in two rows of
' four, then cards for any carried passenger units. When list mode is on and the unit has more
' than eight entries, it shows three filter lists and a troop list instead. How much is shown
' depends on a recon level worked out first: below 2 nothing is drawn, and 3 adds modifier
' details. Each card is drawn in layers, and later layers cover earlier ones. Passenger cards
' continue the slot grid after the highest troop slot, and each card registers a click value.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' deltaX and deltaY shift every card in the slot grid and every passenger card; the list view
    ''' at the end ignores them and sits at fixed positions.
    ''' </summary>
    Public Sub TroopTab(ByVal g As Graphics, Optional ByVal deltaX As Integer = 0, Optional ByVal deltaY As Integer = 0)
        'Draws the available troops window shown in a unit window, on the map playing screen

        If game.Data.RuleVar(701) > 0 Then
            TroopTab1280(g)
            Exit Sub
        End If

        Dim f As Integer
        Dim j As Integer
        Dim k As Integer
        Dim q As Integer
        Dim qpic As Integer
        Dim m As Integer
        Dim n As Integer
        Dim v As Integer
        Dim s As String
        Dim nationalSprite As Integer
        Dim t As String
        Dim apuu As Single
        Dim classnr As Integer
        Dim picnr As Integer
        Dim sizey As Integer
        Dim id2 As Integer
        Dim people As Integer
        Dim qty As Integer
        Dim tsize As SizeF = New SizeF
        Dim scalefactor As Single
        Dim randomfactor As Single
        Dim fraction As Single
        Dim uo As Integer
        Dim slotNr As Integer

        Dim d As Integer
        Dim namount As Integer

        Dim picture As Bitmap

        Dim nf As Integer
        Dim rect As Rectangle
        Dim destrec As Rectangle
        Dim uo2 As Integer
        Dim r, rd, gr, gd As Single
        Dim reconunit As Coordinate


        Dim selectedUnit As Integer

        selectedUnit = game.EditObj.UnitSelected
        ' Full recon (x = 3) is granted without calling GetReconMinusHide when the unit belongs to
        ' the player whose turn it is, when fog of war is off, or in round 0. Only a foreign unit
        ' under fog gets a computed level.
        If game.Data.UnitObj(selectedUnit).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            reconunit.x = 3
        Else
            reconunit = game.HandyFunctionsObj.GetReconMinusHide(selectedUnit, game.Data.Turn, False)
        End If


        ' The flag is set on every call that reaches here, including calls where low recon then
        ' leaves the tab empty.
        viewingtrooptab = True

        ' These settings stay on g after the method returns; they smooth the sprites that are
        ' stretched into the 140 by 80 card areas below.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' With recon below 2, no troop, passenger or list content is drawn at all; only q is set.
        If reconunit.x < 2 Then
            q = 0
        Else
            Dim mylist As SimpleList
            ' As used below, Id holds the subformation id, Data1 its slot position, Data2 whether
            ' it is drawn, Data3 which name and quantity source applies, and Data4 a quantity used
            ' when Data3 is not 0.
            mylist = game.HandyFunctionsObj.Get8Subformations(selectedUnit, 0, False)
            q = -1 'the highest symbol position in 0-7 used so far
            ' The slot grid is used unless list mode is on and the entries would not fit in eight
            ' slots. Example: 6 subformations (SFCount 5) and 2 passengers (PassengerCounter 1)
            ' give 5 + 1 + 1 = 7, under 8, so the grid is kept; a ninth entry tips it into the
            ' list view.
            If game.EditObj.SubformationListMode = False Or game.Data.UnitObj(selectedUnit).SFCount + 1 + game.Data.UnitObj(selectedUnit).PassengerCounter < 8 Then
                ' Centres a 1024-wide layout in the window. Example: with w = 1280, (1280 - 1024)
                ' / 2 = 128, so cards start at x = 568 plus deltaX.
                f = CInt((w - 1024) / 2) 'f is used for x location of available troops
                f = f + 440
                f = f + deltaX
                ' An inner entry is marked for drawing when its Data1 is strictly greater than the
                ' previous entry's and strictly less than the next one's. Example: Data1 values 0,
                ' 2, 5 mark the middle entry. The first and last entries keep the Data2 that
                ' Get8Subformations gave them, and with fewer than three entries this loop does
                ' not run.
                For j = 1 To mylist.Counter - 1
                    If mylist.Data1(j) > mylist.Data1(j - 1) And mylist.Data1(j) < mylist.Data1(j + 1) Then mylist.Data2(j) = 1
                Next j
                For j = 0 To mylist.Counter
                    If mylist.Data2(j) = 1 Then
                        n = mylist.Data1(j) 'n is used to check for frames: the current precise location x 
                        ' q is raised before the n < 8 test, so an entry in slot 8 or higher is
                        ' not drawn but still pushes the passenger slots further along.
                        If n > q Then q = n
                        If n < 8 Then
                            f = CInt((w - 1024) / 2) ' x location of available troops in the correct row
                            f = f + 440 + deltaX
                            ' Slots 0 to 3 form the top row at y 5 and slots 4 to 7 the second row
                            ' at y 110, with columns 145 pixels apart. Example: slot 5 lands one
                            ' column right of the base x, in the second row.
                            If n <= 3 Then
                                f = f + n * 145
                                k = 5 + deltaY
                            Else
                                f = f + (n - 4) * 145
                                k = 110 + deltaY
                            End If

                            m = mylist.Id(j) 'sfid
                            v = game.Data.SFObj(m).Type
                            people = game.Data.SFObj(m).People
                            picnr = game.Data.SFTypeObj(v).PicSpriteID
                            ' A regime-wide graphic code takes precedence; the people's own code
                            ' is used only when the regime's is below 0. The loop does not stop at
                            ' a match, so the last matching extra sprite wins.
                            If game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).ExtraGraphicUse > -1 Then
                                For d = 0 To game.Data.SFTypeObj(v).ExtraCounter
                                    If game.Data.SFTypeObj(v).ExtraCode(d) = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).ExtraGraphicUse Then
                                        picnr = game.Data.SFTypeObj(v).ExtraPicSpriteID(d)
                                    End If
                                Next
                            Else
                                If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                    For d = 0 To game.Data.SFTypeObj(v).ExtraCounter
                                        If game.Data.SFTypeObj(v).ExtraCode(d) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                            picnr = game.Data.SFTypeObj(v).ExtraPicSpriteID(d)
                                        End If
                                    Next
                                End If
                            End If


                            ' Only entries with Data3 = 0 use the subformation's own quantity.
                            ' Example: Qty 3 with Ratio 10 shows 30; a Ratio of 0 or less leaves
                            ' it at 3.
                            qty = game.Data.SFObj(m).Qty
                            If mylist.Data3(j) = 0 Then
                                If game.Data.SFTypeObj(v).Ratio > 0 Then
                                    qty = qty * game.Data.SFTypeObj(v).Ratio
                                End If
                                s = game.Data.SFTypeObj(v).Name
                                ' A type with a positive ModelID always keeps its plain type name.
                                ' Otherwise the same regime-then-people precedence as for the
                                ' sprite picks an extra name.
                                If game.Data.SFTypeObj(v).ModelID <= 0 Then
                                    If game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).ExtraGraphicUse > -1 Then
                                        For d = 0 To game.Data.SFTypeObj(v).ExtraCounter
                                            If game.Data.SFTypeObj(v).ExtraCode(d) = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).ExtraGraphicUse Then
                                                s = game.Data.SFTypeObj(v).ExtraName(d)
                                            End If
                                        Next
                                    Else
                                        If game.Data.PeopleObj(game.Data.SFObj(m).People).ExtraGraphicUse > -1 Then
                                            For d = 0 To game.Data.SFTypeObj(v).ExtraCounter
                                                If game.Data.SFTypeObj(v).ExtraCode(d) = game.Data.PeopleObj(game.Data.SFObj(m).People).ExtraGraphicUse Then
                                                    s = game.Data.SFTypeObj(v).ExtraName(d)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            ElseIf mylist.Data3(j) = 1 Then
                                ' For Data3 = 1 the label comes from TempString at the
                                ' reinforcement type plus 750. Any other non-zero Data3 uses the
                                ' unit group plus 400. Both take the quantity from Data4.
                                s = game.Data.TempString(game.Data.SFTypeObj(v).ReinforcementType + 750)
                                qty = mylist.Data4(j) 'ignore ratio: e.g. reinforcements
                            Else
                                s = game.Data.TempString(game.Data.SFTypeObj(v).UnitGroup + 400)
                                qty = mylist.Data4(j) 'ignore ratio: e.g. ships
                            End If
                            ' Only level 2 reaches this test, because levels below 2 skipped the
                            ' card drawing. The quantity is then blurred for foreign units under
                            ' fog.
                            If reconunit.x < 3 Then
                                'much more randomized
                                If game.Data.FOWOn = True And game.Data.UnitObj(selectedUnit).Regime <> game.Data.Turn Then
                                    game.HandyFunctionsObj.RandomizeForUnit(selectedUnit, n)
                                    'strenght calculations
                                    If reconunit.x = 2 Then
                                        'recon
                                        game.HandyFunctionsObj.RandomizeForUnit(selectedUnit, n)
                                        ' fraction is recon.y over the RuleVar(56) minus
                                        ' RuleVar(55) span. scalefactor then lies from fraction up
                                        ' to just under 2 - fraction. Example: fraction 0.5 gives
                                        ' a random factor of 1 and a scale of 0.5 to 1.5. A true
                                        ' 10 then shows between 5 and 14, while fraction 1 shows
                                        ' the exact value.
                                        fraction = reconunit.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                        randomfactor = (1 - fraction) * 2
                                        scalefactor = (Rnd() * randomfactor) + fraction
                                        ' Int truncates, and any result below 1 is raised to 1, so
                                        ' a present troop type never shows zero.
                                        qty = Int(scalefactor * qty)
                                        If qty < 1 Then qty = 1
                                        ' Randomize reseeds Visual Basic's generator from the
                                        ' system timer after the blurred value has been drawn.
                                        Randomize()
                                    End If
                                End If
                            End If
                            ' Names over 20 characters keep their first 20 and get a trailing
                            ' period, making 21 characters.
                            If s.Length > 20 Then
                                s = Left(s, 20) & "."
                            End If

                            ' With RuleVar(845) positive, the card becomes a layered sideways
                            ' scene. The back landscape is drawn first and the troops, foreground
                            ' landscape and overlays are drawn on top. Otherwise one picture fills
                            ' the card.
                            If game.Data.RuleVar(845) > 0 Then
                                'unit symbol
                                'sideways landscape
                                'sideways people
                                'special people graphics
                                'sideways equipment
                                'flags
                                'typesupport

                                If game.Data.SFTypeObj(v).Theater = 2 And game.Data.RuleVar(848) > 0 Then

                                    picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(848)).SidewaysSPriteID1(0)
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                ElseIf game.Data.SFTypeObj(v).Theater = 1 And game.Data.RuleVar(872) > 0 Then

                                    picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID1(0)
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID2(0)
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                Else
                                    ' The hex's SpriteNr picks which variant of its landscape
                                    ' type's sideways layers is drawn, so neighbouring hexes of
                                    ' one type can show different scenery.
                                    id2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                    uo = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                    picnr = game.Data.LandscapeTypeObj(id2).SidewaysSPriteID1(uo)
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    picnr = game.Data.LandscapeTypeObj(id2).SidewaysSPriteID2(uo)
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                End If

                                ' For UsePeopleGraphics 2, the foreground landscape comes first,
                                ' then the people sprite, then the equipment. The equipment
                                ' therefore covers the troops and the landscape.
                                If game.Data.SFTypeObj(v).UsePeopleGraphics = 2 Then

                                    If game.Data.SFTypeObj(v).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                        'no need to add further landscape,this is done already earlier and the other cases are just for filling the missing part for other theaters
                                    ElseIf game.Data.SFTypeObj(v).Theater = 1 And game.Data.RuleVar(872) > 0 Then

                                        picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    Else
                                        id2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        uo = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        picnr = game.Data.LandscapeTypeObj(id2).SidewaysSPriteID3(uo)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    End If

                                    ' A historical unit whose UsePeopleGfx is set replaces the
                                    ' subformation's people sprite, whatever people the
                                    ' subformation belongs to.
                                    picnr = game.Data.PeopleObj(people).SidewaysSpriteID
                                    If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                            picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If

                                    ' RuleVar(846) trims that many pixels off the left of the 140
                                    ' by 80 people sprite. The destination narrows to match, so
                                    ' the figure stays unscaled and left-aligned. Example: 20
                                    ' takes source x 20 to 140 and draws it 120 wide at f.
                                    rect = New Rectangle(0, 0, 140, 80)
                                    If game.Data.RuleVar(846) > 0 Then
                                        rect.X = rect.X + game.Data.RuleVar(846)
                                        rect.Width = rect.Width - game.Data.RuleVar(846)
                                    End If

                                    picture = BitmapStore.GetBitmap(picnr, 0)
                                    destrec = New Rectangle(f, k + 20, rect.Width, rect.Height)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    picnr = game.Data.SFTypeObj(v).SidewaysSpriteID
                                    picture = BitmapStore.GetBitmap(picnr, 0)
                                    ' RuleVar(849) moves the equipment down without scaling it
                                    ' vertically when the sprite is 80 tall. Example: 10 takes the
                                    ' top 70 rows and draws them from k + 30 to k + 100, dropping
                                    ' the bottom 10 rows.
                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0) - game.Data.RuleVar(849))
                                    destrec = New Rectangle(f, k + 20 + game.Data.RuleVar(849), 140, 80 - game.Data.RuleVar(849))
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                End If
                                ' For UsePeopleGraphics 1, the equipment is drawn first, then the
                                ' foreground landscape, then the people layers, so the troops
                                ' stand in front of their equipment.
                                If game.Data.SFTypeObj(v).UsePeopleGraphics = 1 Then
                                    picnr = game.Data.SFTypeObj(v).SidewaysSpriteID
                                    picture = BitmapStore.GetBitmap(picnr, 0)

                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    If game.Data.SFTypeObj(v).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                        'no need to add further landscape,this is done already earlier and the other cases are just for filling the missing part for other theaters
                                    ElseIf game.Data.SFTypeObj(v).Theater = 1 And game.Data.RuleVar(872) > 0 Then

                                        picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    Else
                                        id2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        uo = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        picnr = game.Data.LandscapeTypeObj(id2).SidewaysSPriteID3(uo)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    End If

                                    'secondary people graphics layer
                                    picnr = game.Data.PeopleObj(people).SidewaysSpriteID2
                                    ' The test is made on the subformation's own people before any
                                    ' historical override. A historical people sprite is only used
                                    ' for this layer when the own people also have one.
                                    If picnr > 0 Then

                                        If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                                picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).SidewaysSpriteID2
                                            End If
                                        End If

                                        rect = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect.X = rect.X + game.Data.RuleVar(846)
                                            rect.Width = rect.Width - game.Data.RuleVar(846)
                                        End If

                                        ' Regime colour channels are scaled from 0 to 255 down to
                                        ' 0 to 1 for the tinted draw. Example: Red 255 becomes 1.0
                                        ' and 128 about 0.5.
                                        rd = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Red / 255
                                        gd = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Green / 255
                                        r = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Blue / 255
                                        picture = BitmapStore.GetBitmap(picnr, 0)
                                        destrec = New Rectangle(f, k + 20, rect.Width, rect.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, picture, rect, destrec, rd, gd, r, 1)

                                    End If

                                    picnr = game.Data.PeopleObj(people).SidewaysSpriteID
                                    If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                            picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If

                                    rect = New Rectangle(0, 0, 140, 80)
                                    If game.Data.RuleVar(846) > 0 Then
                                        rect.X = rect.X + game.Data.RuleVar(846)
                                        rect.Width = rect.Width - game.Data.RuleVar(846)
                                    End If

                                    picture = BitmapStore.GetBitmap(picnr, 0)
                                    destrec = New Rectangle(f, k + 20, rect.Width, rect.Height)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    'people additional overlays (xxxgld,xxxbrd)(optional)
                                    picnr = game.Data.PeopleObj(people).SidewaysSpriteID3
                                    If picnr > 0 Then

                                        If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                                picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).SidewaysSpriteID3
                                            End If
                                        End If

                                        rect = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect.X = rect.X + game.Data.RuleVar(846)
                                            rect.Width = rect.Width - game.Data.RuleVar(846)
                                        End If

                                        r = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Red / 255
                                        gr = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Green / 255
                                        rd = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).Blue / 255
                                        picture = BitmapStore.GetBitmap(picnr, 0)
                                        destrec = New Rectangle(f, k + 20, rect.Width, rect.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, picture, rect, destrec, r, gr, rd, 1)

                                    End If

                                    'people additional overlays (xxxsp1)(optional)
                                    picnr = game.Data.PeopleObj(people).SidewaysSpriteID4
                                    If picnr > 0 Then

                                        If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                                picnr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).SidewaysSpriteID4
                                            End If
                                        End If

                                        rect = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect.X = rect.X + game.Data.RuleVar(846)
                                            rect.Width = rect.Width - game.Data.RuleVar(846)
                                        End If

                                        picture = BitmapStore.GetBitmap(picnr, 0)
                                        destrec = New Rectangle(f, k + 20, rect.Width, rect.Height)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    End If

                                    'reinforcement type support icon
                                    If game.Data.RuleVar(414) > 0 Then
                                        namount = Val(game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(414)))
                                        Dim myflaglist As SimpleList

                                        myflaglist = New SimpleList

                                        ' Each row with a class number above 0 is checked against
                                        ' the type's SFTypeVar for that class. On a match, the
                                        ' small picture found by the number in column 3 and the
                                        ' text in column 2 is collected, with its pixel width as
                                        ' weight. Pictures that are not found or have zero width
                                        ' are skipped.
                                        For d = 0 To game.Data.StringListObj(namount).Length
                                            classnr = Val(game.Data.StringListObj(namount).Data(d, 0))
                                            sizey = Val(game.Data.StringListObj(namount).Data(d, 1))
                                            If classnr > 0 Then
                                                If game.Data.SFTypeObj(v).SFTypeVar(classnr) = sizey Then
                                                    t = game.Data.StringListObj(namount).Data(d, 2)
                                                    qpic = Val(game.Data.StringListObj(namount).Data(d, 3))
                                                    nf = game.Data.FindSmallPic(qpic, t)
                                                    If nf > -1 Then
                                                        apuu = BitmapStore.GetWidth(game.Data.SmallPicNr(nf), 0)
                                                        If apuu > 0 Then
                                                            myflaglist.Add(game.Data.SmallPicNr(nf), apuu, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next d

                                        ' An empty SimpleList has Counter -1, so nothing is drawn
                                        ' when no row matched.
                                        If myflaglist.Counter > -1 Then

                                            myflaglist.Sort()

                                            ' Icons sit side by side from x f + 4 at y k + 68,
                                            ' each advancing by its own width. Example: widths 16
                                            ' and 20 put the second icon at f + 20 and end at f +
                                            ' 40.
                                            nf = 4
                                            For d = 0 To myflaglist.Counter
                                                picture = BitmapStore.GetBitmap(myflaglist.Id(d), 0)
                                                DrawMod.DrawSimple(g, picture, f + nf, k + 68)
                                                nf = nf + myflaglist.Weight(d)
                                            Next
                                        End If

                                    End If


                                End If

                                ' For UsePeopleGraphics 0, only the equipment and the foreground
                                ' landscape are drawn, with no people layers.
                                If game.Data.SFTypeObj(v).UsePeopleGraphics = 0 Then
                                    picnr = game.Data.SFTypeObj(v).SidewaysSpriteID
                                    picture = BitmapStore.GetBitmap(picnr, 0)
                                    rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                    destrec = New Rectangle(f, k + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    'sideways landscape
                                    If game.Data.SFTypeObj(v).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                        'no need to add further landscape,this is done already earlier and the other cases are just for filling the missing part for other theaters
                                    ElseIf game.Data.SFTypeObj(v).Theater = 1 And game.Data.RuleVar(872) > 0 Then

                                        picnr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    Else
                                        id2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        uo = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        picnr = game.Data.LandscapeTypeObj(id2).SidewaysSPriteID3(uo)
                                        picture = BitmapStore.GetBitmap(picnr, 0)

                                        rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                        destrec = New Rectangle(f, k + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                                    End If

                                End If

                            Else
                                ' Without the layered mode, picnr is the type's picture or its
                                ' regime or people override chosen above, stretched to fill 140 by
                                ' 80.
                                picture = BitmapStore.GetBitmap(picnr, 0)
                                rect = New Rectangle(0, 0, BitmapStore.GetWidth(picnr, 0), BitmapStore.Getheight(picnr, 0))
                                destrec = New Rectangle(f, k + 20, 140, 80)
                                DrawMod.DrawSimplePart2(g, picture, rect, destrec)

                            End If

                            ' The header band covers the top 20 pixels. All sprites start at k +
                            ' 20, so the band never overlaps them.
                            DrawMod.DrawBlockGradient2(g, f, k, 140, 20, game.BradatroCol3, game.BradatroCol2)
                            ' The start colour has alpha 0, so this backdrop blends from
                            ' transparent into BradatroCol3.
                            DrawMod.DrawBlockGradient2(g, f + 88, k + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)

                            ' The frame is one pixel larger than the 140 by 100 card so it closes
                            ' on both right and bottom edges.
                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, f, k, 141, 101, -1, -1)
                            ' Str puts a leading space before non-negative numbers, which LTrim
                            ' removes before the text is measured.
                            t = "x " & LTrim(Str(qty))
                            tsize = g.MeasureString(t, game.BradatroFont16)
                            ' The quantity is right-aligned to the card's right edge. Example:
                            ' text 30 pixels wide starts at f + 110.
                            DrawTextColouredBradatro(g, t, game.BradatroFont16, CInt(f + 140 - tsize.Width), k + 82, Color.White, False)
                            ' Only full recon shows experience, offence and defence modifiers and
                            ' the airfield penalty.
                            If reconunit.x = 3 Then
                                ' GetUnitEP is taken for the whole unit, so every card that shows
                                ' EP shows the same number.
                                qpic = game.HandyFunctionsObj.GetUnitEP(selectedUnit)
                                If game.Data.SFTypeObj(game.Data.SFObj(m).Type).EP > 0 Then

                                    DrawMod.DrawBlockGradient2(g, f, k + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)
                                    DrawTextColouredBradatro(g, LTrim(Str(qpic)) & " EP", game.BradatroFont16, f + 0, k + 82, Color.White, False)

                                End If

                                ' Offence badges sit top-left and defence badges top-right. A
                                ' positive value gets an explicit plus sign, a negative one keeps
                                ' Str's minus, and zero draws no badge.
                                If game.Data.SFObj(m).OffMod > 0 Then
                                    t = "+" & LTrim(Str(game.Data.SFObj(m).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, f + 5, k + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, t, game.BradatroFont4, f + 5, k + 20, Color.White, False)
                                ElseIf game.Data.SFObj(m).OffMod < 0 Then
                                    t = LTrim(Str(game.Data.SFObj(m).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, f + 5, k + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, t, game.BradatroFont4, f + 5, k + 20, Color.White, False)
                                End If
                                If game.Data.SFObj(m).DefMod > 0 Then
                                    t = "+" & LTrim(Str(game.Data.SFObj(m).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, f + 95, k + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, t, game.BradatroFont4, f + 95, k + 20, Color.White, False)
                                ElseIf game.Data.SFObj(m).DefMod < 0 Then
                                    t = LTrim(Str(game.Data.SFObj(m).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, f + 95, k + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, t, game.BradatroFont4, f + 95, k + 20, Color.White, False)
                                End If

                                ' Only Theater 2 types get the airfield stack penalty, measured at
                                ' the unit's own hex.
                                If game.Data.SFTypeObj(game.Data.SFObj(m).Type).Theater = 2 Then
                                    If game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(selectedUnit).X, game.Data.UnitObj(selectedUnit).Y, -1) < 1 Then
                                        ' The modifier maps into 0.33 to 0.99 when below 1.
                                        ' Example: 0.5 gives 0.66 and a label of -34%; 0 gives
                                        ' 0.33 and -67%. At 1 or above, apuu stays 1 and no label
                                        ' is drawn.
                                        apuu = 0.33 + 0.66 * game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(selectedUnit).X, game.Data.UnitObj(selectedUnit).Y, -1)
                                    Else
                                        apuu = 1
                                    End If
                                    If apuu < 1 Then
                                        qpic = 0 - CInt(100 - 100 * apuu)
                                        DrawMod.DrawBlockGradient2(g, f + 10, k + 75, 41, 15, Color.DarkGreen, Color.Black)
                                        t = LTrim(Str(qpic)) & "%"
                                        DrawMod.DrawTextVic(g, t, game.BradatroFont4, f + 11, k + 73, game.VicColor1, game.VicColor1Shade)
                                    End If
                                End If

                            End If
                            ' The title is right-aligned to f + 122, leaving the space from f +
                            ' 124 for the national icon.
                            s = UCase(s)
                            tsize = g.MeasureString(s, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, CInt(f + 122 - tsize.Width), k + 5, Color.White, False)

                            ' When the people's NationalFileName is systemgraphics/trans.bmp, the
                            ' regime's national icon is used instead. A historical UsePeopleGfx
                            ' override then replaces either choice.
                            If game.Data.PeopleObj(game.Data.SFObj(m).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                nationalSprite = game.Data.RegimeObj(game.Data.UnitObj(selectedUnit).Regime).NationalIconSprite
                            Else
                                nationalSprite = game.Data.PeopleObj(game.Data.SFObj(m).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(selectedUnit).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx > -1 Then
                                    nationalSprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(selectedUnit).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If
                            picture = BitmapStore.GetBitmap(nationalSprite, 1)
                            DrawMod.DrawSimple(g, picture, f + 124, k + 3)

                            ' The click value is 99000 plus the subformation id. Passenger cards
                            ' use 9999000 plus the slot, so click handling can tell the two apart.
                            AddMouse(New Rectangle(f, k, 140, 100), "TROOPS", "Click for detailed info on selected troops", 99000 + mylist.Id(j), -1)
                        End If
                    End If
                Next j

                ' Passengers are shown only for the player's own or allied units, or when fog is
                ' off, or in round 0. This is a different test from the recon level above.
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(selectedUnit).Regime, False) Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
                    If game.Data.UnitObj(selectedUnit).PassengerCounter > -1 Then
                        For j = 0 To game.Data.UnitObj(selectedUnit).PassengerCounter
                            ' Passengers take the slots after the highest troop slot q. With no
                            ' troop drawn, q stays -1 and the first passenger takes slot 0.
                            ' Example: troops in slots 0 to 4 put three passengers in slots 5, 6
                            ' and 7. slotNr has no upper limit here, and values of 8 and above
                            ' continue the second row past the fourth column.
                            slotNr = j + q + 1
                            uo2 = game.Data.UnitObj(selectedUnit).PassengerList(j)

                            ' Passenger cards use the same grid formula as the troop cards, so a
                            ' slot number maps to the same place either way.
                            f = CInt((w - 1024) / 2) ' x location of available troops in the correct row
                            f = f + 440 + deltaX
                            If slotNr <= 3 Then
                                f = f + slotNr * 145
                                k = 5 + deltaY
                            Else
                                f = f + (slotNr - 4) * 145
                                k = 110 + deltaY
                            End If


                            DrawMod.DrawBlockGradient2(g, f, k, 140, 20, game.BradatroCol3, game.BradatroCol2)


                            DrawMod.DrawBlockGradient2(g, f + 88, k + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)

                            ' SFSelected is compared with the slot number slotNr, the same number that
                            ' the passenger click value carries.
                            If game.EditObj.SFSelected = slotNr Then
                                ' A translucent red gradient with a solid red outline marks the
                                ' selected passenger.
                                DrawMod.DrawBlockGradient2(g, f + 2, k + 22, 136, 74, Color.FromArgb(128, 255, 0, 0), Color.FromArgb(32, 255, 0, 0))
                                DrawMod.DrawRectangle(g, f + 2, k + 22, 136, 74, 255, 0, 0, 200, 2)
                            End If
                            game.CustomBitmapObj.DrawUnitBig(uo2, False, g, f + 12, k + 23, False, -1, -1, -1, False)

                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, f, k, 141, 101, -1, -1)

                            ' The lowest AP among the passenger's troops is centred on x f + 114,
                            ' the middle of the 32-pixel icon area starting at f + 98. Example:
                            ' text 12 pixels wide starts at f + 108.
                            s = LTrim(Str(game.HandyFunctionsObj.GetLowestAp(uo2, False)))
                            tsize = g.MeasureString(s, game.BradatroFont8b)
                            DrawTextColouredBradatro(g, s, game.BradatroFont8b, CInt(f + 98 + 16 - tsize.Width / 2), k + 56, Color.White, False)
                            picture = BitmapStore.GetBitmap(game.ICONAP1, 0)
                            DrawMod.DrawSimple(g, picture, f + 98, k + 32)
                            AddMouse(New Rectangle(f + 98, k + 32, 32, 36), "ACTION POINTS", "Passenger must have more then 0 AP to be unloaded outside a port.", 0, -1)

                            s = game.Data.UnitObj(uo2).Name
                            s = UCase(s)
                            ' Passenger names over 20 characters keep 18 and gain three dots,
                            ' making 21 characters.
                            If Len(s) > 20 Then
                                s = Left(s, 18) & "..."
                            End If
                            tsize = g.MeasureString(s, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, CInt(f + 122 - tsize.Width), k + 5, Color.White, False)
                            AddMouse(New Rectangle(f, k, 140, 100), "PASSENGER UNIT", "Select this unit to make the unloading button show up.", 9999000 + slotNr, -1)

                        Next j
                    End If
                End If

            Else
                ' In list view the base x omits deltaX and the lists sit at fixed y 29. The
                ' reinforcement type, people and troop lists follow 180 pixels apart.
                f = CInt((w - 1024) / 2) 'f is used for x location of available troops
                f = f + 440

                m = 0

                Dim slist5 As SimpleList
                slist5 = New SimpleList
                ' One entry is added per subformation, holding its reinforcement type, to build
                ' the first filter list.
                For j = 0 To game.Data.UnitObj(selectedUnit).SFCount
                    m = game.Data.UnitObj(selectedUnit).SFList(j)
                    v = game.Data.SFObj(m).Type
                    people = game.Data.SFObj(m).People
                    slist5.Add(game.Data.SFTypeObj(v).ReinforcementType, 1, 0, 0, 0, 0, 0, True, False)
                Next j
                ' The first row, All, carries 99999 and sits at index 0. Each type row follows at
                ' indexes 1 and up.
                rlistobj = New ListClass
                rlistobj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                Dim detailnr_found As Integer = 0
                namount = 0
                For j = 0 To slist5.Counter
                    namount += 1
                    rlistobj.add(game.Data.ReinfName(slist5.Id(j)), slist5.Id(j), "", "", "", "", -1, Nothing, -1)
                    ' detailnr_found records the row index of the current detailnr. When no row
                    ' matches, it stays 0 and All is shown selected.
                    If slist5.Id(j) = detailnr Then detailnr_found = namount
                Next j
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 10, 160, detailnr_found, game, False, "", False, True, 0, False, 50, False, OwnBitmap, f, 29, True, Nothing, 16, False, False), f, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "REINFORC.TYPE", game.BradatroFont8b, f + 7, 11, System.Drawing.Color.White, False)


                ' The people filter is built the same way, from each subformation's people and
                ' matched against detailnr3.
                slist5 = New SimpleList
                For j = 0 To game.Data.UnitObj(selectedUnit).SFCount
                    m = game.Data.UnitObj(selectedUnit).SFList(j)
                    v = game.Data.SFObj(m).Type
                    people = game.Data.SFObj(m).People
                    slist5.Add(people, 1, 0, 0, 0, 0, 0, True, False)
                Next j

                rlist3obj = New ListClass
                rlist3obj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                detailnr_found = 0
                namount = 0
                For j = 0 To slist5.Counter
                    namount += 1
                    rlist3obj.add(game.Data.PeopleObj(slist5.Id(j)).Name, slist5.Id(j), "", "", "", "", -1, Nothing, -1)
                    If slist5.Id(j) = detailnr3 Then detailnr_found = namount
                Next j

                rlist3id = AddSubPart(New ListSubPartClass(rlist3obj, 10, 160, detailnr_found, game, False, "", False, True, 0, False, 50, False, OwnBitmap, f + 180, 29, True, Nothing, 16, False, False), f + 180, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "PEOPLE", game.BradatroFont8b, f + 7 + 180, 11, System.Drawing.Color.White, False)


                slist5 = New SimpleList
                For j = 0 To game.Data.UnitObj(selectedUnit).SFCount
                    m = game.Data.UnitObj(selectedUnit).SFList(j)
                    v = game.Data.SFObj(m).Type
                    people = game.Data.SFObj(m).People

                    ' A filter value of -1 lets every entry through. Otherwise a subformation must
                    ' match both the reinforcement type and the people filter.
                    If game.Data.SFTypeObj(v).ReinforcementType = detailnr Or detailnr = -1 Then
                        If game.Data.SFObj(m).People = detailnr3 Or detailnr3 = -1 Then
                            ' Id is the position in the unit's SFList, Data1 is the quantity times
                            ' Ratio when Ratio is positive, Data2 is the subformation id and Data3 is its people. The
                            ' list rows below read them in that order.
                            slist5.Add(j, 1, If(game.Data.SFTypeObj(v).Ratio > 0, game.Data.SFObj(m).Qty * game.Data.SFTypeObj(v).Ratio, game.Data.SFObj(m).Qty), m, people, 0, 0, True, False)
                        End If
                    End If
                Next j


                rlist2obj = New ListClass

                ' Each troop row shows quantity, an x and the type name, with the people name as a
                ' second column and the type's symbol sprite. The row value is the subformation's
                ' position in SFList.
                For j = 0 To slist5.Counter
                    namount += 1
                    rlist2obj.add(slist5.Data1(j).ToString & "x " & game.Data.SFTypeObj(game.Data.SFObj(slist5.Data2(j)).Type).Name, slist5.Id(j), game.Data.PeopleObj(slist5.Data3(j)).Name, "", "", "", -1, BitmapStore.GetBitmap(game.Data.SFTypeObj(game.Data.SFObj(slist5.Data2(j)).Type).SymbolSpriteID, -1), -1)
                Next j

                detailnr_found = detailnr2Top


                ' No troop row is preselected here (-1), and detailnr2Top fills the argument that
                ' the filter lists leave at 0.
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 10, 220, -1, game, False, "", False, False, detailnr_found, True, 80, False, OwnBitmap, f + 360, 29, True, Nothing, 16, False, False), f + 360, 29, 220, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "TROOPS", game.BradatroFont8b, f + 7 + 360, 11, System.Drawing.Color.White, False)

                ' The hover hint area is 240 wide, 20 pixels wider than the 220-wide troop list.
                AddMouse(New Rectangle(f + 360, 29, 240, 176), "Troops", "Click on a troop type to get detailed information.", -1, -1)

            End If
        End If
    End Sub

End Class
