''' <summary>
''' One order in a computer-player plan, for the unit with AIid UnitAIid. MoveTo, AttackOn and
''' finalTo are map hexes, set when their onmap is True. BridgeToo and BlowToo are the hexside
''' (0 to 5) to build or blow a bridge on, -1 for none.
''' </summary>
Public Class AIMove
    Public UnitAIid As Integer = -1
    Public MoveTo As Coordinate
    Public AttackOn As Coordinate
    Public finalTo As Coordinate
    Public IsArt As Boolean
    Public IsAir As Boolean
    Public IsTransportAir As Boolean
    Public tempAllOut As Boolean
    Public isMode As Integer
    Public BridgeToo As Integer = -1
    Public BlowToo As Integer = -1

    Public Sub New()
    End Sub

    Public Function Clone() As AIMove
        Return CType(MemberwiseClone(), AIMove)
    End Function
End Class
