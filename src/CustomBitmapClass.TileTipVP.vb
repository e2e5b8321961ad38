' Draws a victory-point status strip and builds its explanatory text for a two-regime game. It
' reads the two regimes and their thresholds from the "VR Basic Lib" library variables. It then
' combines hex VP with an optional casualty bonus into regimeA's score. It draws a proportional
' bar with four threshold markers, the regime icon and the score. The kill and hex totals are
' computed only while game.EditObj.resourceVpCacheSet is False, and the method clears that flag
' both at entry and at exit.
Option Strict Off
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing
Imports SharpDX.Direct2D1
Imports System.Math
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Paints the VP strip onto g over the normal tile-tip drawing. It returns early without
    ''' drawing the bar if the regimes are unusable or the map holds no VP.
    ''' </summary>
    Public Sub TileTipDC5DrawVP(ByRef g As Graphics)

        'show VP tips, both Major, Minor, and draw
        'on top of the normal draw

        game.EditObj.resourceVpCacheSet = False


        Dim i As Integer
        Dim vp As Integer

        Dim barWidth As Integer

        Dim innerColor As Color
        Dim outerColor As Color
        Dim x As Integer
        Dim y As Integer
        Dim outerColorA As Color

        Dim barHeight As Integer
        Dim barWidth2 As Integer

        Dim text3 As String

        Dim topText As String
        Dim aaName As String

        'draw prestige bar
        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0), New Rectangle(0, 0, 25, 25), New Rectangle(x + 0, y, 25, 25), 0.75, 0.75, 0.75, 1.0F)
        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0), New Rectangle(25, 0, 25, 25), New Rectangle(x + 25, y, 290, 25), 0.75, 0.75, 0.75, 1.0F)
        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0), New Rectangle(50, 0, 25, 25), New Rectangle(x + 315, y, 25, 25), 0.75, 0.75, 0.75, 1.0F)

        Dim regimeAvaVarA As Integer
        Dim regimeAvaVarB As Integer
        ' Each library variable read falls back to a default when FindLibVar returns -1. Regimes
        ' and thresholds default to -1, while the divider and last round default to 0.
        regimeAvaVarA = game.Data.FindLibVar("VictoryRegimeA", "VR Basic Lib")
        Dim regimeA As Integer = -1
        If regimeAvaVarA > -1 Then
            regimeA = game.Data.LibVarObj(regimeAvaVarA).value
        End If
        regimeAvaVarB = game.Data.FindLibVar("VictoryRegimeB", "VR Basic Lib")
        Dim regimeB As Integer = -1
        If regimeAvaVarB > -1 Then
            regimeB = game.Data.LibVarObj(regimeAvaVarB).value
        End If

        ' Drawing continues only when both regime indexes are non-negative and at least one is
        ' above zero. For example, A=0 with B=2 proceeds, but A=0 with B=0 or A=-1 exits.
        If (regimeA <= 0 And regimeB <= 0) Or regimeA < 0 Or regimeB < 0 Then Exit Sub

        Dim majorA As Integer
        Dim minorA As Integer
        Dim majorB As Integer
        Dim minorB As Integer
        Dim casualtyDivider As Integer
        Dim tempInt As Integer
        Dim lastRound As Integer

        tempInt = game.Data.FindLibVar("VictoryMajorA", "VR Basic Lib")
        majorA = -1
        If tempInt > -1 Then
            majorA = game.Data.LibVarObj(tempInt).value
        End If
        tempInt = game.Data.FindLibVar("VictoryMinorA", "VR Basic Lib")
        minorA = -1
        If tempInt > -1 Then
            minorA = game.Data.LibVarObj(tempInt).value
        End If
        tempInt = game.Data.FindLibVar("VictoryMajorB", "VR Basic Lib")
        majorB = -1
        If tempInt > -1 Then
            majorB = game.Data.LibVarObj(tempInt).value
        End If
        tempInt = game.Data.FindLibVar("VictoryMinorB", "VR Basic Lib")
        minorB = -1
        If tempInt > -1 Then
            minorB = game.Data.LibVarObj(tempInt).value
        End If

        tempInt = game.Data.FindLibVar("VictoryCasualtyDivider", "VR Basic Lib")
        casualtyDivider = 0
        If tempInt > -1 Then
            casualtyDivider = game.Data.LibVarObj(tempInt).value
        End If

        tempInt = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
        lastRound = 0
        If tempInt > -1 Then
            lastRound = game.Data.LibVarObj(tempInt).value
        End If

        Dim regimeKills1 As Integer
        Dim regimeKills2 As Integer


        ' The flag was cleared at entry, so the kill counts are recomputed here. Each side's count
        ' is scaled by the opponent's casualtyModifier percentage when that value is positive. For
        ' example, 150 kills with a modifier of 80 gives CInt(150*0.8)=120.
        If game.EditObj.resourceVpCacheSet = False Then
            'below checks if regime has a factor that represents how much victory points it gives to enemy when destroyed
            Dim tempCasModifier As Integer


            'set regimeKills1
            regimeKills1 = game.EventRelatedObj.CheckRegimeKills(regimeA, -1, -1, 1)
            'casualty modifier
            tempCasModifier = Val(game.EventRelatedObj.CheckLibVarRegime(regimeB, "VR Basic Lib", "casualtyModifier", 0))
            If tempCasModifier > 0 Then
                regimeKills1 = CInt(regimeKills1 * (tempCasModifier / 100))
            End If

            'set regimeKills2
            regimeKills2 = game.EventRelatedObj.CheckRegimeKills(regimeB, -1, -1, 1)
            'casualty modifier
            tempCasModifier = Val(game.EventRelatedObj.CheckLibVarRegime(regimeA, "VR Basic Lib", "casualtyModifier", 0))
            If tempCasModifier > 0 Then
                regimeKills2 = CInt(regimeKills2 * (tempCasModifier / 100))
            End If

        End If

        Dim regimeKillVp As Integer

        ' A positive difference favours regimeA, because regimeKills1 comes from regimeA's count
        ' and regimeKills2 from regimeB's.
        regimeKillVp = regimeKills1 - regimeKills2


        Dim regimeKillVpLegacy As Integer
        regimeKillVpLegacy = 0
        ' Casualty VP only counts when a divider above zero is configured. Otherwise
        ' regimeKillVpLegacy stays 0 and the score is pure hex VP. Int floors toward negative
        ' infinity, so -25/10 gives -3 while 25/10 gives 2.
        If casualtyDivider > 0 Then
            regimeKillVp = CInt(Int(regimeKillVp / casualtyDivider))
            regimeKillVpLegacy = regimeKillVp
        End If

        'figure out how many VPs/avaliable hexes is on the map
        Dim y2 As Integer
        Dim x2 As Integer


        vp = 0
        Dim isRegimeAVp As Integer = 0

        ' Scans every hex with both bounds inclusive. vp is the map-wide VP total, and isRegimeAVp
        ' sums only the VP of hexes whose Regime equals regimeA.
        If Not game.EditObj.resourceVpCacheSet Then
            For x2 = 0 To game.Data.MapObj(0).MapWidth
                For y2 = 0 To game.Data.MapObj(0).MapHeight
                    vp += game.Data.MapObj(0).HexObj(x2, y2).VP

                    If regimeA = game.Data.MapObj(0).HexObj(x2, y2).Regime Then
                        isRegimeAVp += game.Data.MapObj(0).HexObj(x2, y2).VP
                    End If

                Next y2
            Next x2
        End If

        '-------------------------
        If vp < 1 Then
            Exit Sub
        End If


        Dim paintRegimeVp As Integer
        ' Keeps the pure hex VP for the "(hex VP=...)" text before the casualty adjustment is
        ' added to the score.
        paintRegimeVp = isRegimeAVp
        isRegimeAVp = isRegimeAVp + regimeKillVpLegacy


        x = 18
        y = 8

        barWidth2 = 300
        barHeight = 7

        outerColorA = Color.FromArgb(255, 100, 100, 100)

        innerColor = Color.FromArgb(255, 140, 140, 140)


        ' Draws the background track as a 300x7 block at (18,8) with a 1-pixel gray border. The
        ' fill below starts one pixel in at (19,9), is 5 high and is at most 298 wide, so it stays
        ' inside the border.
        DrawMod.DrawBlock(g, x, y, barWidth2, barHeight, outerColorA.R, outerColorA.G, outerColorA.B, outerColorA.A)
        DrawMod.DrawRectangle(g, x, y, barWidth2, barHeight, innerColor.R, innerColor.G, innerColor.B, innerColor.A, 1)

        Dim prestigeBarColor As Color

        x = 19
        y = 9

        ' The fill width is the share of all map VP held by regimeA. For example, 120 of 200 VP
        ' gives Floor(298*120/200)=178 pixels.
        barWidth = CInt(Floor(298 * isRegimeAVp / vp))


        barHeight = 5




        Dim vpLevel As Integer
        vpLevel = 0

        'MAIN COLOUR (BASED ON VP LEVELS)

        If game.Data.Turn = regimeA Then
            If isRegimeAVp >= majorA Then
                prestigeBarColor = Color.GreenYellow
                vpLevel = 1
            ElseIf isRegimeAVp >= minorA Then
                prestigeBarColor = Color.Yellow
                vpLevel = 2
            ElseIf isRegimeAVp > minorB Then
                prestigeBarColor = Color.LightBlue
                vpLevel = 3
            ElseIf isRegimeAVp > majorB Then
                prestigeBarColor = Color.Orange
                vpLevel = 4
            Else
                prestigeBarColor = Color.Red
                vpLevel = 5
            End If
        Else
            If isRegimeAVp >= majorA Then
                prestigeBarColor = Color.Red
                vpLevel = 1
            ElseIf isRegimeAVp >= minorA Then
                prestigeBarColor = Color.Orange
                vpLevel = 2
            ElseIf isRegimeAVp > minorB Then
                prestigeBarColor = Color.LightBlue
                vpLevel = 3
            ElseIf isRegimeAVp > majorB Then
                prestigeBarColor = Color.Yellow
                vpLevel = 4
            Else
                prestigeBarColor = Color.GreenYellow
                vpLevel = 5
            End If
        End If
        ' The fill always uses light gray darkened by 35, so the level chosen above only feeds
        ' vpLevel, which drives the marker highlights and the result text.
        prestigeBarColor = Color.LightGray
        prestigeBarColor = DrawMod.LightenColor(prestigeBarColor, -35)


        Dim barDarkColor As Color = prestigeBarColor
        ' Halves each channel to get the dark start of the gradient, so the fill shades from half
        ' brightness to the full bar colour.
        barDarkColor = Color.FromArgb(255, CInt(prestigeBarColor.R * 0.5), CInt(prestigeBarColor.G * 0.5), CInt(prestigeBarColor.B * 0.5))


        DrawMod.DrawBlockGradient(g, x, y, barWidth, barHeight, barDarkColor, prestigeBarColor)

        innerColor = Color.FromArgb(255, 140, 140, 140)

        'MAJOR A---------
        If majorA > 0 Then
            If vpLevel = 1 Then
                outerColor = Color.GreenYellow
                If game.Data.Turn = regimeB Then
                    outerColor = Color.Red
                End If
                innerColor = outerColor
                outerColor = DrawMod.LightenColor(outerColor, -40)
            ElseIf majorA < isRegimeAVp Then
                outerColor = Color.FromArgb(120, 120, 120, 120)
            Else
                outerColor = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        ' Places a 4x11 marker centred on the threshold's share of the 300-pixel track. For
        ' example, majorA=60 of vp=200 gives 10+90-2=98.
        x = 10 + CInt(Floor(300 * majorA / vp)) - 2

        y = 6
        barWidth = 4
        barHeight = 11
        outerColorA = outerColor


        DrawMod.DrawBlock(g, x, y, barWidth, barHeight, outerColorA.R, outerColorA.G, outerColorA.B, outerColorA.A)
        DrawMod.DrawRectangle(g, x, y, barWidth, barHeight, innerColor.R, innerColor.G, innerColor.B, innerColor.A, 1)

        '---------------

        'MINOR A--------
        Dim x2Bak As Integer
        ' Remembers the previous marker's x so the next marker can be kept to its left.
        x2Bak = x


        innerColor = Color.FromArgb(255, 140, 140, 140)

        If minorA > 0 Then

            If vpLevel = 2 Then
                outerColor = Color.Yellow
                If game.Data.Turn = regimeB Then
                    outerColor = Color.Orange
                End If

                innerColor = outerColor
                outerColor = DrawMod.LightenColor(outerColor, -40)
            ElseIf minorA < isRegimeAVp Then
                outerColor = Color.FromArgb(120, 120, 120, 120)
            Else
                outerColor = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        x = 10 + CInt(Floor(300 * minorA / vp)) - 2
        ' Forces each marker at least 4 pixels left of the one before, so the order is majorA,
        ' minorA, minorB, majorB from right to left even if the thresholds are close or inverted.
        ' For example, minorA giving 96 after majorA at 98 is clamped to 94.
        If x > (x2Bak - 4) Then
            x = x2Bak - 4
        End If

        y = 6
        barWidth = 4
        barHeight = 11
        outerColorA = outerColor
        DrawMod.DrawBlock(g, x, y, barWidth, barHeight, outerColorA.R, outerColorA.G, outerColorA.B, outerColorA.A)
        DrawMod.DrawRectangle(g, x, y, barWidth, barHeight, innerColor.R, innerColor.G, innerColor.B, innerColor.A, 1)

        '---------------

        'MINOR B--------
        x2Bak = x
        innerColor = Color.FromArgb(255, 140, 140, 140)

        If minorB > 0 Then

            If vpLevel = 4 Then
                outerColor = Color.Orange
                If game.Data.Turn = regimeB Then
                    outerColor = Color.Yellow
                End If
                innerColor = outerColor
                outerColor = DrawMod.LightenColor(outerColor, -40)
            ElseIf minorB < isRegimeAVp Then
                outerColor = Color.FromArgb(120, 120, 120, 120)
            Else
                outerColor = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        ' Same placement and clamping as for minorA, now measured against minorA's final x.
        x = 10 + CInt(Floor(300 * minorB / vp)) - 2
        If x > (x2Bak - 4) Then
            x = x2Bak - 4
        End If


        y = 6
        barWidth = 4
        barHeight = 11
        outerColorA = outerColor
        DrawMod.DrawBlock(g, x, y, barWidth, barHeight, outerColorA.R, outerColorA.G, outerColorA.B, outerColorA.A)
        DrawMod.DrawRectangle(g, x, y, barWidth, barHeight, innerColor.R, innerColor.G, innerColor.B, innerColor.A, 1)

        '---------------

        'MAJOR B--------
        x2Bak = x
        innerColor = Color.FromArgb(255, 140, 140, 140)
        If majorB > 0 Then

            If vpLevel = 5 Then
                outerColor = Color.Red
                If game.Data.Turn = regimeB Then
                    outerColor = Color.GreenYellow
                End If

                innerColor = outerColor
                outerColor = DrawMod.LightenColor(outerColor, -40)
                'ignore these as they are not met in current vp, regardless of turn
            ElseIf minorB < isRegimeAVp Then
                outerColor = Color.FromArgb(120, 120, 120, 120)
            Else
                outerColor = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        ' Same placement and clamping again, measured against minorB's final x. This makes majorB
        ' the leftmost marker.
        x = 10 + CInt(Floor(300 * majorB / vp)) - 2
        If x > (x2Bak - 4) Then
            x = x2Bak - 4
        End If
        y = 6
        barWidth = 4
        barHeight = 11
        outerColorA = outerColor
        DrawMod.DrawBlock(g, x, y, barWidth, barHeight, outerColorA.R, outerColorA.G, outerColorA.B, outerColorA.A)
        DrawMod.DrawRectangle(g, x, y, barWidth, barHeight, innerColor.R, innerColor.G, innerColor.B, innerColor.A, 1)

        '---------------

        x = 0
        y = 0

        barWidth = 335
        barHeight = 25
        topText = ""
        ' Builds the tooltip text, noting a casualty adjustment only when it is non-zero. The sign
        ' is written out explicitly for a positive adjustment.
        aaName = game.Data.RegimeObj(regimeA).Name & " has " & isRegimeAVp.ToString & " VP. "

        If regimeKillVpLegacy < 0 Then
            aaName += "Was modified with " & regimeKillVpLegacy.ToString & " VP for excess losses. (hex VP=" & paintRegimeVp.ToString & ")"

        ElseIf regimeKillVpLegacy > 0 Then
            aaName += "Was modified with +" & regimeKillVpLegacy.ToString & " VP for good loss ratio. (hex VP=" & paintRegimeVp.ToString & ")"

        End If


        aaName += ControlChars.NewLine & ControlChars.NewLine

        ' topText gets a short version of the same result. Levels 1 and 2 name regimeA, and levels
        ' 4 and 5 name regimeB.
        If vpLevel = 1 Then
            aaName = aaName & "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Major Victory' "
            topText = game.Data.RegimeObj(regimeA).Name & " Major Victory"
        ElseIf vpLevel = 2 Then
            aaName = aaName & "That means current VP results in '" & game.Data.RegimeObj(regimeA).Name & " Minor Victory' "
            topText = game.Data.RegimeObj(regimeA).Name & " Minor Victory"
        ElseIf vpLevel = 3 Then
            aaName = aaName & "That means current VP results in 'Draw' "
            topText = "Draw"
        ElseIf vpLevel = 4 Then
            aaName = aaName & "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Minor Victory' "
            topText = game.Data.RegimeObj(regimeB).Name & " Minor Victory"
        ElseIf vpLevel = 5 Then
            aaName = aaName & "That means current VP results in '" & game.Data.RegimeObj(regimeB).Name & " Major Victory' "
            topText = game.Data.RegimeObj(regimeB).Name & " Major Victory"
        End If

        Dim victoryEndDate As String
        victoryEndDate = ""
        ' The end date is only computed when AlternateRound2 is not negative. Otherwise
        ' victoryEndDate stays empty in the text.
        If game.Data.AlternateRound2 > -1 Then
            'show victory end date
            Dim endDate As Date = Nothing
            endDate = endDate.AddYears(game.Data.StartData.Year - 1)
            endDate = endDate.AddMonths(game.Data.StartData.Month - 1)
            endDate = endDate.AddDays(game.Data.StartData.Day - 1)
            endDate = endDate.AddHours(game.Data.StartData.Hour)

            ' Treats AlternateRound2 as hours per round, because this TimeSpan constructor takes
            ' days, hours, minutes and seconds. For example, lastRound=11 with 24 hours per round
            ' adds 240 hours, or 10 days.
            Dim durationSpan As TimeSpan = New TimeSpan(0, (lastRound - 1) * game.Data.AlternateRound2, 0, 0)

            endDate = endDate.Add(durationSpan)

            ' Str puts a leading space before positive numbers, which Trim removes. The result
            ' reads like "5.Mar 1942 6:00", using the first three letters of the month name from
            ' GetMonth.
            victoryEndDate = Trim(Str(endDate.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(endDate.Month), 3) & " " & Trim(Str(endDate.Year)) & " " & Trim(Str(endDate.Hour)) & ":00"
        End If

        ' A decided or drawn game replaces the whole text, keeping only the score and its casualty
        ' share. When the legacy value is non-zero it equals regimeKillVp, so either value gives
        ' the same number.
        If game.Data.Winner > -1 Then
            topText = "Game won by " & game.Data.RegimeObj(game.Data.Winner).Name
            aaName = game.Data.RegimeObj(regimeA).Name & " currently has " & isRegimeAVp.ToString & " VP. "
            If regimeKillVpLegacy > 0 Then
                aaName += ControlChars.NewLine & "Which includes +" & regimeKillVp.ToString & " VP for casualty ratio. (hex VP=" & paintRegimeVp.ToString & ")"

            End If

            If regimeKillVpLegacy < 0 Then
                aaName += ControlChars.NewLine & "Which includes " & regimeKillVp.ToString & " VP for casualty ratio. (hex VP=" & paintRegimeVp.ToString & ")"

            End If

        ElseIf game.Data.PbemDrawGame > 0 Then
            topText = "Game was a draw"

            aaName = game.Data.RegimeObj(regimeA).Name & " currently has " & isRegimeAVp.ToString & " VP. "
            If regimeKillVpLegacy > 0 Then
                aaName += ControlChars.NewLine & "Which includes +" & regimeKillVp.ToString & " VP for casualty ratio. (hex VP=" & paintRegimeVp.ToString & ")"

            End If

            If regimeKillVpLegacy < 0 Then
                aaName += ControlChars.NewLine & "Which includes " & regimeKillVp.ToString & " VP for casualty ratio. (hex VP=" & paintRegimeVp.ToString & ")"

            End If

        Else
            ' Counts the current round as still to play. For example, lastRound=20 at round 18
            ' gives 3 rounds, and nothing is appended once the count reaches zero.
            i = lastRound + 1 - game.Data.Round

            If i > 0 Then
                topText = topText & " in " & i.ToString() & " rounds"
            End If

            aaName += ControlChars.NewLine & "when game ends after the last round on " & victoryEndDate & "." & ControlChars.NewLine & "(round " & lastRound.ToString & ")."
            aaName = aaName + ControlChars.NewLine
            aaName = aaName + ControlChars.NewLine

            ' The colour legend follows the same turn-based mirroring as the markers and bar
            ' levels, so the words here match what the viewing side sees.
            If regimeA = game.Data.Turn Then
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (GREEN)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (YELLOW)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (ORANGE)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (RED)" & ControlChars.NewLine
            Else
                'switch legend as the victory points are computed from the other unit's POV
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regimeA).Name & " Victory. (RED)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regimeA).Name & " Victory. (ORANGE)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & minorB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regimeB).Name & " Victory. (YELLOW)" & ControlChars.NewLine
                aaName = aaName & "If " & game.Data.RegimeObj(regimeA).Name & " has " & majorB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regimeB).Name & " Victory. (GREEN)" & ControlChars.NewLine
            End If
        End If

        ' Draws the national icon at (5,4) inside the frame, then the score beside it.
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.RegimeObj(regimeA).NationalIconSprite, 1), x + 5, y + 4)


        text3 = isRegimeAVp.ToString
        Dim size As SizeF
        size = g.MeasureString(text3, game.MarcFont3)
        ' Draws the score first in black one pixel down and right, then in white on top, which
        ' gives a drop-shadow effect.
        DrawMod.DrawTextColouredNicely(g, text3, game.MarcFont3, x + 18 + 1, y + 0 + 1, Color.Black, 1)
        DrawMod.DrawTextColouredNicely(g, text3, game.MarcFont3, x + 18, y + 0, Color.White, 1)


        ' Clears the flag on exit as well, so the next call recomputes the kill and hex totals.
        game.EditObj.resourceVpCacheSet = False

    End Sub

End Class
