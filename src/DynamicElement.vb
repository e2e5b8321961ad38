''' <summary>One element of a DynamicData message.</summary>
Public Class DynamicElement
    Public type As DynamicType
End Class
