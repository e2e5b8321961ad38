''' <summary>AIFront.FrontType values that the code names (1 front line, 2 reserve, 11/12 encircled are used as numbers).</summary>
Public Enum FrontTypeEnum As Integer
    ExploitAttack = 6
End Enum
