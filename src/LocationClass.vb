''' <summary>A location (town, supply base, industry, fort) on a hex.</summary>
<Serializable()> Public Class LocationClass
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public Name As String = ""
    Public People As Integer
    Public HQ As Integer = -1
    Public StructuralPts As Integer
    Public startTurnStructuralPts As Integer
    ' Supply base mode 1-5; supplyBaseFixed > 0 locks it.
    Public supplyBaseMode As Integer = 1
    Public supplyBaseFixed As Integer
    Public supply As Integer
    Public fuel As Integer
    Public supplyIn As Integer
    Public supplyReq As Integer
    Public fuelIn As Integer
    Public fuelReq As Integer
    Public supplyOutUnits As Integer
    Public fuelOutUnits As Integer
    Public supplyEvacuated As Integer
    Public fuelEvacuated As Integer
    Public supplyDestroyed As Integer
    Public fuelDestroyed As Integer
    Public items As ItemList
    ' Item log: LogCounter is the last used index.
    Public LogCounter As Integer = -1
    Public LogType() As Integer
    Public LogData1() As Integer
    Public LogData2() As Integer
    Public LogData3() As Integer
    ' Production slots 0-3: item (-1 none), carried-over points and share.
    Public Production() As Integer
    Public ProdPointRemainder() As Integer
    Public ProdPercent() As Integer

    Public Sub New()
        ReDim LogType(0)
        ReDim LogData1(0)
        ReDim LogData2(0)
        ReDim LogData3(0)
        ReDim Production(3)
        For i As Integer = 0 To Production.GetUpperBound(0)
            Production(i) = -1
        Next
        ReDim ProdPointRemainder(3)
        ReDim ProdPercent(3)
    End Sub
End Class
