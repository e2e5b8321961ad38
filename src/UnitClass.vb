''' <summary>A unit on the map: position, owner, its sub-formations, standing orders and working values.</summary>
<Serializable()> Public Class UnitClass
    ' Position; X is -1 while the unit is carried (OnBoard is then the carrier).
    Public X As Integer = -1
    Public Y As Integer = -1
    Public Map As Integer
    Public Regime As Integer = -1
    Public Name As String = ""
    Public IsHQ As Boolean
    ' Parent HQ unit, -1 for none.
    Public HQ As Integer = -1
    Public Historical As Integer = -1
    Public HistoricalSubPart As Integer
    ' -1 for a real unit, otherwise a template.
    Public PreDef As Integer = -1
    Public attachedTo As Integer = -1
    Public OnBoard As Integer = -1
    Public AIid As Integer
    ' Sub-formations: SFCount is the last used index of SFList.
    Public SFCount As Integer = -1
    Public SFList() As Integer
    Public PassengerCounter As Integer = -1
    Public PassengerList() As Integer
    Public TransportCounter As Integer = -1
    Public TransportList() As Integer
    Public DidMove As Boolean
    Public DidAttack As Boolean
    Public FreeCombatX As Integer = -1
    Public LastAP As Integer = -1
    Public apReserve As Integer
    ' 0 combat, 1 march.
    Public moveMode As Integer
    Public FireBrigadeMode As Integer
    Public autoMoveX As Integer = -1
    Public autoMoveY As Integer = -1
    Public defLineModeHisID As Integer = -1
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public Spotted As Boolean
    Public Identified As Boolean
    ' Standing orders.
    Public SODefendPercent As Integer
    Public SOInterceptFire As Integer = 100
    Public SOInterceptRdnStop As Integer
    Public SOReplacementPercent As Integer = 100
    Public SOSupReqPercent As Integer = 100
    ' Supply and fuel.
    Public Supply As Integer
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyOut As Integer
    Public SupplyReq As Integer
    Public SupplyLost As Integer
    Public SupplyConsume As Integer = 100
    Public Fuel As Integer
    Public FuelReceived As Integer
    Public FuelRequested As Integer
    Public supplyBaseSupplyIn As Integer
    Public supplyBaseFuelIn As Integer
    Public StockpileCurrent As Single
    ' Replacement and item log: LogCounter is the last used index.
    Public LogCounter As Integer = -1
    Public LogType() As Integer
    Public LogData1() As Integer
    Public LogData2() As Integer
    Public LogData3() As Integer
    Public items As ItemList
    ' Warnings separated by "#£#".
    Public txtLog As String = ""
    Public uncertaintyRolls As Integer
    Public uncertaintyRollsCount As Integer
    ' Delegation.
    Public AIGroup As Integer = -1
    Public sandAIGroup As Integer = -1
    Public sandAISubfront As Integer = -1
    Public sandAItargetX As Integer = -1
    Public sandAItargetY As Integer = -1
    ' Working values of the computer player and the windows.
    Public TempCategory As Integer
    Public TempCategory2 As Integer
    Public TempType As Integer = -1
    Public TempUnitPower As Integer
    Public TempUnitPowerAbs As Integer
    Public TempUnitPowerWithoutMatrixAbs As Integer
    Public TempTopUnit As Boolean
    Public TempTopUnitAbsolute As Boolean
    Public TempJustArrivedFromReserve As Boolean
    Public TempProtector As Boolean
    Public TempLisItemPercentage As Integer
    Public TempX As Integer
    Public TempY As Integer
    <NonSerialized()> Public tempCoords As CoordList
    Public tempCanAttack As Boolean
    Public TempUnitSelectable As Boolean

    Public Sub New()
        ReDim SFList(0)
        ReDim PassengerList(0)
        ReDim TransportList(0)
        ReDim LogType(0)
        ReDim LogData1(0)
        ReDim LogData2(0)
        ReDim LogData3(0)
    End Sub

    ''' <summary>X of the hex the unit is on; for a carried unit the carrier's.</summary>
    Public Function RealX(ByVal game As GameClass) As Integer
        If X = -1 And OnBoard > -1 Then Return game.Data.UnitObj(OnBoard).RealX(game)
        Return X
    End Function

    ''' <summary>Y of the hex the unit is on; for a carried unit the carrier's.</summary>
    Public Function RealY(ByVal game As GameClass) As Integer
        If X = -1 And OnBoard > -1 Then Return game.Data.UnitObj(OnBoard).RealY(game)
        Return Y
    End Function

    Public Sub AddSF(ByVal sf As Integer)
        SFCount += 1
        If SFCount > SFList.GetUpperBound(0) Then ReDim Preserve SFList(SFCount)
        SFList(SFCount) = sf
    End Sub

    Public Sub RemoveSF(ByVal sf As Integer)
        For i As Integer = 0 To SFCount
            If SFList(i) = sf Then
                For j As Integer = i To SFCount - 1
                    SFList(j) = SFList(j + 1)
                Next
                SFCount -= 1
                Exit Sub
            End If
        Next
    End Sub
End Class
