''' <summary>
''' A pixel cache of one sprite sheet at its three sizes (normal, big, small), built once by
''' CustomBitmapClass.InitializeTextureRelatedStuff for the map renderer.
''' </summary>
Public Class SimpleByteCache

    Public Sub New()
    End Sub

    ''' <summary>Caches the colour bytes of the three sizes of sprite id.</summary>
    Public Sub SetMultiRGBCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer)
        Throw New NotImplementedException() ' issue 6: pixel caches of the map renderer
    End Sub

    Public Sub SetSingleFredAlphaCache(ByVal landscapeNr As Integer, ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer, ByVal flag As Boolean)
        Throw New NotImplementedException() ' issue 6: pixel caches of the map renderer
    End Sub

    Public Sub SetSingleFredAlphaCacheStrip(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap, ByVal id As Integer)
        Throw New NotImplementedException() ' issue 6: pixel caches of the map renderer
    End Sub

    ''' <summary>Caches the alpha bytes of the three sizes of a mask.</summary>
    Public Sub SetSingleAlphaCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmpSmall As Bitmap)
        Throw New NotImplementedException() ' issue 6: pixel caches of the map renderer
    End Sub
End Class
