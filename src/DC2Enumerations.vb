''' <summary>Named values of the computer player's fronts and matrices.</summary>
Public Class DC2Enumerations
    ''' <summary>AIFront.Stance values (1 retreat, 4 also seen).</summary>
    Public Enum FrontStance As Integer
        Defensive = 2
        Offensive = 3
        Sandbag = 5
    End Enum

    ''' <summary>Marker values in DC2AIClass.VAR_MATRIX_RETREAT (other values: 50, 75, 100 … 400).</summary>
    Public Enum eRetreatValues As Integer
        retreatFullyConnectedToBridgeToRetHex = 25
        retreatNoConnection = 999
    End Enum
End Class
