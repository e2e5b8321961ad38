''' <summary>A hex (x, y on map), whether it lies on the map, and values a caller carries with it.</summary>
<Serializable()> Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
    Public data1 As Integer
    Public data2 As Integer
    Public penalty As Integer
End Structure
