''' <summary>
''' The event engine: scenario events, library variables, string lists and kill tallies.
''' </summary>
Public Class EventRelatedClass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Id of string list number id of the named library.</summary>
    Public Function CheckStringlistID(ByVal libName As String, ByVal id As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function

    ''' <summary>Value of a regime's library variable.</summary>
    Public Function CheckLibVarRegime(ByVal regime As Integer, ByVal libName As String, ByVal varName As String, ByVal flag As Integer) As String
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function

    ''' <summary>Kills counted for the regime (victory score).</summary>
    Public Function CheckRegimeKills(ByVal regime As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer, ByVal flag3 As Integer) As Integer
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function

    Public Function CheckUDSKey(ByVal key As String, ByVal defaultValue As String, ByVal flag1 As Integer, ByVal flag2 As Integer) As String
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function

    ''' <summary>Runs the events of the given moment (5 = end of turn).</summary>
    Public Sub DoCheckEvents(ByVal moment As Integer)
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Sub

    Public Sub DoCheckSpecificEvent(ByVal eventId As Integer, ByVal v1 As Integer, ByVal v2 As Integer, ByVal unr As Integer, ByVal v4 As Integer, ByVal v5 As Integer, ByVal v6 As Integer, ByVal v7 As Integer, ByVal v8 As Integer, Optional ByVal flag As Boolean = False)
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Sub

    ''' <summary>Effective cold level for the unit.</summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ByVal unr As Integer, ByVal flag As Integer, ByVal rule As Integer) As Single
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function

    ''' <summary>Winter tooltip text for the unit.</summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_Info(ByVal unr As Integer, ByVal mode As Integer) As String
        Throw New NotImplementedException() ' issue 10: EventRelatedClass
    End Function
End Class
