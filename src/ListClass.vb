''' <summary>
''' The rows a ListSubPartClass shows: a text, an id returned on a click, up to four more text
''' columns, two Integers and a small picture per row. ListCount holds the last used index
''' (-1 when empty).
''' </summary>
Public Class ListClass
    Public ListCount As Integer = -1
    Public ListName() As String = New String(-1) {}
    Public ListValue() As Integer = New Integer(-1) {}
    Public ListData1() As String = New String(-1) {}
    Public ListData2() As String = New String(-1) {}
    Public ListData3() As String = New String(-1) {}
    Public ListData4() As String = New String(-1) {}
    ' The meaning of the two Integers is not known from the callers (all pass -1).
    Public ListData5() As Integer = New Integer(-1) {}
    Public ListBmp() As Bitmap = New Bitmap(-1) {}
    Public ListData6() As Integer = New Integer(-1) {}

    Public Sub add(ByVal tname As String, ByVal tvalue As Integer, Optional ByVal tdata1 As String = "", Optional ByVal tdata2 As String = "", Optional ByVal tdata3 As String = "", Optional ByVal tdata4 As String = "", Optional ByVal tdata5 As Integer = -1, Optional ByVal tbmp As Bitmap = Nothing, Optional ByVal tdata6 As Integer = -1)
        ListCount += 1
        ReDim Preserve ListName(ListCount), ListValue(ListCount), ListData1(ListCount), ListData2(ListCount), ListData3(ListCount), ListData4(ListCount), ListData5(ListCount), ListBmp(ListCount), ListData6(ListCount)
        ListName(ListCount) = tname
        ListValue(ListCount) = tvalue
        ListData1(ListCount) = tdata1
        ListData2(ListCount) = tdata2
        ListData3(ListCount) = tdata3
        ListData4(ListCount) = tdata4
        ListData5(ListCount) = tdata5
        ListBmp(ListCount) = tbmp
        ListData6(ListCount) = tdata6
    End Sub
End Class
