' The card and interface helpers.
Partial Public Class HandyFunctionsclass

    ''' <summary>Name of the scenario's UDS management tab tabNr; "" when the scenario defines none.
    ''' The scenario event scripts that would define these tabs are not part of this program.</summary>
    Public Function GetUDSmanagementTabName(ByVal tabNr As Integer, ByVal flag As Boolean) As String
        Return ""
    End Function

    ''' <summary>True when some hex of map 0 has areaValue in area slot areaSlot, so the card has a hex to pick.</summary>
    Public Function CardSelectHexTestPossible(ByVal card As Integer, ByVal areaSlot As Integer, ByVal areaValue As Integer) As Boolean
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).AreaCode(areaSlot) = areaValue Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>True when the card's pre-event marked some unit as a target (TempUnitSelectable).</summary>
    Public Function CardSelectUnitTestPossible(ByVal card As Integer) As Boolean
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).TempUnitSelectable Then Return True
        Next
        Return False
    End Function
End Class
