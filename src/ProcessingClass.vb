''' <summary>
''' Carries out orders: movement, transfers, bridges, march mode and action cards.
''' </summary>
Partial Public Class ProcessingClass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    Public Function ExecuteMovement(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer) As OrderResult
        Throw New NotImplementedException() ' issue 7: ExecuteMovement
    End Function

    ''' <summary>Places the unit elsewhere in the editor, without rules.</summary>
    Public Sub EditorMovement(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer)
        Throw New NotImplementedException() ' issue 7: movement
    End Sub

    Public Function LIS_DoStrategicTransfer(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        Throw New NotImplementedException() ' issue 7: transfers
    End Function

    ''' <summary>Orders the unit to demolish the bridge on the given side (0-5) of its hex.</summary>
    Public Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal side As Integer) As OrderResult
        Throw New NotImplementedException() ' issue 7: bridges
    End Function

    Public Sub GoToMarchMode(ByVal unr As Integer)
        Throw New NotImplementedException() ' issue 7: move modes
    End Sub

    Public Sub LocationProductionPrognosis()
        Throw New NotImplementedException() ' issue 9: production prognosis
    End Sub

    ''' <summary>Runs the pre-event of the card in slot of the current regime's hand.</summary>
    Public Sub PlayCardPreEvent(ByVal slot As Integer)
        PlayCardPreEvent(game.Data.Turn, slot)
    End Sub

    ''' <summary>Plays the card in slot of the current regime's hand.</summary>
    Public Sub PlayCard(ByVal slot As Integer)
        PlayCard(game.Data.Turn, slot, False)
    End Sub

End Class
