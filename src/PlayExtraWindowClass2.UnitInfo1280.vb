' Draws the 1280-wide unit information panel for unit unr onto g. It reads game data, draws text,
' blocks and icons through DrawMod, and registers hover and click areas through AddMouse and
' AddSubPart. The method starts by working out the recon level, because every later section uses
' recon.x to choose between real values, randomized estimates and "?". Circle buttons for move
' mode, intercept fire and retreat mode are stored in the stand1/stand1b/stand2/stand3 fields. A
' row of stat columns follows, where iconX moves right by iconSpacing before each icon and the
' text is centred on the matching column.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws everything into g with fixed pixel coordinates that are shifted by offsetX/offsetY.
    ''' unr is the unit shown, but the mode buttons and several supply and HQ queries read
    ''' game.EditObj.UnitSelected instead. recon.x reads as 3 = exact values, 2 = values scrambled
    ''' by a recon-based factor, and below 2 = mostly hidden as "?".
    ''' </summary>
    Public Sub DrawUnitInfo1280(ByVal g As Graphics, ByVal unr As Integer)
        Dim buttonColor As Color
        Dim buttonColorHigh As Color
        Dim iconRect As Rectangle
        Dim recon As Coordinate
        Dim reconInfo As Coordinate
        Dim chanceColor As Color
        Dim historicalNr As Integer
        Dim subPartX As Integer
        Dim maxTextWidth As Integer
        Dim breakPercent As Integer
        Dim tooltipText As String
        Dim engineerPoints As Integer
        Dim textOffsetY As Integer
        Dim extraOffsetY As Integer
        Dim tempInt As Integer
        Dim secondMod As Integer
        Dim moveLogo As Coordinate
        Dim toeText As String
        Dim savedX As Integer
        Dim reconRatio As Single
        Dim spread As Single
        Dim factor As Single
        Dim textX As Integer
        Dim iconX As Integer
        Dim tempString As String
        Dim bridgeText As String
        Dim supplyText As String
        Dim iconSpacing As Integer

        Dim textSize As System.Drawing.SizeF
        textSize = New System.Drawing.SizeF

        Dim tempInt2 As Integer
        Dim subPartCount As Integer
        Dim subPartIndex As Integer
        Dim subUnit As Integer
        Dim isSelected As Boolean
        Dim powerPoints As Integer
        Dim startPower As Integer
        Dim subPart As Integer
        Dim sourceUnit As Integer
        Dim sfNr As Integer
        Dim sfType As Integer
        Dim sfPeople As Integer
        Dim combatRounds As Integer
        Dim maxReadiness As Integer
        Dim expFrame As Integer
        Dim avgRoll As Integer
        Dim bridgeCost As Integer
        Dim bridgeCostSeen() As Integer
        Dim winterPoints As Integer
        Dim winterPercent As Integer
        Dim winterFactor As Integer
        Dim troopUnits As Integer
        Dim troopFactor As Integer
        Dim coldLevel As Integer
        Dim buttonRect As System.Drawing.Rectangle
        Dim iconBitmap As Bitmap

        Dim chance As Integer
        Dim motorizationText As String
        Dim speedTypeDefault As Integer
        Dim speedTypeMin As Integer
        Dim speedTypeMax As Integer
        Dim speedTypeAtPercent() As Integer
        Dim switchPercent As Integer
        Dim percentStep As Integer
        Dim maxWeight As Integer
        Dim heaviestName As String
        Dim canMoveFree As Boolean
        Dim moveTypeName As String
        Dim heavyText As String
        Dim isTransported As Boolean
        Dim circleLine1 As String
        Dim circleLine2 As String

        Dim offsetX As Integer = 0
        Dim offsetY As Integer = 18

        ' Own units, round 0 and games with fog of war off all skip the recon query and get full
        ' detail (3) in both recon and reconInfo. For any other unit, the call with False sets the
        ' values shown, and the call with True feeds only the "Full/Partial/Minimal/No info"
        ' label.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or Not game.Data.FOWOn) Then
            recon.x = 3
            reconInfo.x = 3
        Else
            recon = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
            reconInfo = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, True)
        End If

        'Draw leftside moves box
        DrawMod.DrawBlock(g, 5, 13, 660, 134, 0, 0, 0, 128)

        tooltipText = ""
        Dim buttonFlag As Integer = 1
        ' savedX keeps the base X so the portrait and stats can go back to it after the three mode
        ' buttons, which are pushed 40 px further right.
        savedX = offsetX
        offsetX += 40
        'show unit's move type
        If (recon.x >= 3 And calledFromPopup = False) Then
            moveLogo = game.HandyFunctionsObj.GetMoveTypeLogo(unr, recon, True)

            ' moveLogo.x is the icon for the button and moveLogo.y is the SF index whose move type
            ' is described. Either one being -1 skips the whole move-mode block.
            If moveLogo.x > -1 And moveLogo.y > -1 Then
                chance = 100
                motorizationText = ""

                ' The motorization chance is worked out only when rule variable 490 is positive.
                ' GetLowestSpeed returns a speed-type index: its last argument is -1 for the
                ' unit's default, and 0 or 100 as a percentage for the two extremes. A result of
                ' -1 means no type was found.
                If game.Data.RuleVar(490) > 0 Then
                    speedTypeDefault = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False, -1)
                    speedTypeMin = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False, 0)
                    speedTypeMax = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False, 100)

                    ReDim speedTypeAtPercent(99)
                    switchPercent = 0
                    percentStep = 5
                    If speedTypeMin > -1 And speedTypeMax > -1 Then
                        ' When the 0% and 100% speed types share a MoveType, they count as the
                        ' same, so no percentage is shown and chance stays 100.
                        If game.Data.SFTypeObj(speedTypeMin).MoveType = game.Data.SFTypeObj(speedTypeMax).MoveType Then
                            speedTypeMax = speedTypeMin
                        End If
                    End If
                    If speedTypeMin > -1 And speedTypeMax > -1 Then
                        If speedTypeMin <> speedTypeMax Then
                            'find the nearest speed
                            For tempInt = 1 To 19
                                speedTypeAtPercent(tempInt) = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False, tempInt * percentStep)
                                If speedTypeAtPercent(tempInt) = speedTypeMax And speedTypeAtPercent(tempInt) > -1 Then
                                    If game.Data.SFTypeObj(speedTypeMin).MoveType <> game.Data.SFTypeObj(speedTypeAtPercent(tempInt)).MoveType Then
                                        switchPercent = tempInt * percentStep
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' Worked example: the switch is found at 35%. If the default equals the
                        ' 100% type, chance = 100 - 35 = 65, shown green. Otherwise chance = 35,
                        ' shown red. With no switch found, chance is either 100 (no badge) or 0.
                        If speedTypeMin <> speedTypeMax Then
                            If speedTypeDefault = speedTypeMax Then
                                chance = (100 - switchPercent)
                                chanceColor = Color.FromArgb(255, 50, 150, 50)
                                motorizationText = "Due to lack of mot/mech this Unit has only " & chance.ToString & "% chance to be mot/mech/horse drawn."
                            Else
                                chance = switchPercent
                                chanceColor = Color.FromArgb(255, 150, 50, 50)
                                motorizationText = "Due to lack of mot/mech this Unit has " & chance.ToString & "% chance to NOT be mot/mech/horse drawn."
                            End If
                        End If
                    End If
                End If

                ' The percentage badge sits just above the move-mode circle, and only when the
                ' chance is below 100 and the selected unit is not attached to a transport.
                If chance < 100 And game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo <= -1 Then
                    buttonRect = New System.Drawing.Rectangle(offsetX + 392 + 80, 11 + offsetY, 40, 40)
                    ' DrawBlock takes the colour as R, G, B, A, so the alpha comes last here.
                    DrawMod.DrawBlock(g, buttonRect.X + 7, buttonRect.Y - 13, 28, 13, chanceColor.R, chanceColor.G, chanceColor.B, chanceColor.A)
                    DrawMod.DrawTextColouredMarcCenter(g, chance.ToString & "%", game.MarcFont5, buttonRect.X + 21, buttonRect.Y - 12, Color.White, False)
                    AddMouse(New Rectangle(buttonRect.X + 7 - 5, buttonRect.Y - 13, 38, 13), "Motorization Chance", motorizationText, -1, -1)
                End If

                ' Finds the heaviest troop type, walking SFList from 0 to SFCount inclusive. On
                ' ties, the first type found keeps the name.
                maxWeight = 0
                heaviestName = ""
                For tempInt = 0 To game.Data.UnitObj(unr).SFCount
                    sfNr = game.Data.UnitObj(unr).SFList(tempInt)
                    sfType = game.Data.SFObj(sfNr).Type
                    If maxWeight < game.Data.SFTypeObj(sfType).Weight Then
                        maxWeight = game.Data.SFTypeObj(sfType).Weight
                        heaviestName = game.Data.SFTypeObj(sfType).Name
                    End If
                Next

                canMoveFree = False

                ' canMoveFree becomes True only when the check passes with True and fails with
                ' False.
                If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True Then
                    If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then
                        canMoveFree = True
                    End If
                End If
                ' A move type set on the individual SF takes priority. Otherwise the move type of
                ' its SF type is used, and both are looked up as names in TempString.
                If game.Data.SFObj(moveLogo.y).MoveType > -1 Then
                    'the unit has a specific move type
                    moveTypeName = game.Data.TempString(game.Data.SFObj(moveLogo.y).MoveType)
                Else
                    'the unit has no specific move type
                    moveTypeName = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(moveLogo.y).Type).MoveType)
                End If

                heavyText = ""
                ' Weight 1 or less adds nothing. Any heavier troop type adds a wooden-bridge
                ' warning, which is appended at the end of the tooltip.
                If maxWeight > 1 Then
                    heavyText = vbNewLine + "Has heavy (hvy) trooptypes. With the highest weight of " + maxWeight.ToString + " for " + heaviestName + " this unit will have problems crossing wooden bridges."
                End If

                buttonFlag = 1
                isTransported = False
                circleLine1 = ""
                circleLine2 = ""
                ' Builds the button colour, tooltip and clickability (buttonFlag 1 = clickable, 0
                ' = disabled) in this order: transported, then combat mode (moveMode 0), then
                ' march mode (moveMode 1). Any other moveMode leaves the defaults from earlier in
                ' the method.
                If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                    buttonColor = Color.DarkRed
                    buttonColorHigh = Color.Red
                    tooltipText = "Unit is currently being TRANSPORTED." + vbNewLine + "This unit normally moves as '" + moveTypeName + "'."
                    If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                        tooltipText += vbNewLine + "When de-attached it will move in COMBAT MODE."
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                        tooltipText += vbNewLine + "When de-attached it will move in MARCH MODE."
                    End If
                    tooltipText += vbNewLine + "You cannot change the move mode of attached (transported) Units."
                    buttonFlag = 0
                    isTransported = True
                    circleLine1 = "In"
                    circleLine2 = "trans"
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                    buttonColor = Color.Black
                    buttonColorHigh = Color.FromArgb(255, 120, 120, 120)
                    tooltipText = "Unit is currently in COMBAT MODE." + vbNewLine + "This unit normally moves as '" + moveTypeName + "'."
                    ' Switching to march mode needs at least 25 AP. Because the AP test comes
                    ' first, a unit with too few AP gets that message even when it is also in Fire
                    ' Brigade Mode.
                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) < 25 Then
                        tooltipText += vbNewLine + "Unit does not have the required 25 AP to switch to MARCH Mode."
                        buttonFlag = 0
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        tooltipText += vbNewLine + "You cannot change the move mode of attached (transported) Units."
                        buttonFlag = 0
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).FireBrigadeMode > 0 Then
                        tooltipText += vbNewLine + "You cannot change the move mode of units in Fire Brigade Mode (FBM)."
                        buttonFlag = 0
                    Else
                        tooltipText += vbNewLine + "Click to switch to MARCH Mode. Costs 25 AP."
                    End If
                    ' The motorization note is added only when one was built. The test is "longer
                    ' than 1 character", so an empty text adds nothing.
                    If motorizationText.Length > 1 Then tooltipText += vbNewLine + motorizationText
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                    buttonColor = Color.LightGray
                    buttonColorHigh = Color.FromArgb(255, 255, 255, 255)
                    tooltipText = "Unit is currently in MARCH MODE." + vbNewLine + "This unit normally moves as '" + moveTypeName + "'."
                    If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        tooltipText += vbNewLine + "You cannot change the move mode of attached (transported) Units."
                        buttonFlag = 0
                    Else
                        tooltipText += vbNewLine + "Click to switch to COMBAT Mode. This switch is free of cost."
                    End If
                    If motorizationText.Length > 1 Then tooltipText += vbNewLine + motorizationText
                End If

                ' An auto-move target is stored as X,Y with -1 meaning none, and is shown as a
                ' plain coordinate pair.
                If game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX > -1 Then
                    tooltipText += vbNewLine + "Auto-move destination: " + game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX.ToString + "," + game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY.ToString + "."
                End If

                ' Same 40x40 rectangle as the chance badge used, so the badge sits directly above
                ' this circle.
                buttonRect = New Rectangle(offsetX + 392 + 80, 11 + offsetY, 40, 40)

                tooltipText = tooltipText + heavyText
                ' A transported unit gets a plain grey circle and a tooltip with no clickable
                ' subpart. A disabled button is registered in stand1b and an active one in stand1,
                ' both with the same CircleButtonPartClass arguments apart from buttonFlag.
                If isTransported = True Then
                    'circle disabled
                    DrawMod.DrawFilledCircle(g, buttonRect.X, buttonRect.Y, 40, 40, 70, 70, 70, 255)
                    DrawMod.DrawTextColouredConsoleCenter(g, circleLine1, game.MarcFont13, buttonRect.X + 20, buttonRect.Y + 5, Color.LightGray)
                    DrawMod.DrawTextColouredConsoleCenter(g, circleLine2, game.MarcFont13, buttonRect.X + 20, buttonRect.Y + 25 - 5, Color.LightGray)
                    AddMouse(buttonRect, "", tooltipText, -1, -1)
                ElseIf buttonFlag = 0 Then
                    stand1b = AddSubPart(New CircleButtonPartClass(moveLogo.x, New Rectangle(0, 0, 35, 17), buttonRect, buttonColor, buttonColorHigh, tooltipText, OwnBitmap, buttonRect.X, buttonRect.Y, game.Data.SFObj(moveLogo.y).Type, game.Data.SFObj(moveLogo.y).People, game.EditObj.UnitSelected, maxWeight), buttonRect.X, buttonRect.Y, buttonRect.Width, buttonRect.Height, buttonFlag)
                Else
                    stand1 = AddSubPart(New CircleButtonPartClass(moveLogo.x, New Rectangle(0, 0, 35, 17), buttonRect, buttonColor, buttonColorHigh, tooltipText, OwnBitmap, buttonRect.X, buttonRect.Y, game.Data.SFObj(moveLogo.y).Type, game.Data.SFObj(moveLogo.y).People, game.EditObj.UnitSelected, maxWeight), buttonRect.X, buttonRect.Y, buttonRect.Width, buttonRect.Height, buttonFlag)
                End If
            End If

        End If
        If recon.x >= 3 And calledFromPopup = False Then
            ' The intercept-fire button appears only when rule variable 428 is positive and the
            ' selected unit has some direct or artillery range. Otherwise a black "No ranged"
            ' circle is drawn in the same place.
            If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                buttonFlag = 1
                buttonColor = Color.Black
                buttonColorHigh = Color.FromArgb(255, 120, 120, 120)

                ' SOInterceptFire is tested from the top down: 100 and above = never, 66–99 =
                ' conservative, 33–65 = regular, 0–32 = trigger happy. iconRect picks the matching
                ' 34x36 cell, stepping 46 px down the sprite sheet.
                If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                    iconRect = New Rectangle(1, 139, 34, 36)
                    tooltipText = "Intercept Fire Mode is NEVER."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
                    iconRect = New Rectangle(1, 93, 34, 36)
                    tooltipText = "Intercept Fire Mode is CONSERVATIVE."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
                    iconRect = New Rectangle(1, 47, 34, 36)
                    tooltipText = "Intercept Fire Mode is REGULAR."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
                    iconRect = New Rectangle(1, 1, 34, 36)
                    tooltipText = "Intercept Fire Mode is TRIGGER HAPPY."
                End If
                tooltipText = tooltipText + vbNewLine + "Click to switch Fire Mode."

                buttonRect = New System.Drawing.Rectangle(offsetX + 485 + 40, 11 + offsetY, 40, 40)
                stand2 = AddSubPart(New CircleButtonPartClass(game.DC4_FIREMODE, iconRect, buttonRect, buttonColor, buttonColorHigh, tooltipText, OwnBitmap, buttonRect.X, buttonRect.Y, -1, -1, -1, -1), buttonRect.X, buttonRect.Y, buttonRect.Width, buttonRect.Height, buttonFlag)
            Else
                DrawMod.DrawFilledCircle(g, offsetX + 485 + 40, 11 + offsetY, 40, 40, 0, 0, 0, 255)
                DrawMod.DrawTextColouredConsoleCenter(g, "No", game.MarcFont13, offsetX + 470 + 35 + 40, 8 + offsetY + 10, Color.LightGray)
                DrawMod.DrawTextColouredConsoleCenter(g, "ranged", game.MarcFont13, offsetX + 470 + 35 + 40, 8 + offsetY + 25, Color.LightGray)
            End If
        End If

        ' Retreat-mode button, placed to the right of the fire-mode button, with the same
        ' full-recon and no-popup conditions.
        If recon.x >= 3 And calledFromPopup = False Then
            buttonFlag = 1
            buttonColor = Color.Black
            buttonColorHigh = Color.FromArgb(255, 120, 120, 120)

            ' 100 - SODefendPercent is the loss threshold shown to the player. For example,
            ' SODefendPercent 25 gives 75 (stubborn), 0 gives 100 (last man), 50 gives 50, and 75
            ' or more gives 25 or less (flexible).
            If (100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 100) Then
                iconRect = New Rectangle(1, 1, 34, 36)
                tooltipText = "Retreat Mode is FIGHT TILL LAST MAN."
            ElseIf (100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 75) Then
                iconRect = New Rectangle(1, 47, 34, 36)
                tooltipText = "Retreat Mode is STUBBORN. Authorized after 75% losses."
            ElseIf (100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 50) Then
                iconRect = New Rectangle(1, 93, 34, 36)
                tooltipText = "Retreat Mode is REGULAR. Authorized after 50% losses."
            ElseIf (100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent <= 25) Then
                iconRect = New Rectangle(1, 139, 34, 36)
                tooltipText = "Retreat Mode is FLEXIBLE. Authorized after 25% losses."
            End If

            tooltipText = tooltipText + vbNewLine + "Click to switch Retreat Mode."
            buttonRect = New System.Drawing.Rectangle(offsetX + 573, 11 + offsetY, 40, 40)
            stand3 = AddSubPart(New CircleButtonPartClass(game.DC4_DEFMODE, iconRect, buttonRect, buttonColor, buttonColorHigh, tooltipText, OwnBitmap, buttonRect.X, buttonRect.Y, -1, -1, -1, -1), buttonRect.X, buttonRect.Y, buttonRect.Width, buttonRect.Height, buttonFlag)
        End If

        ' Goes back to the base X so the large unit portrait starts at the panel's left edge.
        offsetX = savedX
        game.CustomBitmapObj.DrawUnitBig(unr, True, g, offsetX + 26, 22 + offsetY, True, -1, -1, -1, False)

        'hqbox
        If game.Data.UnitObj(unr).IsHQ Then
            If game.Data.UnitObj(unr).IsHQ And (game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1) Then
                AddMouse(New Rectangle(offsetX + 26, 22 + offsetY, 76, 76), "HQ COLOR", "Click to change color of HQ", 5, -1)
            Else
                AddMouse(New Rectangle(offsetX + 26, 22 + offsetY, 76, 76), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
            End If
        Else
            AddMouse(New Rectangle(offsetX + 26, 22 + offsetY, 76, 76), "", "You can only change the color of HQs.", -1, -1)
        End If

        ' The recon label appears only under foreign units and is taken from reconInfo, not recon.
        ' Levels 3, 2 and 1 map to full, partial and minimal. A foreign unit below 1 shows "No
        ' info".
        If reconInfo.x >= 3 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
            DrawMod.DrawTextColouredConsoleCenter(g, "Full info", game.MarcFont13, offsetX + 26 + 38, 18 + offsetY + 76 + 5, Color.LightGray)
        ElseIf reconInfo.x >= 2 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
            DrawMod.DrawTextColouredConsoleCenter(g, "Partial info", game.MarcFont13, offsetX + 26 + 38, 18 + offsetY + 76 + 5, Color.LightGray)
        ElseIf reconInfo.x >= 1 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
            DrawMod.DrawTextColouredConsoleCenter(g, "Minimal info", game.MarcFont13, offsetX + 26 + 38, 18 + offsetY + 76 + 5, Color.LightGray)
        Else
            If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                DrawMod.DrawTextColouredConsoleCenter(g, "No info", game.MarcFont13, offsetX + 26 + 38, 18 + offsetY + 76 + 5, Color.LightGray)
            End If
        End If

        ' Identified takes priority over Spotted. Each draws one extra line under the recon label.
        If (game.Data.UnitObj(unr).Regime <> game.Data.Turn) Then
            If (game.Data.UnitObj(unr).Identified) Then
                DrawMod.DrawTextColouredConsoleCenter(g, "+ Identified", game.MarcFont13, offsetX + 26 + 38, 31 + offsetY + 76 + 5, Color.LightGray)
            ElseIf game.Data.UnitObj(unr).Spotted Then
                DrawMod.DrawTextColouredConsoleCenter(g, "+ Spotted", game.MarcFont13, offsetX + 26 + 38, 31 + offsetY + 76 + 5, Color.LightGray)
            End If
        End If


        ' The name, HQ line and stat row all start 15 px right of the portrait base.
        offsetX += 15

        'show unit subname
        tempString = game.Data.UnitObj(unr).Name

        ' Counts the valid subpart slots (0–9) of the unit's historical entry and finds where the
        ' unit's own slot falls. Both counters start at -1, so after the loop subPartCount is the
        ' number of valid slots minus one.
        historicalNr = game.Data.UnitObj(unr).Historical
        subPartCount = -1
        subPartIndex = -1
        If historicalNr > -1 Then
            For tempInt = 0 To 9
                tempInt2 = game.Data.HistoricalUnitObj(historicalNr).SubParts(tempInt)
                If tempInt2 > -1 Then
                    subPartCount += 1
                    If game.Data.UnitObj(unr).HistoricalSubPart = tempInt Then
                        subPartIndex = subPartCount
                    End If
                End If
            Next
        End If
        ' Worked example: 3 valid slots, with the unit in the second one, gives subPartCount 2 and
        ' subPartIndex 1. The index is then made 1-based, 2, and the name becomes "II/Name". A
        ' unit with a single subpart gets no prefix.
        If subPartCount > 0 And subPartIndex > -1 Then
            subPartIndex += 1
            tempString = game.HandyFunctionsObj.GetRomanNumerical(subPartIndex) & "/" & tempString
        End If
        ' With recon below 2, the name is hidden completely.
        If recon.x < 2 Then
            tempString = "?"
        End If

        textSize = g.MeasureString(tempString, game.MarcFont6)

        tempInt2 = 0
        ' Removes one character at a time until the MarcFont6 width is 330 px or less, then adds
        ' "..." only when something was removed. The final measurement includes the ellipsis,
        ' which places the subpart icons that follow.
        Do While textSize.Width > 330
            tempInt2 = 1
            tempString = Left(tempString, Len(tempString) - 1)
            textSize = g.MeasureString(tempString, game.MarcFont6)
        Loop
        If tempInt2 = 1 Then tempString = tempString & "..."
        textSize = g.MeasureString(tempString, game.MarcFont6)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont6, offsetX + 110, 14 + offsetY, Color.White, False)
        subPartX = CInt(offsetX + 110 + textSize.Width + 10)

        ' Own units show a clickable mini icon for each existing sibling subpart. subPartCount
        ' becomes the real count here; for example, -1 with no historical entry becomes 0, so the
        ' HistoricalUnitObj loop is never reached with index -1.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            subPartCount += 1
            If subPartCount > 1 Then
                subPartIndex = 0
                For tempInt = 0 To 9
                    tempInt2 = game.Data.HistoricalUnitObj(historicalNr).SubParts(tempInt)
                    If tempInt2 > -1 Then
                        subPartIndex += 1
                        ' Slots whose unit cannot be found are skipped and do not advance
                        ' subPartX. subPartIndex still counts them, so the "n of m" labels follow
                        ' the slot order.
                        subUnit = game.HandyFunctionsObj.GetUnitByHistorical(historicalNr, tempInt)
                        If subUnit > -1 Then
                            isSelected = False
                            If unr = subUnit Then isSelected = True

                            game.CustomBitmapObj.DrawUnit_DC4(subUnit, -1, isSelected, g, subPartX, 14 + offsetY, False, False, -1, -1, -1, -1, True)

                            If isSelected = True Then
                                ' The current unit's 19x19 icon gets a white frame. Every icon,
                                ' selected or not, registers action 1 with the sibling's unit
                                ' number. The others also carry a GFX tag with the historical ID
                                ' and slot.
                                DrawMod.DrawRectangle(g, subPartX, 14 + offsetY, 19, 19, 255, 255, 255, 200, 1)
                                AddMouse(New Rectangle(subPartX, 14 + offsetY, 19, 19), "Unit subpart " + subPartIndex.ToString + " of " + subPartCount.ToString, "Currently selected unit.", 1, subUnit)
                            Else
                                AddMouse(New Rectangle(subPartX, 14 + offsetY, 19, 19), "Unit subpart " + subPartIndex.ToString + " of " + subPartCount.ToString, "<GFX,2," + game.Data.HistoricalUnitObj(historicalNr).ID.ToString + "," + tempInt.ToString + ">Click to select unit.", 1, subUnit)
                            End If
                            subPartX += 24
                        End If
                    End If
                Next
            End If
        End If

        ' maxTextWidth follows the widest of the name and HQ lines, so the warning triangle is
        ' placed clear of both.
        maxTextWidth = 0
        If textSize.Width > maxTextWidth Then maxTextWidth = CInt(textSize.Width)

        ' Renaming is offered only on an own unit that has a historical entry. The click area
        ' matches the measured name width.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime AndAlso game.Data.UnitObj(unr).Historical > -1 Then
            'may change name for this unit
            AddMouse(New Rectangle(offsetX + 110, 14 + offsetY, CInt(textSize.Width), 15), "", "Click to change name of unit", 40, -1)
        End If

        ' An HQ with a negative X is off the map. With recon below 2, both the HQ name and the "no
        ' HQ" case become "HQ: ?".
        If game.Data.UnitObj(unr).HQ > -1 Then
            If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).X < 0 Then
                tempString = "HQ offmap: " + game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            Else
                tempString = "HQ: " + game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            End If
            If recon.x < 2 Then
                tempString = "HQ: ?"
            End If
        Else
            tempString = "(has no HQ)"
            If recon.x < 2 Then
                tempString = "HQ: ?"
            End If
        End If
        textSize = g.MeasureString(tempString, game.MarcFont8)
        If textSize.Width > maxTextWidth Then maxTextWidth = CInt(textSize.Width)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8, offsetX + 110, 35 + offsetY, Color.LightGray, False)

        textSize = g.MeasureString(tempString, game.MarcFont8)
        If textSize.Width > maxTextWidth Then maxTextWidth = CInt(textSize.Width)
        'jump to HQ location
        If game.Data.UnitObj(unr).HQ > -1 And (game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0) Then
            If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).X < 0 Then
                AddMouse(New Rectangle(offsetX + 110, 35 + offsetY, CInt(textSize.Width), 15), "HQ is offmap", "It will probably arrive soon.", -1, -1)
            Else
                AddMouse(New Rectangle(offsetX + 110, 35 + offsetY, CInt(textSize.Width), 15), "HQ", "Click to jump to its map location.", 1, -1)
            End If
        End If

        ' txtLog can be Nothing, so it is set to an empty string first. This keeps the .Length
        ' check that follows from failing.
        If IsNothing(game.Data.UnitObj(unr).txtLog) = True Then
            game.Data.UnitObj(unr).txtLog = ""
        End If

        'unit warnings
        If game.Data.UnitObj(unr).txtLog.Length > 1 Then
            tempString = ""
            Dim separators(0) As String
            separators(0) = "#£#"

            If InStr(game.Data.UnitObj(unr).txtLog, "#£#") > 0 Then
                Dim logParts() As String
                logParts = game.Data.UnitObj(unr).txtLog.Split(separators, StringSplitOptions.None)

                For tempInt = 0 To logParts.GetUpperBound(0)
                    If tempString.Length > 1 Then tempString += vbNewLine + vbNewLine
                    tempString = tempString + logParts(tempInt)
                Next
            Else
                tempString = game.Data.UnitObj(unr).txtLog
            End If
            ' The warning triangle goes right after the subpart icons, but never to the left of
            ' the end of the widest text line.
            If subPartX < offsetX + 110 + maxTextWidth Then
                subPartX = offsetX + 110 + maxTextWidth
            End If

            iconBitmap = BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 1)
            DrawMod.DrawSimple(g, iconBitmap, subPartX, 16 + offsetY)
            AddMouse(New Rectangle(subPartX, 16 + offsetY, 36, 36), "UNIT WARNINGS", tempString, -1, -1)

        End If

        ' The narrower 38 px spacing goes with rule variable 727, the same rule that adds the
        ' extra winter column at the end of the row.
        iconSpacing = 41
        If game.Data.RuleVar(727) > 0 Then iconSpacing = 38


        ' Column k is centred at offsetX + 126 + iconSpacing*k, through the +72+36+18 terms. iconX
        ' starts at offsetX + 77 and reaches offsetX + 112 after the first +35, so each icon sits
        ' under its number.
        textX = 108
        iconX = offsetX + 72 + 36 - 35 + 4

        ' Product 6 or higher, with a positive AP reserve and full recon, shows the lowest AP plus
        ' a grey "+reserve" line underneath. The plain branch hides AP as "?" whenever recon is
        ' not 3.
        If (game.Data.Product >= 6 And game.Data.UnitObj(unr).apReserve > 0) And (recon.x >= 3) Then
            tempString = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 0 + 18 - textSize.Width / 2)
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.White, False)
            tempString = "+" & Trim(Str(game.Data.UnitObj(unr).apReserve))
            textSize = g.MeasureString(tempString, game.MarcFont13)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 0 + 18 - textSize.Width / 2)
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont13, textX, 104 + offsetY, Color.LightGray, False)

            iconX = iconX + 35
            iconBitmap = BitmapStore.GetBitmap(game.ICONAP1, 0)
            DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
            AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "ACTION POINTS", "You have " + game.Data.UnitObj(unr).apReserve.ToString + " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
        Else
            tempString = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))

            If recon.x = 2 Then tempString = "?"
            If recon.x < 2 Then tempString = "?"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 0 + 18 - textSize.Width / 2)
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.White, False)

            iconX = iconX + 35
            iconBitmap = BitmapStore.GetBitmap(game.ICONAP1, 0)
            DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
            AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)
        End If

        ' HQ power is shown only with full recon. It is read from the selected unit, not from unr.
        tempInt = game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False)
        tempString = Str(tempInt)
        If recon.x <= 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 1 + 18 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONHQPOW, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "HQ POWER", "The % of control power the HQ has over the Unit. Lower than 100% reduces HQ bonuses.", 0, -1)

        ' Supply consumption is a stored unit field, shown only with full recon.
        tempString = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If recon.x = 2 Then tempString = "?"
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 2 + 18 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.White, False)
        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONSU1, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)


        ' The supply attack column shows "OK" for any non-negative modifier and the number in
        ' orange-red only when it is negative. A hidden "?" is also drawn in orange-red.
        tempInt = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, False, -1, False)
        tempString = Str(tempInt)
        If recon.x <= 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 3 + 18 - textSize.Width / 2)
        If tempInt >= 0 And tempString <> "?" Then
            DrawMod.DrawTextColouredMarc(g, "OK", game.MarcFont8b, textX - 3, 89 + offsetY, Color.White, False)
        Else
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.OrangeRed, False)
        End If


        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONSUPATT, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)

        supplyText = ""

        supplyText = "The percentage of effectiveness of the Unit in different kinds of offensive operations. If below 0 the unit is low on supplies."
        supplyText = supplyText & vbNewLine
        supplyText = supplyText & "---------"

        supplyText = supplyText & vbNewLine
        supplyText = supplyText + "Supply Attack Modifier if attacking for 10 combat rounds: " + tempInt.ToString
        supplyText = supplyText & vbNewLine

        ' Combat rounds the unit can afford, one per 10 AP, rounded down. For example, 47 AP gives
        ' 4 rounds. The tooltip compares 10 rounds (argument -1) with this AP-based count, for
        ' normal and artillery attacks, and with and without fuel.
        combatRounds = CInt(Math.Floor(game.HandyFunctionsObj.GetLowestAp(unr, False) / 10))
        tempInt = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, False, combatRounds, False)
        secondMod = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, False, combatRounds, True)

        supplyText = supplyText + "Supply Attack Modifier if attacking for " + combatRounds.ToString + " combat rounds: " + tempInt.ToString
        supplyText = supplyText & vbNewLine
        supplyText = supplyText + "Supply Attack Modifier if ARTILLERY attacking for " + combatRounds.ToString + " combat rounds: " + secondMod.ToString
        supplyText = supplyText & vbNewLine

        supplyText = supplyText & "---------"
        supplyText = supplyText & vbNewLine

        tempInt = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, True, -1, False)
        supplyText = supplyText + "Combined Supply+Fuel Attack Modifier if attacking for 10 combat rounds: " + tempInt.ToString
        supplyText = supplyText & vbNewLine
        tempInt = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, True, combatRounds, False)
        supplyText = supplyText + "Combined Supply+Fuel Modifier if attacking for " + combatRounds.ToString + " combat rounds: " + tempInt.ToString
        supplyText = supplyText & vbNewLine

        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "SUPPLY ATTACK MODIFIER", supplyText, 0, -1)

        ' The defensive column uses the same rule as the attack column: "OK" at 0 or more,
        ' otherwise the value in light steel blue.
        tempInt = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(game.EditObj.UnitSelected, False)

        tempString = Str(tempInt)
        If recon.x <= 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 4 + 18 - textSize.Width / 2)
        If tempInt >= 0 And tempString <> "?" Then
            DrawMod.DrawTextColouredMarc(g, "OK", game.MarcFont8b, textX - 3, 89 + offsetY, Color.White, False)
        Else
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + offsetY, Color.LightSteelBlue, False)
        End If

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONSUPDEF, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)


        supplyText = ""
        supplyText = "The percentage of effectiveness of the Unit in defensive operations.If below 0 the unit is low on supplies."
        supplyText = supplyText & vbNewLine
        supplyText = supplyText & "---------"

        supplyText = supplyText & vbNewLine
        supplyText = supplyText + "Supply Defensive Modifier (based on 20 combat rounds need): " + tempInt.ToString
        supplyText = supplyText & vbNewLine

        combatRounds = CInt(Math.Floor(game.HandyFunctionsObj.GetLowestAp(unr, False) / 10))
        ' The second defensive value is queried with True and shown as the combined supply+fuel
        ' figure.
        secondMod = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(game.EditObj.UnitSelected, True)
        supplyText = supplyText & "---------"

        supplyText = supplyText & vbNewLine
        supplyText = supplyText + "Combined Supply+Fuel Defensive Modifier (based on 20 combat rounds need): " + secondMod.ToString
        supplyText = supplyText & vbNewLine

        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "SUPPLY DEFENSIVE MODIFIER", supplyText, 0, -1)

        ' breakPercent is used only in the integrity tooltip text.
        breakPercent = game.HandyFunctionsObj.GetBreakPercent(unr)

        ' Battlegroups count as 0 power points and show "BG" instead of a percentage. textOffsetY
        ' moves that text down 1 px.
        powerPoints = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then powerPoints = 0
        startPower = game.HandyFunctionsObj.GetStartPower(unr)

        'Integrity
        If startPower = 0 Then
            tempString = "100"
        Else
            tempString = CStr(System.Math.Min(100, CInt(powerPoints / startPower * 100)))
        End If

        textOffsetY = 0
        If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then
            tempString = "BG"
            textOffsetY = 1

        End If

        If recon.x = 2 Then tempString = "?"
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 5 + 18 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONIN1, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)


        toeText = ""
        ' The TOE comparison is built only for own units with a historical entry. It compares the
        ' predefined template for this subpart (GetPreDef) with the unit's current troops.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).Historical > -1 Then

            subPart = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).SubParts(game.Data.UnitObj(unr).HistoricalSubPart)

            'default unit from TOE
            Dim uniqPerson As New SimpleList
            If subPart > -1 Then
                sourceUnit = game.HandyFunctionsObj.GetPreDef(subPart)
                For tempInt = 0 To game.Data.UnitObj(sourceUnit).SFCount
                    sfNr = game.Data.UnitObj(sourceUnit).SFList(tempInt)
                    sfType = game.Data.SFObj(sfNr).Type
                    sfPeople = game.Data.SFObj(sfNr).People
                    If game.Data.SFTypeObj(sfType).ReinforcementType > -1 Then
                        ' Only troop types with a reinforcement type are counted. Qty is added as
                        ' weight, keyed by reinforcement type, and People is passed along so that
                        ' FindWeight can match on the same Data1 later.
                        uniqPerson.AddWeight(game.Data.SFTypeObj(sfType).ReinforcementType, game.Data.SFObj(sfNr).Qty, sfPeople, 0, 0, 0, 0, True, True, False)
                    End If
                Next
            End If

            'current unit
            Dim uniqPersonTaken As New SimpleList
            If subPart > -1 Then
                sourceUnit = unr
                For tempInt = 0 To game.Data.UnitObj(sourceUnit).SFCount
                    sfNr = game.Data.UnitObj(sourceUnit).SFList(tempInt)
                    sfType = game.Data.SFObj(sfNr).Type
                    sfPeople = game.Data.SFObj(sfNr).People
                    If game.Data.SFTypeObj(sfType).ReinforcementType > -1 Then
                        uniqPersonTaken.AddWeight(game.Data.SFTypeObj(sfType).ReinforcementType, game.Data.SFObj(sfNr).Qty, sfPeople, 0, 0, 0, 0, True, True, False)
                    End If
                Next
            End If

            If uniqPerson.Counter > -1 Then
                toeText += vbNewLine
                toeText += vbNewLine
                toeText += "Table of equipment and organization (TOE)" + vbNewLine
                ' ReverseSort orders the template list before the rows are written.
                uniqPerson.ReverseSort()

                Dim toeIdeal As Integer
                Dim toeCurrent As Integer

                toeText += "CUR" + vbTab + "IDEAL" + vbTab + "REINFORCEMENT TYPE" & vbNewLine

                For tempInt = 0 To uniqPerson.Counter
                    ' Reinforcement type 0 is skipped. Both columns are scaled by that type's
                    ' ReinfRatio. For example, 10 troops in the template with ratio 2 give IDEAL
                    ' 20, and 7 in the unit give CUR 14.
                    If uniqPerson.Id(tempInt) > 0 Then
                        toeIdeal = uniqPerson.Weight(tempInt) * game.Data.ReinfRatio(uniqPerson.Id(tempInt))
                        toeCurrent = uniqPersonTaken.FindWeight(uniqPerson.Id(tempInt), uniqPerson.Data1(tempInt), -1, -1, -1, -1) * game.Data.ReinfRatio(uniqPerson.Id(tempInt))
                        toeText += toeCurrent.ToString + vbTab + toeIdeal.ToString + vbTab + game.Data.ReinfName(uniqPerson.Id(tempInt)) + vbNewLine
                    End If
                Next
            Else
                ' With no template entries at all, a non-battlegroup gets a note about irregular
                ' settings.
                If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = False Then
                    toeText += vbNewLine
                    toeText += vbNewLine
                    toeText += "Note: Irregular settings. Unit is neither a battlegroup nor has it a TOE."
                End If
            End If
        End If

        ' For a battlegroup, the TOE text decides the label: an empty TOE means a short-term BG,
        ' while a filled TOE means a long-term BG and is appended after that label.
        If tempString = "BG" Then
            If toeText = "" Then
                toeText = vbNewLine + vbNewLine + "This is a short-term battlegroup (SBG) that has been created by player during scenario play."
            Else
                toeText = vbNewLine + vbNewLine + "This is a long-term battlegroup (LBG) that existed before scenario start. It will receive replacement troops. " + toeText
            End If
            AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "INTEGRITY", "Unit is a battlegroup (BG) and will break if it panicks." + toeText, 0, -1)
        Else
            AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "INTEGRITY", "Current integrity is " + tempString + "%." + vbNewLine + "If unit drops below " + Trim(Str(breakPercent)) + "% it has a chance to break when panicking." + vbNewLine + "Note that any unit can break when retreating (orderly or panick) below 50 power points." + toeText, 0, -1)
        End If

        ' The max-readiness column exists only when rule variable 399 is positive, and it shifts
        ' every later column one step right.
        If game.Data.RuleVar(399) > 0 Then
            tempInt = game.HandyFunctionsObj.GetAverageVigor(unr)
            If recon.x = 2 Then
                ' Partial recon (2) scrambles the value. reconRatio = recon.y / (RuleVar 56 -
                ' RuleVar 55), and factor falls between reconRatio and 2 - reconRatio. For
                ' example, a ratio of 0.5 gives a factor of 0.5–1.5, so vigor 60 shows between 30
                ' and 89, clamped to 0–100.
                game.HandyFunctionsObj.RandomizeForUnit(unr, tempInt)

                reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                spread = (1 - reconRatio) * 2
                factor = Rnd() * (spread) + reconRatio
                tempInt = CInt(Int(tempInt * factor))
                If tempInt < 0 Then tempInt = 0
                If tempInt > 100 Then tempInt = 100
            End If
            ' Max readiness = ceil(sqrt(vigor) * 10), capped at 100. For example, vigor 49 gives
            ' 70 and vigor 25 gives 50. The tooltip shows the vigor value after any scrambling.
            maxReadiness = CInt(Math.Ceiling(Math.Ceiling(Math.Sqrt(tempInt) * 10)))
            If maxReadiness > 100 Then maxReadiness = 100

            tempString = Str(maxReadiness)
            If recon.x < 2 Then tempString = "?"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 6 + 18 - textSize.Width / 2)
            textOffsetY = -1
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)

            iconX = iconX + iconSpacing
            iconBitmap = BitmapStore.GetBitmap(game.ICONVIGOR, 0)
            DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
            AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "MAX READINESS", "Vigor (" + tempInt.ToString + ") limits the maximum readiness. Vigor can be recovered by not moving and not initiating combat, preferably without being attacked and outside enemy ZOC and at night.", 0, -1)
        End If

        ' Readiness, experience and morale each use the same partial-recon scramble and 0–100
        ' clamp. Below recon 2 they show "?".
        tempInt = game.HandyFunctionsObj.GetAverageRdn(unr)
        If recon.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, tempInt)

            reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            spread = (1 - reconRatio) * 2
            factor = Rnd() * (spread) + reconRatio
            tempInt = CInt(Int(tempInt * factor))
            If tempInt < 0 Then tempInt = 0
            If tempInt > 100 Then tempInt = 100
        End If

        tempString = Str(tempInt)
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 7 + 18 - textSize.Width / 2)
        textOffsetY = -1
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONRD1, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)


        tempInt = game.HandyFunctionsObj.GetAverageXp(unr)
        If recon.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, tempInt)

            reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            spread = (1 - reconRatio) * 2
            factor = Rnd() * (spread) + reconRatio
            tempInt = CInt(Int(tempInt * factor))
            If tempInt < 0 Then tempInt = 0
            If tempInt > 100 Then tempInt = 100
        End If

        tempString = Str(tempInt)
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 8 + 18 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        ' The varied experience icon is a strip of 32x44 frames. 0–10 gives frame 0, 11–20 gives
        ' frame 1, and higher values give 1 + ceil((xp-20)/5), so 21–25 gives 2 and 26–30 gives 3,
        ' capped at 8, which covers 51 and up.
        If game.Data.Product >= 6 And game.ICONEX1_VARIED > 0 Then
            If tempInt <= 10 Then expFrame = 0
            If tempInt >= 11 And tempInt <= 20 Then expFrame = 1
            If tempInt >= 21 Then expFrame = 1 + CInt(Val(Math.Ceiling((tempInt - 20) / 5)))
            If expFrame < 0 Then expFrame = 0
            If expFrame > 8 Then expFrame = 8

            iconBitmap = BitmapStore.GetBitmap(game.ICONEX1_VARIED, 0)
            DrawMod.DrawSimplePart2(g, iconBitmap, New Rectangle(32 * expFrame, 0, 32, 44), New Rectangle(iconX, 64 + offsetY, 32, 44))
        Else
            iconBitmap = BitmapStore.GetBitmap(game.ICONEX1, 0)
            DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + textOffsetY + offsetY)
        End If

        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)


        ' Base morale in the tooltip always comes from the real data, even when the displayed
        ' morale was scrambled.
        tempInt = game.HandyFunctionsObj.GetAverageMor(unr)

        If recon.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, tempInt)

            reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            spread = (1 - reconRatio) * 2
            factor = Rnd() * (spread) + reconRatio
            tempInt = CInt(Int(tempInt * factor))
            If tempInt < 0 Then tempInt = 0
            If tempInt > 100 Then tempInt = 100
        End If

        tempString = Str(tempInt)
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 9 + 18 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONMO1, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "MORALE", "High morale reduces chance on unit panicking." + vbNewLine + "Base morale is " + game.HandyFunctionsObj.GetAverageBaseMor(unr).ToString + ".", 0, -1)

        ' Entrenchment uses the same scramble as the columns before it, but is clamped to 0–999,
        ' not 100. Its text is centred 3 px further left (+15 instead of +18).
        tempInt = game.HandyFunctionsObj.GetAverageEntrench(unr)

        If recon.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, tempInt)

            reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            spread = (1 - reconRatio) * 2
            factor = Rnd() * (spread) + reconRatio
            tempInt = CInt(Int(tempInt * factor))
            If tempInt < 0 Then tempInt = 0
            If tempInt > 999 Then tempInt = 999
        End If

        tempString = Str(tempInt)
        If recon.x < 2 Then tempString = "?"
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 10 + 15 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + offsetY, Color.White, False)
        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONEN1, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)
        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)


        'current engineer points
        engineerPoints = 0
        ' Engineer points are the sum of the positive EP values over all SFs in the unit.
        For tempInt = 0 To game.Data.UnitObj(unr).SFCount
            sfNr = game.Data.UnitObj(unr).SFList(tempInt)
            If game.Data.SFObj(sfNr).EP > 0 Then
                engineerPoints += game.Data.SFObj(sfNr).EP
            End If
        Next

        ' Partial recon scales the EP total by the recon factor, but the value is then hidden
        ' anyway, because this column shows "?" whenever recon is not 3 and moves the text down 1
        ' px.
        If recon.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, 0)

            reconRatio = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            spread = (1 - reconRatio) * 2
            factor = Rnd() * (spread) + reconRatio
            engineerPoints = CInt(Int(engineerPoints * factor))
            If tempInt < 0 Then tempInt = 0
            If tempInt > 999 Then tempInt = 999
        End If

        tempString = Str(engineerPoints)
        extraOffsetY = 0
        If recon.x < 3 Then tempString = "?" : extraOffsetY = 1
        textSize = g.MeasureString(tempString, game.MarcFont8b)
        textX = CInt(offsetX + 72 + 36 + iconSpacing * 11 + 15 - textSize.Width / 2)
        DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX, 88 + textOffsetY + extraOffsetY + offsetY, Color.White, False)

        iconX = iconX + iconSpacing
        iconBitmap = BitmapStore.GetBitmap(game.ICONEP, 0)
        DrawMod.DrawSimple(g, iconBitmap, iconX, 64 + offsetY)

        bridgeText = "EP are needed to repair bridges."

        ' Lists each river type's bridge repair cost, which is BridgeCostModifier times the EP
        ' cost of bridge 0. Costs of 9999 or more are listed as never repairable. Costs of 0 or
        ' less are left out. bridgeCostSeen marks costs already listed, so a second river type
        ' with the same cost, say 30 EP, is not repeated.
        ReDim bridgeCostSeen(9999)
        For tempInt = 0 To game.Data.RiverTypeCounter
            bridgeCost = CInt(game.Data.RiverTypeObj(tempInt).BridgeCostModifier * game.Data.BridgeObj(0).EPCost)
            If bridgeCost >= 9999 Then
                bridgeText = bridgeText & vbNewLine & "Bridge over " & game.Data.RiverTypeObj(tempInt).Name & " can never be repaired. No matter the EP available."
            ElseIf bridgeCost > 0 Then
                If bridgeCostSeen(bridgeCost) = 0 Then
                    bridgeCostSeen(bridgeCost) = 1
                    bridgeText = bridgeText & vbNewLine & "Bridge over " & game.Data.RiverTypeObj(tempInt).Name & " can be repaired for " & bridgeCost.ToString & " EP."
                End If
            End If
        Next

        AddMouse(New Rectangle(iconX - 4, 60 + offsetY, 35, 50), "ENGINEER POINTS", bridgeText, 0, -1)

        ' The uncertainty column appears only when uncertainty is on and the unit is your own. It
        ' is drawn as a coloured block instead of a bitmap.
        If game.Data.UncertaintyOn = True And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.Data.UnitObj(unr).uncertaintyRollsCount > 0 Then
                ' The average roll is total rolls divided by their count, rounded by CInt. For
                ' example, 37 over 10 gives 4. With no rolls, avgRoll stays 0 and is shown as "?"
                ' with a "no clue" tooltip.
                avgRoll = CInt(game.Data.UnitObj(unr).uncertaintyRolls / game.Data.UnitObj(unr).uncertaintyRollsCount)
            Else
                avgRoll = 0
            End If

            tempString = Str(game.Data.UnitObj(unr).uncertaintyRollsCount)
            If recon.x < 2 Then tempString = "?"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 12 + 10 - textSize.Width / 2)
            iconX += iconSpacing
            DrawMod.DrawBlock(g, iconX, 62 + offsetY - 3, 22, 4, 60, 60, 0, 255)
            DrawMod.DrawBlock(g, iconX, 66 + offsetY - 3, 22, 22, 120, 120, 60, 255)
            tempString = avgRoll.ToString
            If avgRoll = 0 Then tempString = "?"
            DrawMod.DrawTextColouredMarcCenter(g, tempString, game.MarcFont3, iconX + 12, 67 + offsetY - 3, Color.FromArgb(255, 255, 255, 255), False)
            tempString = "During uncertainty roll will probably roll a " + avgRoll.ToString + "."
            If avgRoll = 0 Then tempString = "Unit has not yet seen performance in combat and we have no clue at all of what it will probably roll."

            AddMouse(New Rectangle(textX, 62 + offsetY, 22, 48), "AVERAGE UNCERTAINTY ROLL", tempString + vbNewLine + "Based on " + game.Data.UnitObj(unr).uncertaintyRollsCount.ToString + " combat rolls.", 0, -1)
            tempString = Str(game.Data.UnitObj(unr).uncertaintyRollsCount)
            If recon.x < 2 Then tempString = "?"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            ' Centres the roll count under the 22 px block, starting from that column's textX.
            textX = CInt(textX + (11 - (textSize.Width / 2)))
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, textX - 1, 88 + offsetY, Color.LightGray, False)
        End If


        'winter preparedness
        If game.Data.RuleVar(727) > 0 AndAlso game.Data.UnitObj(unr).Regime = game.Data.Turn AndAlso game.Data.UnitObj(unr).Historical > -1 Then
            winterPoints = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4501) 'pts
            winterPercent = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4502) 'perc ratio
            winterFactor = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4503) 'and factor
            troopUnits = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4504) 'trp units
            troopFactor = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4505) 'trp units multiplication factor vs perc

            ' The effective cold level comes from the weather library rule call, with mode 4, and
            ' is drawn next to a snowflake.
            coldLevel = CInt(game.EventRelatedObj.ExecHardcodedDC_VRWeatherLibrary_RulePercentage(unr, -1, 4))
            tempString = winterPercent.ToString + "%"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            textX = CInt(offsetX + 72 + 36 + iconSpacing * 13 + 20 - textSize.Width / 2)

            iconX += iconSpacing

            DrawMod.DrawBlock(g, iconX, 62 + offsetY - 3, 37, 4, 0, 60, 60, 255)
            DrawMod.DrawBlock(g, iconX, 66 + offsetY - 3, 37, 22, 60, 120, 120, 255)
            tempString = coldLevel.ToString
            ' A single-digit cold level leaves more room, so the snowflake moves 5 px right to
            ' stay balanced inside the 37 px block.
            If coldLevel < 10 Then
                DrawMod.DrawTextColouredMarcCenter(g, "❄", game.MarcFont3, iconX + 14, 67 + offsetY - 3, Color.FromArgb(255, 255, 255, 255), False)
            Else
                DrawMod.DrawTextColouredMarcCenter(g, "❄", game.MarcFont3, iconX + 9, 67 + offsetY - 3, Color.FromArgb(255, 255, 255, 255), False)
            End If
            DrawMod.DrawTextColouredMarcCenter(g, tempString, game.MarcFont3, iconX + 27, 67 + offsetY - 3, Color.FromArgb(255, 255, 255, 255), False)


            ' The tooltip body comes from the weather library info call, with mode 1. The title
            ' shows both the preparedness percentage and the cold level.
            tempString = game.EventRelatedObj.ExecHardcodedDC_VRWeatherLibrary_Info(unr, 1)

            AddMouse(New Rectangle(iconX - 2, 62 + offsetY, 41, 48), "WINTER-PREPAREDNESS (" + winterPercent.ToString + "%) & EFFECTIVE COLD LEVEL (" + coldLevel.ToString + ")", tempString, 0, -1)
            ' The preparedness percentage is drawn in grey, centred under the winter block.
            tempString = winterPercent.ToString + "%"
            textSize = g.MeasureString(tempString, game.MarcFont8b)
            DrawMod.DrawTextColouredMarc(g, tempString, game.MarcFont8b, CInt(iconX + 15 - (textSize.Width / 2)), 88 + offsetY, Color.LightGray, False)
        End If

    End Sub


End Class
