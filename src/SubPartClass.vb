''' <summary>
''' Base of the parts a window holds (buttons, lists, the map). A part paints itself into its own
''' bitmap; the window copies that bitmap to the part's place.
''' </summary>
Public Class SubPartClass
    Public OwnBitmap As Bitmap
    Public Descript As String = ""
    Public DescriptInfo As String = ""

    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>Returns the id of what was hit inside the part, -1 for nothing.</summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub
End Class
