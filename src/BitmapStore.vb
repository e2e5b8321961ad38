''' <summary>
''' The sprites, by id. A sprite whose picture file is missing is a blank placeholder.
''' Each sprite has three sizes: 0 normal, 1 big (twice the normal) and -1 small (half of it).
''' </summary>
Public Module BitmapStore
    Public Counter As Integer = -1
    Public tmpFileName() As String = New String(-1) {}
    ''' <summary>True for the program's own pictures, False for those a scenario brings.</summary>
    Public tmpIsSystem() As Boolean = New Boolean(-1) {}
    ''' <summary>Pixel caches of the map renderer, by sprite id.</summary>
    Public simpleByteCacheSet() As Boolean = New Boolean(-1) {}
    Public simpleByteCacheObj() As SimpleByteCache = New SimpleByteCache(-1) {}
    ' Normal size of each sprite; the bitmaps are made on first use.
    Private tmpW() As Integer = New Integer(-1) {}
    Private tmpH() As Integer = New Integer(-1) {}
    Private tmpFill() As Color = New Color(-1) {}
    Private tmpBitmap() As Bitmap = New Bitmap(-1) {}
    Private tmpBitmapBig() As Bitmap = New Bitmap(-1) {}
    Private tmpBitmapSmall() As Bitmap = New Bitmap(-1) {}

    ''' <summary>
    ''' Registers a picture file and returns its id; a file already registered keeps its id. A missing
    ''' file gives a blank w x h placeholder (the normal size), transparent or of one plain colour fill.
    ''' </summary>
    Public Function AddFile(ByVal path As String, Optional ByVal w As Integer = 32, Optional ByVal h As Integer = 32, Optional ByVal isSystem As Boolean = True, Optional ByVal fill As Color = Nothing) As Integer
        For i As Integer = 0 To Counter
            If tmpFileName(i) = path Then Return i
        Next
        Counter += 1
        ReDim Preserve tmpFileName(Counter), tmpIsSystem(Counter), simpleByteCacheSet(Counter), simpleByteCacheObj(Counter)
        ReDim Preserve tmpW(Counter), tmpH(Counter), tmpFill(Counter), tmpBitmap(Counter), tmpBitmapBig(Counter), tmpBitmapSmall(Counter)
        tmpFileName(Counter) = path
        tmpIsSystem(Counter) = isSystem
        tmpW(Counter) = w
        tmpH(Counter) = h
        tmpFill(Counter) = fill
        Return Counter
    End Function

    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal tsize As Integer = 0) As Bitmap
        If IsNothing(tmpBitmap(nr)) Then
            If IO.File.Exists(tmpFileName(nr)) Then
                tmpBitmap(nr) = New Bitmap(tmpFileName(nr))
            Else
                tmpBitmap(nr) = New Bitmap(Math.Max(1, tmpW(nr)), Math.Max(1, tmpH(nr)), Imaging.PixelFormat.Format32bppPArgb)
                If tmpFill(nr).A > 0 Then
                    Using g As Graphics = Graphics.FromImage(tmpBitmap(nr))
                        g.Clear(tmpFill(nr))
                    End Using
                End If
            End If
        End If
        If tsize = 1 Then
            If IsNothing(tmpBitmapBig(nr)) Then tmpBitmapBig(nr) = Scaled(tmpBitmap(nr), tmpBitmap(nr).Width * 2, tmpBitmap(nr).Height * 2)
            Return tmpBitmapBig(nr)
        ElseIf tsize = -1 Then
            If IsNothing(tmpBitmapSmall(nr)) Then tmpBitmapSmall(nr) = Scaled(tmpBitmap(nr), Math.Max(1, tmpBitmap(nr).Width \ 2), Math.Max(1, tmpBitmap(nr).Height \ 2))
            Return tmpBitmapSmall(nr)
        End If
        Return tmpBitmap(nr)
    End Function

    Private Function Scaled(ByVal bmp As Bitmap, ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim result As New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(bmp, 0, 0, w, h)
        End Using
        Return result
    End Function

    Public Function GetWidth(ByVal nr As Integer, Optional ByVal tsize As Integer = 0) As Integer
        Return GetBitmap(nr, tsize).Width
    End Function

    Public Function Getheight(ByVal nr As Integer, Optional ByVal tsize As Integer = 0) As Integer
        Return GetBitmap(nr, tsize).Height
    End Function

    ''' <summary>Memory held by the pictures made so far, in KB (4 bytes a pixel).</summary>
    Public Function GetMemorySize() As Integer
        Dim total As Long = 0
        Dim i As Integer
        For i = 0 To Counter
            For Each b As Bitmap In {tmpBitmap(i), tmpBitmapBig(i), tmpBitmapSmall(i)}
                If Not IsNothing(b) Then total += CLng(b.Width) * b.Height * 4
            Next
        Next
        Return CInt(total \ 1024)
    End Function
End Module
