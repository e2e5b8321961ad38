Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' A pixel cache of one sprite sheet at its three sizes (normal, big, small), built once by
''' CustomBitmapClass.InitializeTextureRelatedStuff for the map renderer. Index 0 is the normal
''' size, 1 the big and 2 the small; each holds the 32-bit BGRA bytes (or only the alpha bytes)
''' row by row.
''' </summary>
Public Class SimpleByteCache
    Public Id As Integer = -1
    Public LandscapeNr As Integer = -1
    Public Flag As Boolean
    Public Strip As Boolean
    Public AlphaOnly As Boolean
    Public Width(2) As Integer
    Public Height(2) As Integer
    Public Bytes(2)() As Byte

    Public Sub New()
    End Sub

    ''' <summary>Caches the colour bytes of the three sizes of sprite id.</summary>
    Public Sub SetMultiRGBCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer)
        Me.Id = id
        Fill(bmp0, bmp1, bmpSmall)
    End Sub

    ''' <summary>Caches the colour bytes of the landscape's sheet.</summary>
    Public Sub SetSingleFredAlphaCache(ByVal landscapeNr As Integer, ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer, ByVal flag As Boolean)
        Me.LandscapeNr = landscapeNr
        Me.Id = id
        Me.Flag = flag
        Fill(bmp0, bmp1, bmpSmall)
    End Sub

    ''' <summary>Caches the colour bytes of a landscape's basic sprite strip.</summary>
    Public Sub SetSingleFredAlphaCacheStrip(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer)
        Me.Id = id
        Strip = True
        Fill(bmp0, bmp1, bmpSmall)
    End Sub

    ''' <summary>Caches the alpha bytes of the three sizes of a mask.</summary>
    Public Sub SetSingleAlphaCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap)
        AlphaOnly = True
        Fill(bmp0, bmp1, bmpSmall)
    End Sub

    Private Sub Fill(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap)
        Dim bmps() As Bitmap = {bmp0, bmp1, bmpSmall}
        For i As Integer = 0 To 2
            If IsNothing(bmps(i)) Then Continue For
            Width(i) = bmps(i).Width
            Height(i) = bmps(i).Height
            Dim data As BitmapData = bmps(i).LockBits(New Rectangle(0, 0, Width(i), Height(i)), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim argb(Width(i) * Height(i) * 4 - 1) As Byte
            For y As Integer = 0 To Height(i) - 1
                Marshal.Copy(data.Scan0 + y * data.Stride, argb, y * Width(i) * 4, Width(i) * 4)
            Next
            bmps(i).UnlockBits(data)
            If AlphaOnly Then
                Dim a(Width(i) * Height(i) - 1) As Byte
                For p As Integer = 0 To a.Length - 1
                    a(p) = argb(p * 4 + 3)
                Next
                Bytes(i) = a
            Else
                Bytes(i) = argb
            End If
        Next
    End Sub
End Class
