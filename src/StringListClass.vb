''' <summary>A scenario string table. Length is the last row index, Width the last column index.</summary>
<Serializable()> Public Class StringListClass
    Public ID As Integer
    Public Name As String = ""
    Public Length As Integer = -1
    Public Width As Integer = -1
    Public Data(,) As String

    Public Sub New()
        ReDim Data(0, 0)
    End Sub

    ''' <summary>Column retCol of the first row whose column col equals key, or "" when none.</summary>
    Public Function GetData(ByVal col As Integer, ByVal key As String, ByVal retCol As Integer) As String
        For i As Integer = 0 To Length
            If Data(i, col) = key Then Return Data(i, retCol)
        Next
        Return ""
    End Function

    ''' <summary>Column retCol of the first row whose columns col and col2 equal key and key2, or "" when none.</summary>
    Public Function GetData2(ByVal col As Integer, ByVal key As String, ByVal col2 As Integer, ByVal key2 As String, ByVal retCol As Integer) As String
        For i As Integer = 0 To Length
            If Data(i, col) = key AndAlso Data(i, col2) = key2 Then Return Data(i, retCol)
        Next
        Return ""
    End Function
End Class
