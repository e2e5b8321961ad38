' Draws the hex-information panel for the selected map hex into the supplied Graphics and
' registers its interactive parts as sub-parts of the window. The left area shows a scaled preview
' of the hex, its landscape name and its location type (or "Hex") with coordinates. Two tab
' buttons on the right edge switch currentView4: view 1 builds a scrollable fire-log list from a
' rule-selected string list, and view 0 paints six fixed-width boxes, each holding a single row.
' Several editor display settings are changed just for the preview and then restored.
Option Strict Off
Option Explicit On

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub DrawHexInfo1280(ByVal g As Graphics)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim i1 As Integer
        Dim i2 As Boolean
        Dim h As Integer
        Dim hexBitmap As Bitmap
        Dim RedrawFlag As Boolean
        Dim HelpPosX As Integer
        Dim HelpWidth1 As Integer
        Dim HelpWidth As Integer
        Dim HelpHeigh As Integer
        Dim st As String
        Dim LocID As Integer
        Dim ListID As Integer
        Dim ListObj As ListClass
        Dim j1 As Integer
        Dim VerticalMinFlag As Boolean
        Dim BoxStep As Integer
        Dim SolidFlag As Boolean
        Dim objsize As SizeF
        Dim ListSubPartObj As ListSubPartClass
        Dim tmpSize As Bitmap
        Dim SPR1 As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim a4 As Integer
        Dim a5 As String
        Dim a6 As String
        Dim a7 As Integer
        Dim hd As Boolean
        Dim cc As String
        Dim sx1 As String
        Dim logRound As Integer
        Dim logTurn As Integer
        Dim hideEntry As Boolean
        Dim heading2 As Boolean

        objsize = New SizeF

        LocID = -1
        SPR1 = -1

        RedrawFlag = True

        ' When SelectX is -1 the method returns before anything is drawn or registered, including
        ' the tab buttons.
        If game.SelectX = -1 Then Exit Sub
        h = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType

        ' This check must come before LandscapeTypeObj(h) is indexed further down, because -1 is
        ' not a valid index.
        If h = -1 Then
            'Wenn einfach kein LandscapeType vorliegt => Raus
            Exit Sub
        End If

        ' SPR1 keeps the location's type so the location-type name can be shown in the title
        ' later. It stays -1 when the hex has no location.
        LocID = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location
        If LocID > -1 Then
            SPR1 = game.Data.LocObj(LocID).Type
        End If

        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            RedrawFlag = False
        End If

        SolidFlag = True
        VerticalMinFlag = False

        HelpPosX = CInt((w - 1280) / 2)
        ' The tab buttons are 50 pixels wide, and their x is w - 51 + 1 = w - 50, so their right
        ' edge lines up with the window width w.
        HelpPosX = w - 51
        HelpPosX += 1

        VerticalMinFlag = False
        SolidFlag = True

        ' VerticalMinFlag is true only on the button for the view currently shown, so each
        ' button's look depends on currentView4.
        If currentView4 = 0 Then
            VerticalMinFlag = True
        End If

        ' The Stat tab sits at y 2 and the Fire tab at y 106, each 106 pixels tall, so they stack
        ' with no gap.
        Me.midTab5 = AddSubPart(New TextButtonPartClass2(1, "Stat", 50, "Click to view Hex statistical details",
                                                     BackBitmap, HelpPosX, 2, Not SolidFlag, VerticalMinFlag, 106, 15,
                                                     Nothing), HelpPosX, 2, 50, 106, 1)

        VerticalMinFlag = False
        SolidFlag = True

        If currentView4 = 1 Then
            VerticalMinFlag = True
        End If

        Me.midTab6 = AddSubPart(New TextButtonPartClass2(1, "Fire", 50, "Click to view Fire List details",
                                                     BackBitmap, HelpPosX, 106, Not SolidFlag, VerticalMinFlag, 106, 15,
                                                     Nothing), HelpPosX, 106, 50, 106, 1)


        'Für alle 1280
        'HEX
        HelpPosX = 0

        ' The preview block starts at x 33. The gradient is drawn at x 53 and the frame at the
        ' same spot but one pixel larger, 380x205.
        HelpPosX += 33

        DrawBlockGradient2(g, HelpPosX + 20, 5, 379, 204, game.BradatroCol1, game.BradatroCol2)

        DrawFrame(OwnBitmap, BackBitmap, g, HelpPosX + 20, 5, 380, 205, -1, -1)

        ' Six EditObj display settings are saved, overwritten with fixed values for the DrawHex
        ' call, and then restored. This keeps the shared editor state unchanged for the rest of
        ' the program. Each saved value must be written back after DrawHex and before the method
        ' continues.
        i1 = game.EditObj.HideUnit
        game.EditObj.HideUnit = 0

        i2 = game.EditObj.HexRasterOn
        game.EditObj.HexRasterOn = False

        a1 = game.EditObj.OrderType
        game.EditObj.OrderType = 0

        a2 = game.EditObj.udsUnitOrderMode
        game.EditObj.udsUnitOrderMode = 0

        hd = game.EditObj.HideDetail
        game.EditObj.HideDetail = True
        Dim ab As Boolean
        ab = game.EditObj.HideAS
        game.EditObj.HideAS = True

        hexBitmap = game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, True, True, False,
                                                   Nothing, 0, 0, 0, 1, False, True, False, Nothing, False) 'Hex ohne linke seitenpanel
        ' The hex bitmap is scaled into a 192x148 box at x 63. Both title lines are centred at x
        ' 63 + 96 = 159, which is the centre of that box.
        DrawScaled(g, hexBitmap, HelpPosX + 30, 53, 192, 148, True)

        game.EditObj.HideUnit = i1
        game.EditObj.HexRasterOn = i2

        game.EditObj.OrderType = a1
        game.EditObj.udsUnitOrderMode = a2

        game.EditObj.HideDetail = hd
        game.EditObj.HideAS = ab

        'Terrain
        st = game.Data.LandscapeTypeObj(h).Name

        DrawTextColouredBradatroCenter(g, st, game.BradatroFont8b, HelpPosX + 30 + 96, 14, Color.White, False)

        If LocID > -1 Then
            st = game.Data.LocTypeObj(SPR1).Name
        Else
            st = "Hex"
        End If

        ' For example, a hex with no location at column 12, row 7 gets the title "Hex (12,7)".
        st += " (" + game.SelectX.ToString() + "," + game.SelectY.ToString() + ")"

        DrawTextColouredBradatroCenter(g, st, game.BradatroFont13, HelpPosX + 30 + 96, 34, Color.White, False)


        'Fire list
        HelpPosX = 450

        If currentView4 = 1 Then
            DrawTextColouredBradatro(g, "FIRE LOG ENTRIES", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            ' The list starts at x 450 and is ScreenWidth - 520 wide, so it ends 70 pixels before
            ' the screen's right edge. For example, at 1920 it is 1400 wide.
            HelpWidth1 = game.ScreenWidth - 520

            ' The rule variable is read as a number and turned into a string-list index. A
            ' negative index means no list was found.
            ListID = Val(game.Data.RuleVar(485))
            ListID = game.HandyFunctionsObj.GetStringListByID(ListID)

            ' The list is kept in the rlist6obj field and registered through rlist6id, so it stays
            ' live as a sub-part. The movement boxes below, by contrast, are painted once and then
            ' thrown away.
            rlist6obj = New ListClass

            If ListID < 0 Then
                ' A single "Placeholder" row is added when there is no source list, so the list
                ' part is never built from an empty list.
                rlist6obj.add("Placeholder", -1, "", "", "", "", -1, Nothing, -1)
            Else

                ' Row columns used: 0 = turn that must match game.Data.Turn; 1 and 2 = hex X and
                ' Y; 3 = kind (1 source, 2 target); 4 = firing regime; 5 = other regime; 7 =
                ' round; 8 = turn the fire happened; 9 = text. Only rows for the selected hex and
                ' the current turn get past the three nested checks.
                For j1 = 0 To game.Data.StringListObj(ListID).Length
                    b = Val(game.Data.StringListObj(ListID).Data(j1, 1))
                    If b = game.SelectX Then
                        c = Val(game.Data.StringListObj(ListID).Data(j1, 2))
                        If c = game.SelectY Then
                            a = Val(game.Data.StringListObj(ListID).Data(j1, 0))
                            If a = game.Data.Turn Then
                                a7 = Val(game.Data.StringListObj(ListID).Data(j1, 3))
                                a3 = Val(game.Data.StringListObj(ListID).Data(j1, 4))
                                a4 = Val(game.Data.StringListObj(ListID).Data(j1, 5))
                                logRound = Val(game.Data.StringListObj(ListID).Data(j1, 7))
                                logTurn = Val(game.Data.StringListObj(ListID).Data(j1, 8))
                                a5 = game.Data.StringListObj(ListID).Data(j1, 9)

                                a6 = game.Data.RegimeObj(a3).Name
                                sx1 = game.Data.RegimeObj(a4).Name

                                heading2 = False 'EVENTUELLE ÜBERSCHRIFT 

                                ' An entry is labelled "This turn" only when both its round and
                                ' its turn equal the current ones. Any other entry is labelled
                                ' "Previous turn".
                                If logRound = game.Data.Round And logTurn = game.Data.Turn Then
                                    heading2 = True
                                End If

                                cc = ""

                                ' "OUR" means the firing regime in column 4 is the one whose turn
                                ' it is now.
                                If a3 = game.Data.Turn Then
                                    cc = "OUR"
                                Else
                                    cc = "ENEMY"
                                End If

                                hideEntry = False 'WENN EIGENE ANZEIGEN DES HEXES

                                ' The fire is called Ranged when the firing regime is the one that
                                ' logged the turn, and Intercept otherwise. For example, column 4
                                ' = 2 and column 8 = 2 gives "Ranged", while column 4 = 3 and
                                ' column 8 = 2 gives "Intercept".
                                If a7 = 1 Then
                                    If a3 = logTurn Then
                                        st = "Hex is Source of " + cc + " Ranged Fire: " + a5
                                    Else
                                        st = "Hex is Source of " + cc + " Intercept Fire: " + a5
                                    End If
                                ElseIf a7 = 2 Then
                                    If a3 = logTurn Then
                                        st = "Hex is Target of " + cc + " Ranged Fire: " + a5
                                    Else
                                        st = "Hex is Target of " + cc + " Intercept Fire: " + a5
                                    End If
                                End If

                                If heading2 Then
                                    st = "This turn: " + st
                                Else
                                    st = "Previous turn: " + st
                                End If

                                ' Entries from this turn fired by our own regime are left out, so
                                ' only enemy fire and older entries appear. For example, regime 2
                                ' firing in the current round and turn produces "This turn: Hex is
                                ' Source of OUR Ranged Fire: …", and that line is hidden.
                                If heading2 And cc = "OUR" Then
                                    hideEntry = True
                                End If

                                If Not hideEntry Then
                                    rlist6obj.add(st, -1, "", "", "", "", -1, Nothing, -1)
                                End If
                            End If
                        End If
                    End If
                Next

            End If

            rlist6id = AddSubPart(New ListSubPartClass(rlist6obj, 8, HelpWidth1, -1, game, False, "", False, False, 0, True, 350, False,
                                                   OwnBitmap, HelpPosX, 29, True, game.BradatroFont4, 20, False, False), HelpPosX, 29, HelpWidth1, 180, 0)

        End If

        'Movement list
        If currentView4 = 0 Then

            ' Each box gets one sixth of the width right of x 450, minus 10. The leftover width
            ' then sets the gap between boxes. At ScreenWidth 1920: (1920 - 450) / 6 = 245, minus
            ' 10 = 235. That is at least 200, so the gap is 30 and the width becomes 210. At 1280
            ' the width is 128, which matches no branch, so the gap stays 5.
            HelpWidth = CInt((game.ScreenWidth - 450) / 6)
            HelpHeigh = 5
            HelpWidth -= 10

            If HelpWidth >= 200 Then
                HelpHeigh = 30
                HelpWidth -= 25
            ElseIf HelpWidth >= 180 Then
                HelpHeigh = 20
                HelpWidth -= 15
            ElseIf HelpWidth >= 160 Then
                HelpHeigh = 10
                HelpWidth -= 5
            End If

            BoxStep = 60

            ' Widths over 230 add a third of the excess to the row step. At ScreenWidth 2560 the
            ' width is 317, so BoxStep = 60 + CInt(87 / 3) = 89. Widths of 230 or less keep the
            ' step at 60.
            If HelpWidth > 230 Then
                BoxStep += CInt((HelpWidth - 230) / 3)
            End If

            ListObj = New ListClass

            DrawTextColouredBradatro(g, "LT MOVE", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            ' Each box is painted to a bitmap, copied onto g at y 29 and then disposed. It is
            ' never added with AddSubPart, so it does not take clicks.
            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)

            ' The next box starts at the previous box's width plus the gap. With the 1920 values,
            ' the boxes begin at x 450, 690, 930 and so on.
            HelpPosX = HelpPosX + HelpWidth + HelpHeigh
            ListSubPartObj.Dispose()


            ListObj = New ListClass

            DrawTextColouredBradatro(g, "LT COMBAT", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)

            HelpPosX = HelpPosX + HelpWidth + HelpHeigh
            ListSubPartObj.Dispose()


            ListObj = New ListClass

            DrawTextColouredBradatro(g, "LT ENTRECH", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)

            HelpPosX = HelpPosX + HelpWidth + HelpHeigh
            ListSubPartObj.Dispose()


            ListObj = New ListClass

            DrawTextColouredBradatro(g, "RIVER MOVE", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)

            HelpPosX = HelpPosX + HelpWidth + HelpHeigh
            ListSubPartObj.Dispose()


            ListObj = New ListClass

            DrawTextColouredBradatro(g, "RIVER COMBAT", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)

            HelpPosX = HelpPosX + HelpWidth + HelpHeigh
            ListSubPartObj.Dispose()


            ListObj = New ListClass

            DrawTextColouredBradatro(g, "ROAD MOVE", game.BradatroFont8b, HelpPosX + 7, 11, Color.White, False)

            st = "..."
            ListObj.add("Placeholder", -1, st, "", "", "", -1, Nothing, -1)

            ListSubPartObj = New ListSubPartClass(ListObj, 10, HelpWidth, -1, game, False, "", False, False, 0, True, BoxStep, False,
                                                       OwnBitmap, HelpPosX, 29, True, Nothing, 16, False, False)

            tmpSize = ListSubPartObj.Paint()
            DrawSimple(g, tmpSize, HelpPosX, 29)
            ' The sixth box is the last one, so HelpPosX is not advanced after it.
            ListSubPartObj.Dispose()
        End If

    End Sub


End Class
