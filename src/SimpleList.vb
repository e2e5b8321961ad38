''' <summary>
''' A list of entries, each an Integer id with a weight and five data values. Counter holds the
''' last used index (-1 when empty). In FindNr and FindWeight a filter value of -1 matches anything.
''' </summary>
<Serializable()> Public Class SimpleList
    Public Counter As Integer
    Public Id() As Integer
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

    Private Sub Grow()
        If Counter > Id.GetUpperBound(0) Then
            Dim size As Integer = Math.Max(Counter, Id.GetUpperBound(0) * 2 + 1)
            ReDim Preserve Id(size)
            ReDim Preserve Weight(size)
            ReDim Preserve Data1(size)
            ReDim Preserve Data2(size)
            ReDim Preserve Data3(size)
            ReDim Preserve Data4(size)
            ReDim Preserve Data5(size)
        End If
    End Sub

    ''' <summary>
    ''' Adds an entry. With checkExistence an entry with the same id (and, with checkData1, the
    ''' same data1) already present is left as it is and nothing is added.
    ''' </summary>
    Public Sub Add(ByVal tid As Integer, Optional ByVal tweight As Integer = 0, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal checkExistence As Boolean = True, Optional ByVal checkData1 As Boolean = False)
        If checkExistence Then
            If FindNr(tid, If(checkData1, tdata1, -1)) > -1 Then Exit Sub
        End If
        Counter += 1
        Grow()
        Id(Counter) = tid
        Weight(Counter) = tweight
        Data1(Counter) = tdata1
        Data2(Counter) = tdata2
        Data3(Counter) = tdata3
        Data4(Counter) = tdata4
        Data5(Counter) = tdata5
    End Sub

    ''' <summary>
    ''' Adds tweight to the entry with the same id (and the same data1 with checkData1, the same
    ''' data2 with checkData2); adds a new entry when there is none or checkExistence is False.
    ''' </summary>
    Public Sub AddWeight(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal checkExistence As Boolean = True, Optional ByVal checkData1 As Boolean = False, Optional ByVal checkData2 As Boolean = False)
        If checkExistence Then
            Dim nr As Integer = FindNr(tid, If(checkData1, tdata1, -1), If(checkData2, tdata2, -1))
            If nr > -1 Then
                Weight(nr) += tweight
                Exit Sub
            End If
        End If
        Add(tid, tweight, tdata1, tdata2, tdata3, tdata4, tdata5, False, False)
    End Sub

    ''' <summary>Index of the first entry with this id and data values, or -1.</summary>
    Public Function FindNr(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tdata5 As Integer = -1) As Integer
        For i As Integer = 0 To Counter
            If Id(i) <> tid Then Continue For
            If tdata1 <> -1 AndAlso Data1(i) <> tdata1 Then Continue For
            If tdata2 <> -1 AndAlso Data2(i) <> tdata2 Then Continue For
            If tdata3 <> -1 AndAlso Data3(i) <> tdata3 Then Continue For
            If tdata4 <> -1 AndAlso Data4(i) <> tdata4 Then Continue For
            If tdata5 <> -1 AndAlso Data5(i) <> tdata5 Then Continue For
            Return i
        Next
        Return -1
    End Function

    ''' <summary>Weight of the entry FindNr finds, or 0 when there is none.</summary>
    Public Function FindWeight(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tdata5 As Integer = -1) As Integer
        Dim nr As Integer = FindNr(tid, tdata1, tdata2, tdata3, tdata4, tdata5)
        If nr = -1 Then Return 0
        Return Weight(nr)
    End Function

    Public Sub RemoveNr(ByVal nr As Integer)
        If nr < 0 Or nr > Counter Then Exit Sub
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

    Public Function Clone() As SimpleList
        Dim t As New SimpleList
        t.Counter = Counter
        t.Id = CType(Id.Clone, Integer())
        t.Weight = CType(Weight.Clone, Integer())
        t.Data1 = CType(Data1.Clone, Integer())
        t.Data2 = CType(Data2.Clone, Integer())
        t.Data3 = CType(Data3.Clone, Integer())
        t.Data4 = CType(Data4.Clone, Integer())
        t.Data5 = CType(Data5.Clone, Integer())
        Return t
    End Function

    ''' <summary>Sorts on weight, lowest first. Entries of equal weight keep their order.</summary>
    Public Sub Sort()
        SortOnWeight(False)
    End Sub

    ''' <summary>Same order as Sort.</summary>
    Public Sub SortHighSpeed()
        SortOnWeight(False)
    End Sub

    ''' <summary>Sorts on weight, highest first. Entries of equal weight keep their order.</summary>
    Public Sub ReverseSort()
        SortOnWeight(True)
    End Sub

    ''' <summary>Same order as ReverseSort. Every caller passes False for tflag; no caller shows another use.</summary>
    Public Sub ReverseSortHighSpeed(Optional ByVal tflag As Boolean = False)
        SortOnWeight(True)
    End Sub

    Private Sub SortOnWeight(ByVal highestFirst As Boolean)
        If Counter < 1 Then Exit Sub
        Dim order As New List(Of Integer)
        For i As Integer = 0 To Counter
            order.Add(i)
        Next
        Dim w() As Integer = Weight
        If highestFirst Then
            order = order.OrderByDescending(Function(i) w(i)).ToList()
        Else
            order = order.OrderBy(Function(i) w(i)).ToList()
        End If
        Dim old As SimpleList = Clone()
        For i As Integer = 0 To Counter
            Dim j As Integer = order(i)
            Id(i) = old.Id(j)
            Weight(i) = old.Weight(j)
            Data1(i) = old.Data1(j)
            Data2(i) = old.Data2(j)
            Data3(i) = old.Data3(j)
            Data4(i) = old.Data4(j)
            Data5(i) = old.Data5(j)
        Next
    End Sub
End Class
