''' <summary>
''' A list of unit numbers, each with three data values. counter holds the last used index
''' (-1 when empty).
''' </summary>
<Serializable()> Public Class UnitList
    Public counter As Integer
    Public unr() As Integer
    Public data() As Integer
    Public data2() As Integer
    Public data3() As Integer

    Public Sub New()
        counter = -1
        ReDim unr(0)
        ReDim data(0)
        ReDim data2(0)
        ReDim data3(0)
    End Sub

    Public Sub add(ByVal tunr As Integer, Optional ByVal tdata As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1)
        counter += 1
        If counter > unr.GetUpperBound(0) Then
            ' Capacity grows to twice the upper bound plus one, so the bounds run 0, 1, 3, 7, 15;
            ' all four arrays are grown to the same size so every index up to counter is valid in
            ' each.
            Dim size As Integer = Math.Max(counter, unr.GetUpperBound(0) * 2 + 1)
            ReDim Preserve unr(size)
            ReDim Preserve data(size)
            ReDim Preserve data2(size)
            ReDim Preserve data3(size)
        End If
        unr(counter) = tunr
        ' Data values that are left out are stored as -1.
        data(counter) = tdata
        data2(counter) = tdata2
        data3(counter) = tdata3
    End Sub

    ''' <summary>Removes every entry of unit tunr.</summary>
    Public Sub remove(ByVal tunr As Integer)
        Dim i As Integer = 0
        ' A While loop is used because counter falls during removal; i stays put after a removal
        ' so the entry shifted into slot i is checked too, e.g. units 5, 5, 7 with 5 removed leave
        ' only 7.
        While i <= counter
            If unr(i) = tunr Then
                For j As Integer = i To counter - 1
                    unr(j) = unr(j + 1)
                    data(j) = data(j + 1)
                    data2(j) = data2(j + 1)
                    data3(j) = data3(j + 1)
                Next
                counter -= 1
            Else
                i += 1
            End If
        End While
    End Sub

    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        Return FindSlot(tunr) > -1
    End Function

    ''' <summary>Index of the first entry of unit tunr, or -1.</summary>
    Public Function FindSlot(ByVal tunr As Integer) As Integer
        For i As Integer = 0 To counter
            If unr(i) = tunr Then Return i
        Next
        Return -1
    End Function

    Public Function Clone() As UnitList
        Dim t As New UnitList
        ' Array.Clone copies the integer arrays, so changing the clone leaves this list unchanged.
        t.counter = counter
        t.unr = CType(unr.Clone, Integer())
        t.data = CType(data.Clone, Integer())
        t.data2 = CType(data2.Clone, Integer())
        t.data3 = CType(data3.Clone, Integer())
        Return t
    End Function
End Class
