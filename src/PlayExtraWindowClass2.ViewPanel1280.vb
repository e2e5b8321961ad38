Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws the panel that the tab strips chose. SetViewModeExtraNr: 0 the unit, 101 the supply
    ''' base, 102 the hex (SetViewMode4: 0 stats, 1 fire). For the unit, SetViewMode: 0 troops,
    ''' 1 details, 2 combat setup (only while the Com tab is enabled, else troops), 3 officer.
    ''' </summary>
    Sub DrawViewPanel1280(ByVal g As Graphics)
        CurrentView = game.EditObj.SetViewMode
        currentView4 = game.EditObj.SetViewMode4
        If CurrentView = 2 And Array.IndexOf(New Integer() {2, 11, 12, 13, 14, 15}, game.EditObj.OrderType) < 0 Then CurrentView = 0
        Select Case game.EditObj.SetViewModeExtraNr
            Case 101
                DrawLocInfo1280(g)
            Case 102
                DrawHexInfo1280(g)
                OtherUnits1280(g)
            Case Else
                If game.EditObj.HideUnit <> 0 And game.EditObj.UnitSelected > -1 Then
                    DrawUnitInfo1280(g, game.EditObj.UnitSelected)
                    Select Case CurrentView
                        Case 1 : DetailTab1280(g)
                        Case 2 : CombatTab1280(g)
                        Case 3 : OfficerTab1280(g)
                        Case Else : TroopTab1280(g)
                    End Select
                    DrawMidTabs1280(g, CurrentView)
                End If
        End Select
        If game.SelectX > -1 Then DrawLeftTabs1280(g, game.EditObj.SetViewModeExtraNr)
    End Sub
End Class
