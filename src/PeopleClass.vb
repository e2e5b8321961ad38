''' <summary>A people (nationality of troops): colours and graphics.</summary>
<Serializable()> Public Class PeopleClass
    Public Name As String = ""
    ' Colour offsets, -1 for none.
    Public Red As Integer = -1
    Public Green As Integer = -1
    Public Blue As Integer = -1
    ' Regime whose colours replace the owner's, -1 for none.
    Public RegCol As Integer = -1
    Public ExtraGraphicUse As Integer = -1
    Public artCode As Integer = -1
    Public SidewaysSpriteID As Integer = -1
    Public SidewaysSpriteID2 As Integer = -1
    Public SidewaysSpriteID3 As Integer = -1
    Public SidewaysSpriteID4 As Integer = -1
    Public NationalFileName As String = ""
    Public NationalSpriteID As Integer = -1

    Public Sub New()
    End Sub
End Class
