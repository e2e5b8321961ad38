''' <summary>
''' A list of entries, each a String id with an Integer weight and five data values. Counter holds
''' the last used index (-1 when empty).
''' </summary>
<Serializable()> Public Class SimpleStringList
    ''' <summary>
    ''' Counter starts at -1 and every loop runs 0 To Counter, so slots above Counter are spare
    ''' capacity, not entries; FindNr on an empty list returns -1 without reading any slot.
    ''' </summary>
    Public Counter As Integer
    Public Id() As String
    Public Weight() As Integer
    Public Data1() As Integer
    Public Data2() As Integer
    Public Data3() As Integer
    Public Data4() As Integer
    Public Data5() As Integer

    Public Sub New()
        Counter = -1
        ReDim Id(0)
        ReDim Weight(0)
        ReDim Data1(0)
        ReDim Data2(0)
        ReDim Data3(0)
        ReDim Data4(0)
        ReDim Data5(0)
    End Sub

    ''' <summary>Adds an entry. With checkExistence an entry with the same id already present is left as it is.</summary>
    Public Sub Add(ByVal tid As String, Optional ByVal tweight As Integer = 0, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal checkExistence As Boolean = False)
        ' By default a duplicate id is added as a new entry, and FindNr then only ever finds the
        ' earlier one.
        If checkExistence AndAlso FindNr(tid) > -1 Then Exit Sub
        Counter += 1
        If Counter > Id.GetUpperBound(0) Then
            ' Capacity doubles: with upper bound 0 the second Add gives Counter 1 and size Max(1,
            ' 1) = 1; the third gives Counter 2 and size Max(2, 3) = 3, so 1, 2, 4, 8 slots.
            Dim size As Integer = Math.Max(Counter, Id.GetUpperBound(0) * 2 + 1)
            ' All seven arrays are resized together so one index means the same entry in each.
            ReDim Preserve Id(size)
            ReDim Preserve Weight(size)
            ReDim Preserve Data1(size)
            ReDim Preserve Data2(size)
            ReDim Preserve Data3(size)
            ReDim Preserve Data4(size)
            ReDim Preserve Data5(size)
        End If
        Id(Counter) = tid
        Weight(Counter) = tweight
        Data1(Counter) = tdata1
        Data2(Counter) = tdata2
        Data3(Counter) = tdata3
        Data4(Counter) = tdata4
        Data5(Counter) = tdata5
    End Sub

    ''' <summary>Index of the first entry with this id, or -1.</summary>
    Public Function FindNr(ByVal tid As String) As Integer
        For i As Integer = 0 To Counter
            If Id(i) = tid Then Return i
        Next
        Return -1
    End Function

    Public Sub RemoveNr(ByVal nr As Integer)
        ' An index outside 0 to Counter is ignored without error.
        If nr < 0 Or nr > Counter Then Exit Sub
        ' Later entries move down one place and keep their order; the old last slot keeps a stale
        ' copy beyond Counter.
        For i As Integer = nr To Counter - 1
            Id(i) = Id(i + 1)
            Weight(i) = Weight(i + 1)
            Data1(i) = Data1(i + 1)
            Data2(i) = Data2(i + 1)
            Data3(i) = Data3(i + 1)
            Data4(i) = Data4(i + 1)
            Data5(i) = Data5(i + 1)
        Next
        Counter -= 1
    End Sub

    Public Function Clone() As SimpleStringList
        Dim t As New SimpleStringList
        ' The arrays are copied, so changing an entry of the clone leaves this list as it was.
        t.Counter = Counter
        t.Id = CType(Id.Clone, String())
        t.Weight = CType(Weight.Clone, Integer())
        t.Data1 = CType(Data1.Clone, Integer())
        t.Data2 = CType(Data2.Clone, Integer())
        t.Data3 = CType(Data3.Clone, Integer())
        t.Data4 = CType(Data4.Clone, Integer())
        t.Data5 = CType(Data5.Clone, Integer())
        Return t
    End Function
End Class
