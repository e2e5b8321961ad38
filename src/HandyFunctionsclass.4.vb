' The card and interface helpers.
Partial Public Class HandyFunctionsclass

    Public Function GetUDSmanagementTabName(ByVal tabNr As Integer, ByVal flag As Boolean) As String
        Throw New NotImplementedException() ' issue 10: top bar
    End Function

    Public Function CardSelectHexTestPossible(ByVal card As Integer, ByVal areaSlot As Integer, ByVal areaValue As Integer) As Boolean
        Throw New NotImplementedException() ' issue 10: action cards
    End Function

    Public Function CardSelectUnitTestPossible(ByVal card As Integer) As Boolean
        Throw New NotImplementedException() ' issue 10: action cards
    End Function
End Class
