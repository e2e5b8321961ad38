''' <summary>
''' Named EditClass.OrderType values. Attack (2) and AirSupplyAction (40) are the numbers the map
''' window uses; the others have no number in use yet and take free ones.
''' </summary>
Public Enum Orders As Integer
    Attack = 2
    AirSupplyAction = 40
    RailAttack = 50
    ASBM = 51
    AntiSatShot = 52
    LaserMissileAttack = 53
    ParaAttack = 54
    Activate = 55
    Disband = 56
    IncorporationAction = 57
End Enum
