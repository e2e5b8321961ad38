Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Renders map hex (x, y) of map. With toG it draws at (tx, ty) on toG and returns Nothing;
    ''' without, it returns a bitmap of the hex. zoom 1 is the 128 x 96 hex.
    ''' The meanings of the Boolean flags and of data1/data2 are not visible at the call sites.
    ''' </summary>
    Public Function DrawHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByRef toG As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal data1 As Integer, ByVal zoom As Integer, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean, ByVal data2 As Object, ByVal flag7 As Boolean) As Bitmap
        Throw New NotImplementedException() ' issue 6: one map hex (shared with the map renderer)
    End Function
End Class
