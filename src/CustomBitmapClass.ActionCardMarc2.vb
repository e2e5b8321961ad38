Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Action card nr of regime regnr as a new bitmap; size 1 large (190 x 266), 2 medium (105 x 147),
    ''' 3 small (33 x 46). The callers use it as they use DrawActionCardBradatro2, with the same
    ''' parameters and sizes, so the card is drawn by that routine.
    ''' </summary>
    Public Function DrawActionCardMarc2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Return DrawActionCardBradatro2(regnr, nr, roundnr, size, Shaded, Percent)
    End Function
End Class
