Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>The whole game's data: the map, units, regimes and rules. Saved and loaded whole.</summary>
<Serializable()> Public Class DataClass
    Public Name As String = ""
    ' Path of a game to load, set by a card; "" for none.
    Public LoadGame As String = ""
    ' Game variant switches.
    Public Product As Integer
    Public SubProduct As Integer
    Public GameID As Integer
    ' Round 0 is the editor; Turn is the regime whose turn it is.
    Public Round As Integer
    Public Turn As Integer
    ' Winning regime, -1 for none.
    Public Winner As Integer = -1
    ' Days per round (31 monthly, -1 off) and hours per round (-1 off).
    Public AlternateRound As Integer = -1
    Public AlternateRound2 As Integer = -1
    Public StartData As Date = New Date(1900, 1, 1)
    ' Text shown instead of the date, "" for none.
    Public TurnString As String = ""
    Public FOWOn As Boolean
    Public ShrowdOn As Boolean
    Public UncertaintyOn As Boolean
    Public PermanentOverlayUse As Boolean
    Public DontShowAIMove As Boolean
    Public UseAI As Integer
    ' Play by e-mail.
    Public PBEM As Boolean
    Public PbemGameID As Integer
    Public PbemDrawGame As Integer
    Public PbemBaseScenarioNr As Integer
    Public chatMesCounter As Integer = -1
    ' Scenario rule values.
    Public RuleVar() As Single
    ' Label tables: 0-99 move type names, 400-499 unit group names, 704+ card categories, 900+ move sounds and more.
    Public TempString() As String
    ' Numbers for text tags.
    Public TempVar() As Integer
    ' Global resource slots.
    Public GameSlot() As Integer
    Public GameSlotName() As String
    Public GameSlotNato() As Integer
    Public GameSlotShow2() As Boolean
    Public GameSlotSmallGfx() As Integer
    ' Regime resource slot definitions (the stock is RegimeObj(r).RegimeSlot(slot)).
    Public RegimeSlotName() As String
    Public RegimeSlotNato() As Integer
    Public RegimeSlotShow() As Boolean
    Public RegimeSlotSmallGfx() As Integer
    ' Replacement types: name and men per replacement point.
    Public ReinfCounter As Integer = -1
    Public ReinfName() As String
    Public ReinfRatio() As Integer
    ' Event pictures (sheets of 420x240 cells) and small pictures: sprite ids, and the small pictures' file names.
    Public EventPicCounter As Integer = -1
    Public EventPicNr() As Integer
    Public SmallPicCounter As Integer = -1
    Public SmallPicNr() As Integer
    Public SmallPicName() As String
    ' Events of the extra tabs of the bottom bar (-1 none, -2 location items).
    Public ExtraTabEvent As Integer = -1
    Public ExtraTabEvent2 As Integer = -1
    Public ExtraTabEvent3 As Integer = -1
    Public ExtraTabEvent4 As Integer = -1
    ' Figurine cache, built by CheckDynamicGfxCache: dynamicGfxId(gfx) is a figurine's sheet row, dynamicGfxCache(hex, art, snow) a variant's row or below 0.
    <NonSerialized()> Public dynamicGfxCacheSet As Boolean
    <NonSerialized()> Public dynamicGfxId() As Integer
    <NonSerialized()> Public dynamicGfxCache(,,) As Integer
    ' Object tables; each counter is the last used index, -1 when empty.
    Public MapCounter As Integer = -1
    Public MapObj() As MapClass
    Public UnitCounter As Integer = -1
    Public UnitObj() As UnitClass
    Public SFCounter As Integer = -1
    Public SFObj() As SFClass
    Public SFTypeCounter As Integer = -1
    Public SFTypeObj() As SFTypeClass
    Public RegimeCounter As Integer = -1
    Public RegimeObj() As RegimeClass
    Public PeopleCounter As Integer = -1
    Public PeopleObj() As PeopleClass
    Public HistoricalUnitCounter As Integer = -1
    Public HistoricalUnitObj() As HistoricalUnitClass
    Public LocCounter As Integer = -1
    Public LocObj() As LocationClass
    Public LocTypeCounter As Integer = -1
    Public LocTypeObj() As LocationTypeClass
    Public LandscapeTypeCounter As Integer = -1
    Public LandscapeTypeObj() As LandscapeTypeClass
    Public RoadTypeCounter As Integer = -1
    Public RoadTypeObj() As RoadTypeClass
    Public RiverTypeCounter As Integer = -1
    Public RiverTypeObj() As RiverTypeClass
    Public BridgeCounter As Integer = -1
    Public BridgeObj() As BridgeClass
    Public ActionCardCounter As Integer = -1
    Public ActionCardObj() As ActionCardClass
    Public StringListCounter As Integer = -1
    Public StringListObj() As StringListClass
    Public LibVarCounter As Integer = -1
    Public LibVarObj() As LibVarClass

    Public Sub New()
        ReDim RuleVar(999)
        ReDim TempString(1999)
        For i As Integer = 0 To TempString.GetUpperBound(0)
            TempString(i) = ""
        Next
        ReDim TempVar(999)
        ReDim GameSlot(499)
        ReDim GameSlotName(499)
        For i As Integer = 0 To GameSlotName.GetUpperBound(0)
            GameSlotName(i) = ""
        Next
        ReDim GameSlotNato(499)
        ReDim GameSlotShow2(499)
        ReDim GameSlotSmallGfx(499)
        For i As Integer = 0 To GameSlotSmallGfx.GetUpperBound(0)
            GameSlotSmallGfx(i) = -1
        Next
        ReDim RegimeSlotName(499)
        For i As Integer = 0 To RegimeSlotName.GetUpperBound(0)
            RegimeSlotName(i) = ""
        Next
        ReDim RegimeSlotNato(499)
        ReDim RegimeSlotShow(499)
        ReDim RegimeSlotSmallGfx(499)
        For i As Integer = 0 To RegimeSlotSmallGfx.GetUpperBound(0)
            RegimeSlotSmallGfx(i) = -1
        Next
        ReDim ReinfName(0)
        ReDim ReinfRatio(0)
        ReDim EventPicNr(0)
        ReDim SmallPicNr(0)
        ReDim SmallPicName(0)
        ReDim MapObj(0)
        ReDim UnitObj(0)
        ReDim SFObj(0)
        ReDim SFTypeObj(0)
        ReDim RegimeObj(0)
        ReDim PeopleObj(0)
        ReDim HistoricalUnitObj(0)
        ReDim LocObj(0)
        ReDim LocTypeObj(0)
        ReDim LandscapeTypeObj(0)
        ReDim RoadTypeObj(0)
        ReDim RiverTypeObj(0)
        ReDim BridgeObj(0)
        ReDim ActionCardObj(0)
        ReDim StringListObj(0)
        ReDim LibVarObj(0)
        ReDim dynamicGfxId(0)
        ReDim dynamicGfxCache(0, 0, 0)
    End Sub

    ''' <summary>An empty map of the given size. tflag is kept for the callers, which all pass False.</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByVal tflag As Boolean)
        Me.New()
        MapCounter = 0
        MapObj(0) = New MapClass(twidth, theight, RegimeCounter)
    End Sub

    ''' <summary>Writes the whole game to path.</summary>
    Public Sub serialize(ByVal path As String)
        Dim folder As String = IO.Path.GetDirectoryName(path)
        If folder <> "" Then Directory.CreateDirectory(folder)
        Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
            Dim bf As New BinaryFormatter
            bf.Serialize(fs, Me)
        End Using
    End Sub

    ''' <summary>Reads a game that serialize wrote.</summary>
    Public Shared Function deserialize(ByVal path As String) As DataClass
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            Dim bf As New BinaryFormatter
            Dim data As DataClass = CType(bf.Deserialize(fs), DataClass)
            ' Sprite ids belong to this run of the program, so they are given anew.
            SampleGame.SetPictures(data)
            Return data
        End Using
    End Function

    ''' <summary>Last column index of map 0.</summary>
    Public ReadOnly Property MapWidth As Integer
        Get
            Return MapObj(0).MapWidth
        End Get
    End Property

    ''' <summary>Index of library variable name in library libName ("" for any library), -1 when missing.</summary>
    Public Function FindLibVar(ByVal name As String, ByVal libName As String) As Integer
        For i As Integer = 0 To LibVarCounter
            If LibVarObj(i).Name = name AndAlso (libName = "" OrElse LibVarObj(i).LibName = libName) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the small picture with file name name; nr is tried first. -1 when missing.</summary>
    Public Function FindSmallPic(ByVal nr As Integer, ByVal name As String) As Integer
        If nr >= 0 AndAlso nr <= SmallPicCounter AndAlso SmallPicName(nr) = name Then Return nr
        For i As Integer = 0 To SmallPicCounter
            If SmallPicName(i) = name Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Builds dynamicGfxId and dynamicGfxCache from the figurine string list (RuleVar 728, a list
    ''' index), whose columns 0, 6, 7 and 8 are the figurine id, art, hex and snow.
    ''' </summary>
    Public Sub CheckDynamicGfxCache()
        Dim rn As Integer = CInt(RuleVar(728))
        Dim maxId, maxHex, maxArt, maxSnow, row As Integer
        maxSnow = 4
        For i As Integer = 0 To PeopleCounter
            maxArt = Math.Max(maxArt, PeopleObj(i).artCode)
        Next
        If rn > -1 And rn <= StringListCounter Then
            For row = 0 To StringListObj(rn).Length
                maxId = Math.Max(maxId, CInt(Val(StringListObj(rn).Data(row, 0))))
                maxArt = Math.Max(maxArt, CInt(Val(StringListObj(rn).Data(row, 6))))
                maxHex = Math.Max(maxHex, CInt(Val(StringListObj(rn).Data(row, 7))))
                maxSnow = Math.Max(maxSnow, CInt(Val(StringListObj(rn).Data(row, 8))))
            Next
        End If
        ReDim dynamicGfxId(maxId)
        ReDim dynamicGfxCache(maxHex, maxArt, maxSnow)
        For i As Integer = 0 To maxId
            dynamicGfxId(i) = -1
        Next
        For h As Integer = 0 To maxHex
            For a As Integer = 0 To maxArt
                For n As Integer = 0 To maxSnow
                    dynamicGfxCache(h, a, n) = -1
                Next
            Next
        Next
        If rn > -1 And rn <= StringListCounter Then
            ' The first row of an id or of a hex/art/snow combination is the one used.
            For row = StringListObj(rn).Length To 0 Step -1
                dynamicGfxId(CInt(Val(StringListObj(rn).Data(row, 0)))) = row
                dynamicGfxCache(CInt(Val(StringListObj(rn).Data(row, 7))), CInt(Val(StringListObj(rn).Data(row, 6))), CInt(Val(StringListObj(rn).Data(row, 8)))) = row
            Next
        End If
        dynamicGfxCacheSet = True
    End Sub

    ''' <summary>Appends a regime and sizes every per-regime array to the new count.</summary>
    Public Sub AddRegime()
        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        RegimeObj(RegimeCounter) = New RegimeClass()
        RegimeObj(RegimeCounter).id = RegimeCounter
        For r As Integer = 0 To RegimeCounter
            ReDim Preserve RegimeObj(r).RegimeRel(RegimeCounter)
        Next
        For m As Integer = 0 To MapCounter
            For x As Integer = 0 To MapObj(m).MapWidth
                For y As Integer = 0 To MapObj(m).MapHeight
                    MapObj(m).HexObj(x, y).RedimRegimes(RegimeCounter)
                Next
            Next
        Next
    End Sub

    ''' <summary>Appends a location on hex x, y of map; the caller links it to the hex.</summary>
    Public Sub AddLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).Map = map
    End Sub

    Public Sub AddHistoricalUnit()
        HistoricalUnitCounter += 1
        ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        HistoricalUnitObj(HistoricalUnitCounter) = New HistoricalUnitClass()
        HistoricalUnitObj(HistoricalUnitCounter).ID = HistoricalUnitCounter
    End Sub

    ''' <summary>Removes historical unit nr; units that had it get -1, later indices move down by one.</summary>
    Public Sub RemoveHistoricalUnit(ByVal nr As Integer)
        For i As Integer = nr To HistoricalUnitCounter - 1
            HistoricalUnitObj(i) = HistoricalUnitObj(i + 1)
        Next
        HistoricalUnitCounter -= 1
        ReDim Preserve HistoricalUnitObj(Math.Max(0, HistoricalUnitCounter))
        For u As Integer = 0 To UnitCounter
            If UnitObj(u).Historical = nr Then
                UnitObj(u).Historical = -1
            ElseIf UnitObj(u).Historical > nr Then
                UnitObj(u).Historical -= 1
            End If
        Next
    End Sub

    ''' <summary>Removes unit nr from UnitObj and from its hex; unit numbers above nr, in the hexes and in the units, move down by one.</summary>
    Public Sub RemoveUnit(ByVal nr As Integer)
        Dim u As UnitClass = UnitObj(nr)
        If u.X > -1 Then MapObj(u.Map).HexObj(u.X, u.Y).RemoveUnitList(nr)
        For i As Integer = nr To UnitCounter - 1
            UnitObj(i) = UnitObj(i + 1)
        Next
        UnitCounter -= 1
        ReDim Preserve UnitObj(Math.Max(0, UnitCounter))
        For m As Integer = 0 To MapCounter
            For x As Integer = 0 To MapObj(m).MapWidth
                For y As Integer = 0 To MapObj(m).MapHeight
                    Dim h As HexClass = MapObj(m).HexObj(x, y)
                    For i As Integer = 0 To h.UnitCounter
                        If h.UnitList(i) > nr Then h.UnitList(i) -= 1
                    Next
                Next
            Next
        Next
        For i As Integer = 0 To UnitCounter
            With UnitObj(i)
                .HQ = If(.HQ = nr, -1, If(.HQ > nr, .HQ - 1, .HQ))
                .OnBoard = If(.OnBoard = nr, -1, If(.OnBoard > nr, .OnBoard - 1, .OnBoard))
                .attachedTo = If(.attachedTo = nr, -1, If(.attachedTo > nr, .attachedTo - 1, .attachedTo))
                For j As Integer = 0 To .PassengerCounter
                    If .PassengerList(j) > nr Then .PassengerList(j) -= 1
                Next
                For j As Integer = 0 To .TransportCounter
                    If .TransportList(j) > nr Then .TransportList(j) -= 1
                Next
            End With
        Next
    End Sub
End Class
