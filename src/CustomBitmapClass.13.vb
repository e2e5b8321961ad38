Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Renders map hex (x, y) of map. With toG it draws at (tx, ty) on toG and returns Nothing;
    ''' without, it returns a bitmap of the hex. zoom 1 is the 128 x 96 hex.
    ''' The meanings of the Boolean flags and of data1/data2 are not visible at the call sites.
    ''' </summary>
    Public Function DrawHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByRef toG As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal data1 As Integer, ByVal zoom As Integer, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean, ByVal data2 As Object, ByVal flag7 As Boolean) As Bitmap
        Throw New NotImplementedException() ' issue 6: one map hex (shared with the map renderer)
    End Function

    ''' <summary>
    ''' Action card nr of regime regnr as a new bitmap; size 1 large, 2 medium, 3 small. Same
    ''' parameters as DrawActionCardBradatro2.
    ''' </summary>
    Public Function DrawActionCardMarc2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Throw New NotImplementedException() ' issue 5: action card drawing
    End Function
End Class
