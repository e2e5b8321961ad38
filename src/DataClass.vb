Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The whole game's data: the map, units, regimes and rules. Saved and loaded whole.
''' </summary>
<Serializable()> Public Class DataClass
    Public Name As String = ""
    Public LoadGame As String = ""

    Public Sub New()
    End Sub

    ''' <summary>An empty map of the given size.</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByVal tflag As Boolean)
    End Sub

    ''' <summary>Writes the whole game to path.</summary>
    Public Sub serialize(ByVal path As String)
        Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
            Dim bf As New BinaryFormatter
            bf.Serialize(fs, Me)
        End Using
    End Sub

    ''' <summary>Reads a game that serialize wrote.</summary>
    Public Shared Function deserialize(ByVal path As String) As DataClass
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            Dim bf As New BinaryFormatter
            Return CType(bf.Deserialize(fs), DataClass)
        End Using
    End Function
End Class
