Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Both tests compare whole games, either by single fields or by the exact bytes of the serialized
''' DataClass.
''' </summary>
Public Class SaveLoadTests
    ''' <summary>
    ''' Serializing the whole DataClass with BinaryFormatter turns "same game" into an exact byte
    ''' comparison.
    ''' </summary>
    Private Shared Function Bytes(ByVal d As DataClass) As Byte()
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, d)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub NewGameStartsTheSampleGame()
        Dim game As New GameClass()
        ' The command (3, 11) asks the screen to switch to screen 11, the same kind 3 that
        ' ScreenTests reads back as NewScreen.
        Dim ret As WindowReturnClass = New StartMenuWindowClass(game).DoEntry(StartMenuWindowClass.NewGame)

        Assert.Equal(3, ret.CommandType(0))
        Assert.Equal(11, ret.CommandData(0))
        Dim d As DataClass = game.Data
        ' RegimeCounter is the last index, so there are two regimes, 0 and 1.
        Assert.Equal(1, d.RegimeCounter)
        Assert.True(d.RegimeObj(1).AI)
        Assert.Equal(0, d.RegimeObj(0).RegimeRel(1))
        ' Every unit stands on its hex, and every hexside feature is on both hexes of the side.
        For u As Integer = 0 To d.UnitCounter
            Dim h As HexClass = d.MapObj(0).HexObj(d.UnitObj(u).X, d.UnitObj(u).Y)
            ' Only the first UnitCounter + 1 entries are live, so the search is limited to them.
            Assert.Contains(u, h.UnitList.Take(h.UnitCounter + 1))
        Next
        Dim bridges As Integer = 0
        For x As Integer = 0 To d.MapObj(0).MapWidth
            For y As Integer = 0 To d.MapObj(0).MapHeight
                For s As Integer = 0 To 5
                    ' s counts sides from 0, while HexNeighbour and HexFacing count from 1, hence
                    ' the +1 and −1.
                    Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, s + 1)
                    If Not c.onmap Then Continue For
                    Dim o As HexClass = d.MapObj(0).HexObj(c.x, c.y)
                    Dim back As Integer = game.HandyFunctionsObj.HexFacing(c.x, c.y, 0, x, y, 0) - 1
                    ' A road or river on a side must appear on the neighbour's opposite side as
                    ' well.
                    Assert.Equal(d.MapObj(0).HexObj(x, y).RoadType(s), o.RoadType(back))
                    Assert.Equal(d.MapObj(0).HexObj(x, y).RiverType(s), o.RiverType(back))
                    ' Bridge flags are counted over all six sides of every hex.
                    If d.MapObj(0).HexObj(x, y).Bridge(s) Then bridges += 1
                Next
            Next
        Next
        Assert.Equal(2, bridges)
    End Sub

    <Fact>
    Public Sub AutosaveAndLoadGiveTheSameGame()
        Dim game As New GameClass()
        SampleGame.MakeSampleGame(game)
        game.Data.Round = 3
        game.Data.UnitObj(2).X = 8
        game.Data.UnitObj(2).Y = 3
        Dim before() As Byte = Bytes(game.Data)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "saveload_" & Guid.NewGuid().ToString("N"))
        Dim file As String = Path.Combine(folder, "Sample_autosave_3.dc5")

        game.Data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        game.Data = New DataClass(25, 25, False)
        ' LoadGame names the plain .dc5 path here, while HandyFunctionsTests loads the ".gz" path.
        game.Data.LoadGame = file
        game.HandyFunctionsObj.LoadGameNow()

        Assert.Equal(3, game.Data.Round)
        Assert.Equal(8, game.Data.UnitObj(2).X)
        Assert.Equal("1st Infantry Division", game.Data.UnitObj(2).Name)
        ' The byte comparison catches any field the individual asserts above miss.
        Assert.Equal(before, Bytes(game.Data))
        Directory.Delete(folder, True)
    End Sub
End Class
