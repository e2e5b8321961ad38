' Playing action cards.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Works out what the card in hand slot of the regime can target. Units are marked by its
    ''' PreExecuteEvent (TempUnitSelectable), hexes by the area codes the event writes; the data
    ''' holds no event scripts, so with none run no unit is marked.
    ''' </summary>
    Public Sub PlayCardPreEvent(ByVal regime As Integer, ByVal slot As Integer)
        Dim card As Integer = game.Data.RegimeObj(regime).ActionCard(slot)
        For u As Integer = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).TempUnitSelectable = False
        Next
        If game.Data.ActionCardObj(card).PreExecuteEvent > -1 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(card).PreExecuteEvent, 0, 0, -1, 0, 0, 0, 0, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Plays the card in hand slot of the regime: pays its PP and takes it from the hand. A card
    ''' whose PP the regime lacks is refused and stays in hand. The card's fields name no other
    ''' effect (its effect would be a scenario event script, which the data does not hold).
    ''' </summary>
    Public Sub PlayCard(ByVal regime As Integer, ByVal slot As Integer, ByVal flag As Boolean)
        With game.Data.RegimeObj(regime)
            If slot < 0 Or slot > .ActionCardCounter Then Exit Sub
            Dim card As ActionCardClass = game.Data.ActionCardObj(.ActionCard(slot))
            If card.PPCost > 0 Then
                If .ResPts < card.PPCost Then Exit Sub
                .ResPts -= card.PPCost
            End If
            For i As Integer = slot To .ActionCardCounter - 1
                .ActionCard(i) = .ActionCard(i + 1)
            Next
            .ActionCardCounter -= 1
            ReDim Preserve .ActionCard(Math.Max(0, .ActionCardCounter))
        End With
    End Sub
End Class
