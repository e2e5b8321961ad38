''' <summary>
''' The units of a computer-player front: AIid (stable) and unr (index into Data.UnitObj, -1 when
''' the unit is gone). counter holds the last used index (-1 when empty).
''' </summary>
Public Class AIUnitList
    Public counter As Integer
    Public unr() As Integer
    Public AIid() As Integer

    Public Sub New()
        counter = -1
        ReDim unr(0)
        ReDim AIid(0)
    End Sub

    Public Sub add(ByVal tunr As Integer, ByVal taiid As Integer)
        counter += 1
        If counter > unr.GetUpperBound(0) Then
            Dim size As Integer = Math.Max(counter, unr.GetUpperBound(0) * 2 + 1)
            ReDim Preserve unr(size)
            ReDim Preserve AIid(size)
        End If
        unr(counter) = tunr
        AIid(counter) = taiid
    End Sub

    Public Sub removeNr(ByVal nr As Integer)
        If nr < 0 Or nr > counter Then Exit Sub
        For i As Integer = nr To counter - 1
            unr(i) = unr(i + 1)
            AIid(i) = AIid(i + 1)
        Next
        counter -= 1
    End Sub

    ''' <summary>Removes the entry with this AIid.</summary>
    Public Sub removeAiId(ByVal taiid As Integer)
        removeNr(FindAiIDSlot(taiid))
    End Sub

    ''' <summary>Index of the entry with this AIid, or -1.</summary>
    Public Function FindAiIDSlot(ByVal taiid As Integer) As Integer
        For i As Integer = 0 To counter
            If AIid(i) = taiid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the entry with this unit number, or -1.</summary>
    Public Function FindUnrSlot(ByVal tunr As Integer) As Integer
        For i As Integer = 0 To counter
            If unr(i) = tunr Then Return i
        Next
        Return -1
    End Function

    Public Function Clone() As AIUnitList
        Dim t As New AIUnitList
        t.counter = counter
        t.unr = CType(unr.Clone, Integer())
        t.AIid = CType(AIid.Clone, Integer())
        Return t
    End Function
End Class
