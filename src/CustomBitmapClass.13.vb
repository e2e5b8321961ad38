Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Action card nr of regime regnr as a new bitmap; size 1 large, 2 medium, 3 small. Same
    ''' parameters as DrawActionCardBradatro2.
    ''' </summary>
    Public Function DrawActionCardMarc2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Throw New NotImplementedException() ' issue 5: action card drawing
    End Function
End Class
