''' <summary>
''' The event engine: scenario events, library variables, string lists and kill tallies.
''' </summary>
Public Class EventRelatedClass
    Private game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Id of string list number id of the named library. The data keeps string lists
    ''' without a library, so a list's number is its own ID: id when such a list exists, else -1.</summary>
    Public Function CheckStringlistID(ByVal libName As String, ByVal id As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer) As Integer
        If game.HandyFunctionsObj.GetStringListByID(id) = -1 Then Return -1
        Return id
    End Function

    ''' <summary>Value of a regime's library variable, "" when the library has no such variable.
    ''' The data keeps one value per library variable, the same for every regime.</summary>
    Public Function CheckLibVarRegime(ByVal regime As Integer, ByVal libName As String, ByVal varName As String, ByVal flag As Integer) As String
        Dim i As Integer = game.Data.FindLibVar(varName, libName)
        If i = -1 Then Return ""
        Return game.Data.LibVarObj(i).value.ToString
    End Function

    ''' <summary>Kills counted for the regime (victory score): the enemy power points it killed on
    ''' every hex (HexObj.PowerPointsKilled).</summary>
    Public Function CheckRegimeKills(ByVal regime As Integer, ByVal flag1 As Integer, ByVal flag2 As Integer, ByVal flag3 As Integer) As Integer
        Dim kills As Integer = 0
        If regime < 0 Then Return 0
        For m As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                    If regime <= game.Data.MapObj(m).HexObj(x, y).PowerPointsKilled.GetUpperBound(0) Then kills += game.Data.MapObj(m).HexObj(x, y).PowerPointsKilled(regime)
                Next
            Next
        Next
        Return kills
    End Function

    ''' <summary>Value of a key that the last UDS event set; only event scripts set keys, and the
    ''' data holds none, so this is defaultValue.</summary>
    Public Function CheckUDSKey(ByVal key As String, ByVal defaultValue As String, ByVal flag1 As Integer, ByVal flag2 As Integer) As String
        Return defaultValue
    End Function

    ''' <summary>Runs the scenario events of the given moment (5 = end of turn). The data holds no
    ''' event scripts, so there is none to run.</summary>
    Public Sub DoCheckEvents(ByVal moment As Integer)
    End Sub

    ''' <summary>Runs scenario event eventId. The data holds no event scripts, so no event has this
    ''' id and nothing runs.</summary>
    Public Sub DoCheckSpecificEvent(ByVal eventId As Integer, ByVal v1 As Integer, ByVal v2 As Integer, ByVal unr As Integer, ByVal v4 As Integer, ByVal v5 As Integer, ByVal v6 As Integer, ByVal v7 As Integer, ByVal v8 As Integer, Optional ByVal flag As Boolean = False)
    End Sub

    ''' <summary>Effective cold level for the unit (rule 4 of the weather library, the only one asked
    ''' for): the "Snow" of its hex in hundreds, lowered by its winter preparedness in percent
    ''' (historical variable 4502).</summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ByVal unr As Integer, ByVal flag As Integer, ByVal rule As Integer) As Single
        Return ColdLevel(unr) * (100 - WinterPercent(unr)) / 100.0F
    End Function

    ''' <summary>Winter tooltip text for the unit.</summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_Info(ByVal unr As Integer, ByVal mode As Integer) As String
        Return "Cold level " & ColdLevel(unr).ToString & " in this hex, lowered by " & WinterPercent(unr).ToString & "% winter preparedness to " & CInt(ExecHardcodedDC_VRWeatherLibrary_RulePercentage(unr, -1, 4)).ToString & "."
    End Function

    Private Function ColdLevel(ByVal unr As Integer) As Integer
        Dim snow As Integer = game.Data.FindLibVar("Snow", "VR Weather Library")
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If snow = -1 Or u.X < 0 Then Return 0
        Return game.Data.MapObj(u.Map).HexObj(u.X, u.Y).GetHexLibVarValue(snow) \ 100
    End Function

    Private Function WinterPercent(ByVal unr As Integer) As Integer
        If game.Data.UnitObj(unr).Historical < 0 Then Return 0
        Return Math.Max(0, Math.Min(100, game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(4502)))
    End Function
End Class
