''' <summary>
''' The items a unit or location holds: in list, Id is the item type and Weight the amount.
''' </summary>
<Serializable()> Public Class ItemList
    Public list As SimpleList

    Public Sub New()
        list = New SimpleList
    End Sub

    Public Function Clone() As ItemList
        Dim t As New ItemList
        t.list = list.Clone
        Return t
    End Function
End Class
