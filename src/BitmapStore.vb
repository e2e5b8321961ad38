''' <summary>
''' The sprites, by id. A sprite whose picture file is missing is a blank placeholder.
''' </summary>
Public Module BitmapStore
    Public Counter As Integer = -1
    Public tmpFileName() As String = New String(-1) {}
    ''' <summary>True for the program's own pictures, False for those a scenario brings.</summary>
    Public tmpIsSystem() As Boolean = New Boolean(-1) {}
    ''' <summary>Pixel caches of the map renderer, by sprite id.</summary>
    Public simpleByteCacheSet() As Boolean = New Boolean(-1) {}
    Public simpleByteCacheObj() As SimpleByteCache = New SimpleByteCache(-1) {}
    Private tmpBitmap() As Bitmap = New Bitmap(-1) {}

    ''' <summary>Registers a picture file and returns its id; a missing file gives a blank w x h bitmap.</summary>
    Public Function AddFile(ByVal path As String, Optional ByVal w As Integer = 32, Optional ByVal h As Integer = 32, Optional ByVal isSystem As Boolean = True) As Integer
        Counter += 1
        ReDim Preserve tmpFileName(Counter), tmpBitmap(Counter), tmpIsSystem(Counter), simpleByteCacheSet(Counter), simpleByteCacheObj(Counter)
        tmpFileName(Counter) = path
        tmpIsSystem(Counter) = isSystem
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

    Public Function GetWidth(ByVal nr As Integer, Optional ByVal tsize As Integer = 0) As Integer
        Return GetBitmap(nr, tsize).Width
    End Function

    Public Function Getheight(ByVal nr As Integer, Optional ByVal tsize As Integer = 0) As Integer
        Return GetBitmap(nr, tsize).Height
    End Function

    ''' <summary>Memory held by the pictures, in KB (4 bytes a pixel).</summary>
    Public Function GetMemorySize() As Integer
        Dim total As Long = 0
        Dim i As Integer
        For i = 0 To Counter
            If Not IsNothing(tmpBitmap(i)) Then total += CLng(tmpBitmap(i).Width) * tmpBitmap(i).Height * 4
        Next
        Return CInt(total \ 1024)
    End Function
End Module
