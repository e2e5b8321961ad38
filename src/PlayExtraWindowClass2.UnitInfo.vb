' Draws the unit information panel for one unit in a play window and builds the tab buttons for
' the 1280-wide layout. DrawUnitInfo either hands off to DrawUnitInfo1280 or paints a framed
' 300x100 block. That block holds the move type icon, historical icons, name, HQ, unit picture and
' a row of seven stat columns, and AddMouse registers a tooltip, action code and data value for
' each element. What it reveals depends on reconStatus.x: real values at 3, jittered or hidden
' values at 2, and "?" below 2. DrawLeftTabs1280 and DrawMidTabs1280 add TextButtonPartClass2
' subparts into leftTab1-3 and midTab1-4, enabling or highlighting each from the current view
' number and selection state.
Imports System.Math
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

#Region "PlayExtraWindowClass2_Variables"
#End Region

#Region "PlayExtraWindowClass2_Draw"
    ''' <summary>
    ''' unr indexes game.Data.UnitObj and is the unit shown; g receives all drawing.
    ''' </summary>
    Public Sub DrawUnitInfo(ByVal g As Drawing.Graphics, ByVal unr As Integer)

        ' With rule 701 on and left/right click mode active, the 1280 layout draws instead and
        ' nothing below runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            DrawUnitInfo1280(g, unr)
            Exit Sub
        End If

        Dim i, j, k As Integer
        Dim m_type As Integer
        Dim m_cnt As Integer
        Dim m_int As Integer
        Dim m_sup As Integer
        Dim m_readinessPart As Single
        Dim m_readinessMalus As Single
        Dim m_readinessFactor As Single
        Dim m_x, m_y As Integer
        Dim m_name As String
        Dim m_size As SizeF
        m_size = New SizeF

        Dim tempPoint As Coordinate
        Dim reconStatus As Coordinate

        Dim t_right As Integer
        ' Centres a 1024-wide layout in the window width w, e.g. w = 1280 gives an offset of 128;
        ' every x coordinate below is relative to it.
        Dim t_basePosX As Integer = CInt((w - 1024) / 2)

        ' Full knowledge (x = 3) applies to the current regime's own units, during round 0, or
        ' with fog of war off; otherwise GetReconMinusHide supplies x as the knowledge level and y
        ' as the value used to scale the stat jitter further down.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            reconStatus.x = 3
        Else
            reconStatus = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
        End If

        'Draw Frame
        DrawMod.DrawBlockGradient2(g, t_basePosX + 20, 5, 299, 99, game.BradatroCol1, game.BradatroCol2)
        ' The frame is drawn after the gradient so its border sits over the fill.
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, t_basePosX + 20, 5, 300, 100, -1, -1)

        'Adds MoveTypeLogo
        tempPoint = game.HandyFunctionsObj.GetMoveTypeLogo(unr, reconStatus, True)

        ' Both coordinates set means x is the icon bitmap and y an SF index whose move type is
        ' named; x alone is the supply dump case, and neither means the move type is unknown.
        If tempPoint.x > -1 And tempPoint.y > -1 Then
            Dim t_has As Boolean = False
            ' t_has is set only when CanUnitMoveFreeCheck passes with True but fails with False;
            ' the tooltip reports that case as a fuel shortage.
            If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True Then
                If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then
                    t_has = True
                End If
            End If

            Dim t_weight As Integer = 0
            Dim t_type As String = ""
            ' Scans SFList from 0 through SFCount inclusive for the heaviest troop type; the
            ' strict comparison keeps the first of equal weights, and if every weight is 0 no
            ' weight note or number is shown.
            For k = 0 To game.Data.UnitObj(unr).SFCount
                m_int = game.Data.UnitObj(unr).SFList(k)
                m_type = game.Data.SFObj(m_int).Type
                If t_weight < game.Data.SFTypeObj(m_type).Weight Then
                    t_weight = game.Data.SFTypeObj(m_type).Weight
                    t_type = game.Data.SFTypeObj(m_type).Name
                End If
            Next k
            ' With the fuel problem the move icon moves up to y 10 and the supplies symbol stacks
            ' beneath it at 30; otherwise the single icon is centred at 18.
            If t_has = True Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(tempPoint.x, 0), t_basePosX + 25, 10)
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.SUPPLIESSYMBOL, 0), t_basePosX + 25, 30)
            Else
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(tempPoint.x, 0), t_basePosX + 25, 18)
            End If

            Dim t_addnote As String = ""
            If t_weight > 0 Then
                t_addnote = vbCrLf & "Trooptype with the highest weight of " & t_weight.ToString & " is " & t_type & "."
                DrawMod.DrawTextColouredBradatro(g, t_weight.ToString, game.BradatroFont8, t_basePosX + 42, 8, Color.White, False)
            End If

            ' An SF's own MoveType, when 0 or more, overrides the default MoveType of its SF type.
            If game.Data.SFObj(tempPoint.y).MoveType > -1 Then
                m_name = game.Data.TempString(game.Data.SFObj(tempPoint.y).MoveType)
            Else
                m_name = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(tempPoint.y).Type).MoveType)
            End If

            If t_has = True Then m_name &= vbCrLf & "Unit has not enough fuel available which causes movement problems."

            ' One 37x37 tooltip area covers the icon and, when present, the weight number and
            ' supplies symbol.
            Me.AddMouse(New Rectangle(t_basePosX + 25, 10, 37, 37), "MOVE TYPE", "This unit normally moves as movetype:" & vbCrLf & m_name & t_addnote, 0, -1)

        Else

            If tempPoint.x > -1 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(tempPoint.x, 0), t_basePosX + 25, 18)
                Me.AddMouse(New Rectangle(t_basePosX + 25, 10, 37, 37), "SUPPLY DUMP MOVE TYPE", "This unit is overstacked with supply." & vbCrLf & "It moves with supplydump speed.", 0, -1)
            Else
                DrawMod.DrawTextColouredBradatro(g, "?", game.BradatroFont8, t_basePosX + 42, 23, Color.White, False)
                Me.AddMouse(New Rectangle(t_basePosX + 25, 10, 37, 37), "MOVE TYPE UNKNOWN", "We got not enough recon on this unit" & vbCrLf & "and thus cannot determine its move type.", 0, -1)
            End If


        End If



        'Draw Historical
        t_right = 0

        If game.Data.UnitObj(unr).Historical > -1 Then
            ' Walks the historical vars from last to first; each shown icon is added to t_right
            ' and drawn at base+320-t_right, so icons pack leftward from the frame's right edge,
            ' e.g. widths 20 then 16 land at base+300 and base+284.
            For j = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarCount To 0 Step -1
                i = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarType(j)
                ' Only var types 0 to 99 whose TempString(1400+i) flag is "1" get an icon, with
                ' TempString(1200+i) as its tooltip text.
                If i >= 0 And i <= 99 Then
                    If game.Data.TempString(1400 + i) = "1" Then
                        m_int = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarSmall(j)
                        If m_int > -1 Then
                            m_x = BitmapStore.GetWidth(game.Data.SmallPicNr(m_int), 0)
                            m_y = BitmapStore.Getheight(game.Data.SmallPicNr(m_int), 0)

                            t_right += m_x
                            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(m_int), 0), t_basePosX + 70 + 250 - t_right, 10)
                            Me.AddMouse(New Rectangle(t_basePosX + 70 + 250 - t_right, 10, m_x, m_y), "", game.Data.TempString(1200 + i), -1, -1)
                        End If
                    End If
                End If
            Next
        End If

        'Set new limit for name
        If t_right > 120 Then
            ' Capping the icon strip at 120 px guarantees the name at least 110 of its 230 px.
            t_right = 120
        End If

        'Draw Unit Name
        m_name = game.Data.UnitObj(unr).Name
        ' Recon below 2 hides the name.
        If reconStatus.x < 2 Then m_name = "?"
        m_name = UCase(m_name)
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        i = 0
        ' Removes one trailing character at a time until the text fits in 230 - t_right px; i
        ' records that trimming happened so an ellipsis is appended afterwards.
        Do Until m_size.Width <= (230 - t_right)
            i = 1
            m_name = Left(m_name, Len(m_name) - 1)
            m_size = g.MeasureString(m_name, game.BradatroFont8b)
        Loop
        If i = 1 Then m_name = m_name & "..."
        ' Re-measures so the rename click area covers the ellipsis too.
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, t_basePosX + 70, 10, Color.White, False)

        ' Renaming (action 40) is offered only for the current regime's own units that have a
        ' historical entry.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
            If game.Data.UnitObj(unr).Historical > -1 Then
                Me.AddMouse(New Rectangle(t_basePosX + 70, 10, CInt(m_size.Width), 15), "", "Click to change name of unit", 40, -1)
            End If
        End If

        'Draw HQ name
        If game.Data.UnitObj(unr).HQ > -1 Then
            ' Recon below 2 hides both the HQ name and the fact that there is none.
            m_name = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            If reconStatus.x < 2 Then m_name = "HQ: ?"
        Else
            m_name = "(has no HQ)"
            If reconStatus.x < 2 Then m_name = "HQ: ?"
        End If
        m_name = UCase(m_name)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont13, t_basePosX + 70, 30, Color.White, False)
        m_size = g.MeasureString(m_name, game.BradatroFont13)
        ' The jump-to-HQ click (action 1, HQ index as data) is tested against the regime of
        ' game.EditObj.UnitSelected, not of unr, being allied or self to the current turn, or
        ' against round 0.
        If (game.Data.UnitObj(unr).HQ > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True) Or game.Data.Round = 0 Then
            Me.AddMouse(New Rectangle(t_basePosX + 70, 30, CInt(m_size.Width), 15), "HQ", "Click to jump to its map location.", 1, game.Data.UnitObj(unr).HQ)
        End If

        'Draw Unit
        game.CustomBitmapObj.DrawUnit(unr, True, g, t_basePosX + 25, 57, True, -1, -1, -1, False, -1)

        ' HQ colour change (action 5) is clickable only for HQs of the current regime, or before
        ' round 1; other units get an explanatory tooltip only.
        If game.Data.UnitObj(unr).IsHQ Then
            If game.Data.UnitObj(unr).IsHQ And (game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1) Then
                Me.AddMouse(New Rectangle(t_basePosX + 25, 57, 38, 38), "HQ COLOR", "Click to change color of HQ", 5, -1)
            Else
                Me.AddMouse(New Rectangle(t_basePosX + 25, 57, 38, 38), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
            End If
        Else
            Me.AddMouse(New Rectangle(t_basePosX + 25, 57, 38, 38), "", "You can only change the color of HQs.", -1, -1)
        End If

        ' The stat row is seven 35 px columns starting 72 px into the layout.
        m_x = 72

        m_size.Width = m_x
        ' m_y starts one column left of the first icon; each column adds 35 before drawing, so the
        ' first icon lands at base+76, 4 px inside its column, and each tooltip rectangle at m_y-4
        ' starts exactly on its column edge.
        m_y = t_basePosX + m_x - 35 + 4

        DrawMod.DrawBlock(g, t_basePosX + m_x, 50, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        ' Draws a vertical divider at 72, 107, ... 282 and stops once m_x reaches 317, giving one
        ' divider per column.
        Do Until m_size.Width > 300
            DrawMod.DrawBlockGradient2(g, t_basePosX + m_x, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            m_x = m_x + 35
            m_size.Width = m_x
        Loop

        ' With product 6 or later, a positive AP reserve and full recon, the AP column shows the
        ' lowest AP at y 74 and "+reserve" beneath at 89; otherwise a single value sits at y 78.
        If game.Data.Product >= 6 And game.Data.UnitObj(unr).apReserve > 0 And reconStatus.x >= 3 Then


            m_name = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
            m_size = g.MeasureString(m_name, game.BradatroFont8b)
            ' Centres the text in its column: column start 72 plus half width 18, minus half the
            ' text width.
            m_x = CInt(t_basePosX + 72 + 0 + 18 - m_size.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 74, Color.White, False)

            m_name = "+" + Trim(Str(game.Data.UnitObj(unr).apReserve))
            m_size = g.MeasureString(m_name, game.BradatroFont13)
            m_x = CInt(t_basePosX + 72 + 0 + 18 - m_size.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont13, m_x, 89, Color.White, False)

            m_y = m_y + 35

            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), m_y, 54)
            Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "ACTION POINTS", "You have " + game.Data.UnitObj(unr).apReserve.ToString + " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
        Else
            m_name = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
            ' AP and supply consumption are hidden at recon 2 as well, unlike readiness,
            ' experience, morale and entrenchment, which are shown with jitter at that level.
            If reconStatus.x = 2 Then m_name = "?"
            If reconStatus.x < 2 Then m_name = "?"
            m_size = g.MeasureString(m_name, game.BradatroFont8b)
            m_x = CInt(t_basePosX + 72 + 0 + 18 - m_size.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
            m_y = m_y + 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), m_y, 54)
            Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)
        End If


        m_name = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If reconStatus.x = 2 Then m_name = "?"
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 35 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSU1, 0), m_y, 54)
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)

        'Draw Integrity
        j = game.HandyFunctionsObj.GetBreakPercent(unr)
        ' Current power is zeroed for battlegroups, so they show 0% integrity unless start power
        ' is 0.
        m_cnt = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then
            m_cnt = 0
        End If
        m_sup = game.Data.RuleVar(307)
        k = game.HandyFunctionsObj.GetStartPower(unr)
        i = CInt(k * (j / 100))
        ' Zero start power shows 100 and avoids dividing by zero; otherwise the current/start
        ' ratio is capped at 100, e.g. 45 of 60 gives "75".
        If k = 0 Then
            m_name = "100"
        Else
            m_name = CStr(Min(100, CInt(m_cnt / k * 100)))
        End If
        If reconStatus.x = 2 Then m_name = "?"
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 70 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONIN1, 0), m_y, 54)
        ' The break percent j from GetBreakPercent appears only in the tooltip.
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "INTEGRITY", "If unit drops below " & Trim(Str(j)) & "%" & vbCrLf & "it can break.", 0, -1)


        'Draw Readiness
        k = game.HandyFunctionsObj.GetAverageRdn(unr)
        If reconStatus.x = 2 Then

            ' At recon 2, RandomizeForUnit(unr, k) runs before the Rnd draw used to distort the
            ' shown value.
            game.HandyFunctionsObj.RandomizeForUnit(unr, k)

            ' part = recon.y / (RuleVar(56) - RuleVar(55)), and the factor is uniform in [part, 2
            ' - part); e.g. part 0.5 and readiness 60 give 30 to 89, while part 1 leaves the value
            ' exact.
            m_readinessPart = reconStatus.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            m_readinessMalus = (1 - m_readinessPart) * 2
            m_readinessFactor = (Rnd() * m_readinessMalus) + m_readinessPart
            ' Int floors the product before conversion, so 60 * 1.499 shows 89, not 90.
            k = CInt(Int(k * m_readinessFactor))

            ' Clamps the jittered readiness to 0-100, since factors above 1 can push it past the
            ' scale.
            If k < 0 Then k = 0
            If k > 100 Then
                k = 100
            End If
        End If
        ' Str puts a leading space before non-negative numbers, and the centring measures that
        ' space too.
        m_name = Str(k)
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 105 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONRD1, 0), m_y, 54)
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)

        'Draw Experience
        k = game.HandyFunctionsObj.GetAverageXp(unr)
        If reconStatus.x = 2 Then

            ' Experience uses the same recon-scaled jitter and 0-100 clamp as readiness.
            game.HandyFunctionsObj.RandomizeForUnit(unr, k)

            m_readinessPart = reconStatus.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            m_readinessMalus = (1 - m_readinessPart) * 2
            m_readinessFactor = (Rnd() * m_readinessMalus) + m_readinessPart
            k = CInt(Int(k * m_readinessFactor))

            If k < 0 Then k = 0
            If k > 100 Then
                k = 100
            End If
        End If
        m_name = Str(k)
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 140 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEX1, 0), m_y, 54)
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)

        'Draw Morale
        k = game.HandyFunctionsObj.GetAverageMor(unr)
        If reconStatus.x = 2 Then

            ' Morale uses the same recon-scaled jitter and 0-100 clamp.
            game.HandyFunctionsObj.RandomizeForUnit(unr, k)

            m_readinessPart = reconStatus.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            m_readinessMalus = (1 - m_readinessPart) * 2
            m_readinessFactor = (Rnd() * m_readinessMalus) + m_readinessPart
            k = CInt(Int(k * m_readinessFactor))

            If k < 0 Then k = 0
            If k > 100 Then
                k = 100
            End If
        End If

        m_name = Str(k)
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 175 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONMO1, 0), m_y, 54)
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "MORALE", "High morale reduces chance on unit panicking." & vbCrLf & "Base morale is " & game.HandyFunctionsObj.GetAverageBaseMor(unr).ToString & ".", 0, -1)

        'Draw Entrenchment
        k = game.HandyFunctionsObj.GetAverageEntrench(unr)
        If reconStatus.x = 2 Then

            ' Entrenchment uses the same jitter but is clamped to 0-999, since its scale runs past
            ' 100.
            game.HandyFunctionsObj.RandomizeForUnit(unr, k)

            m_readinessPart = reconStatus.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            m_readinessMalus = (1 - m_readinessPart) * 2
            m_readinessFactor = (Rnd() * m_readinessMalus) + m_readinessPart
            k = CInt(Int(k * m_readinessFactor))

            If k < 0 Then k = 0
            If k > 999 Then
                k = 999
            End If
        End If

        m_name = Str(k)
        If reconStatus.x < 2 Then m_name = "?"
        m_size = g.MeasureString(m_name, game.BradatroFont8b)
        m_x = CInt(t_basePosX + 72 + 210 + 18 - m_size.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, m_name, game.BradatroFont8b, m_x, 78, Color.White, False)
        m_y = m_y + 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEN1, 0), m_y, 54)
        Me.AddMouse(New Rectangle(m_y - 4, 50, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)

    End Sub
#End Region
    ''' <summary>
    ''' Builds the vertical tab strip at the window's left edge; currentView 0 selects Unit, 101
    ''' Supply and 102 Hex.
    ''' </summary>
    Public Sub DrawLeftTabs1280(ByVal g As Graphics, ByVal currentView As Int32)
        Dim t_active, t_selected As Boolean

        Dim t_base As Integer

        Dim t_addSupply As Boolean = False
        ' The Supply tab is enabled only with product 6 or later, rule 461 on, and a location on
        ' the selected hex whose type is a supply base or supply source.
        If game.Data.Product > 5 AndAlso game.Data.RuleVar(461) > 0 Then
            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2 > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplyBase = True Then
                    t_addSupply = True
                End If
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplySource = True Then
                    t_addSupply = True
                End If
            End If
        End If

        '1. Unit
        t_active = True
        t_selected = False

        t_base = CInt((w - 1280) / 2)
        ' The left tabs are anchored at x = 1 whatever the window width.
        t_base = 1

        If currentView = 0 Then t_selected = True
        If game.EditObj.UnitSelected = -1 Then t_active = False
        ' Each tab is 50 px wide, stacked at y 2, 74 and 149; the button takes Not t_active as its
        ' greyed-out flag, and the subpart id is kept in leftTab1.
        leftTab1 = Me.AddSubPart(New TextButtonPartClass2(1, "Unit", 50,
                              "Click to view Units", Me.BackBitmap, t_base, 2, Not (t_active), t_selected,
                              74, 15, Nothing), t_base, 2, 50, 74, 1)

        '2. Supply
        t_active = True
        t_selected = False

        If currentView = 101 Then t_selected = True
        ' Without a supply location the Supply tab is greyed but still placed.
        If t_addSupply = False Then t_active = False
        leftTab2 = Me.AddSubPart(New TextButtonPartClass2(1, "Sup", 50,
                              "Click to view Supply Base / Dump info", Me.BackBitmap, t_base, 74, Not (t_active), t_selected,
                              75, 15, Nothing), t_base, 74, 50, 75, 1)


        '3. Hex
        t_active = True
        t_selected = False

        If currentView = 102 Then t_selected = True
        ' The Hex tab has no enabling condition and is always active.
        leftTab3 = Me.AddSubPart(New TextButtonPartClass2(1, "Hex", 50,
                              "Click to view Hex info", Me.BackBitmap, t_base, 149, Not (t_active), t_selected,
                              75, 15, Nothing), t_base, 149, 50, 75, 1)
    End Sub
    ''' <summary>
    ''' Builds the vertical tab strip at the window's right edge; currentView 0 to 3 selects Troops,
    ''' Details, Combat and Officer.
    ''' </summary>
    Public Sub DrawMidTabs1280(ByVal g As Graphics, ByVal currentView As Int32)
        Dim t_textlines As String
        Dim t_active, t_selected, t_leader As Boolean
        Dim t_officer As Boolean
        Dim t_cpId As Integer

        t_leader = False

        ' The Combat tab is enabled only for order types 2, 11, 12, 13, 14 and 15.
        If game.EditObj.OrderType = 14 Then t_leader = True
        If game.EditObj.OrderType = 15 Then t_leader = True
        If game.EditObj.OrderType = 2 Then t_leader = True
        If game.EditObj.OrderType = 12 Then t_leader = True
        If game.EditObj.OrderType = 11 Then t_leader = True
        If game.EditObj.OrderType = 13 Then t_leader = True

        t_officer = False
        If game.EditObj.UnitSelected > -1 Then
            t_cpId = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
            ' The Officer tab needs the selected unit to have a historical entry whose commander
            ' name is longer than one character.
            If t_cpId > -1 AndAlso game.Data.HistoricalUnitObj(t_cpId).CommanderName.Length > 1 Then
                t_officer = True
            End If
        End If

        Dim t_base As Integer = CInt((w - 1280) / 2)

        ' The mid tabs are 50 px wide and placed at x = w - 50, flush with the right edge.
        t_base = w - 51
        t_base += 1

        '1. Troops
        t_active = True
        t_selected = False

        If currentView = 0 Then t_selected = True
        If game.EditObj.UnitSelected = -1 Then t_active = False
        t_textlines = "Trp"
        ' "[>8]" is added when troops plus passengers reach 8 or more, e.g. SFCount 5 (six troops)
        ' plus 2 passengers gives 8.
        If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).SFCount + 1 + game.Data.UnitObj(game.EditObj.UnitSelected).PassengerCounter > 7 Then t_textlines = t_textlines + vbCrLf + "[>8]"
        ' Mid tabs are 56 px high, stacked at y 2, 56, 112 and 168; Troops and Details are greyed
        ' when no unit is selected.
        midTab1 = Me.AddSubPart(New TextButtonPartClass2(1, t_textlines, 50,
                              "Click to view Troops", Me.BackBitmap, t_base, 2, Not (t_active), t_selected,
                              56, 15, Nothing), t_base, 2, 50, 56, 1)

        '2. Details
        t_active = True
        t_selected = False

        If currentView = 1 Then t_selected = True
        If game.EditObj.UnitSelected = -1 Then t_active = False
        midTab2 = Me.AddSubPart(New TextButtonPartClass2(1, "Det", 50,
                              "Click to view Details", Me.BackBitmap, t_base, 56, Not (t_active), t_selected,
                              56, 15, Nothing), t_base, 56, 50, 56, 1)


        '5. Com
        t_active = True
        t_selected = False

        If currentView = 2 Then t_selected = True
        If t_leader = False Then t_active = False
        midTab3 = Me.AddSubPart(New TextButtonPartClass2(1, "Com", 50,
                              "Click to view Combat Setup", Me.BackBitmap, t_base, 112, Not (t_active), t_selected,
                              56, 15, Nothing), t_base, 112, 50, 56, 1)


        '6. Officer
        t_active = True
        t_selected = False

        If currentView = 3 Then t_selected = True
        If t_officer = False Then t_active = False
        midTab4 = Me.AddSubPart(New TextButtonPartClass2(1, "Off", 50,
                              "Click to view Officer", Me.BackBitmap, t_base, 168, Not (t_active), t_selected,
                              56, 15, Nothing), t_base, 168, 50, 56, 1)


    End Sub

End Class
