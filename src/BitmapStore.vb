''' <summary>
''' The sprites, by id. A sprite whose picture file is missing is a blank placeholder.
''' </summary>
Public Module BitmapStore
    Public Counter As Integer = -1
    Public tmpFileName() As String = New String(-1) {}
    Private tmpBitmap() As Bitmap = New Bitmap(-1) {}

    ''' <summary>Registers a picture file and returns its id; a missing file gives a blank w x h bitmap.</summary>
    Public Function AddFile(ByVal path As String, Optional ByVal w As Integer = 32, Optional ByVal h As Integer = 32) As Integer
        Counter += 1
        ReDim Preserve tmpFileName(Counter), tmpBitmap(Counter)
        tmpFileName(Counter) = path
        If IO.File.Exists(path) Then
            tmpBitmap(Counter) = New Bitmap(path)
        Else
            tmpBitmap(Counter) = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        End If
        Return Counter
    End Function

    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal tsize As Integer = 1) As Bitmap
        Return tmpBitmap(nr)
    End Function
End Module
