' Stand-in for the play-by-e-mail service: part of the client of a game's server, which cannot
' be had.

''' <summary>How a game ended, sent with the last upload.</summary>
Public Enum Pbem3GameEndType
    None
    Draw
    Resignation
    Victory
End Enum
