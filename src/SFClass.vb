''' <summary>A sub-formation: a quantity of one troop type inside a unit.</summary>
<Serializable()> Public Class SFClass
    Public Type As Integer = -1
    Public Qty As Integer
    Public People As Integer
    ' -1 uses the type's move type.
    Public MoveType As Integer = -1
    Public Ap As Integer
    Public Rdn As Integer
    Public Xp As Integer
    ' Morale now and the morale it recovers to, and vigor, in percent.
    Public Mor As Integer
    Public BaseMor As Integer
    Public Vigor As Integer
    Public EP As Integer
    Public CurrentEntrench As Integer
    Public OffMod As Integer
    Public DefMod As Integer

    Public Sub New()
    End Sub
End Class
