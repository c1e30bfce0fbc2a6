Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' The pixels of one picture at its three zoom levels, kept as byte arrays so hex textures can be
''' combined without locking bitmaps each time (BitmapStore.simpleByteCacheObj). Index 0 holds zoom
''' -1, 1 zoom 0 and 2 zoom 1. Each array runs row by row, Width pixels to a row. An alpha cache
''' leaves Red, Green and Blue empty.
''' </summary>
Public Class SimpleByteCache
    Public Width(2) As Integer
    Public Height(2) As Integer
    Public Red(2)() As Byte
    Public Green(2)() As Byte
    Public Blue(2)() As Byte
    Public Alpha(2)() As Byte
    ''' <summary>
    ''' The BitmapStore number the cache was made from.
    ''' </summary>
    Public BitmapNr As Integer
    ''' <summary>
    ''' The landscape type of a sheet cache, -1 for other caches.
    ''' </summary>
    Public LandscapeNr As Integer

    Public Sub New()
        BitmapNr = -1
        LandscapeNr = -1
    End Sub

    ''' <summary>
    ''' Keeps red, green, blue and alpha of a picture at zoom 0, 1 and -1.
    ''' </summary>
    Public Sub SetMultiRGBCache(ByVal bmpZoom0 As Bitmap, ByVal bmpZoom1 As Bitmap, ByVal bmpZoomMinus1 As Bitmap, ByVal tBitmapNr As Integer)
        BitmapNr = tBitmapNr
        Me.SetSingleSolreniaAlphaCache(-1, bmpZoom0, bmpZoom1, bmpZoomMinus1, tBitmapNr, True)
    End Sub

    ''' <summary>
    ''' Keeps only the alpha of a picture at zoom 0, 1 and -1, such as the hex mask.
    ''' </summary>
    Public Sub SetSingleAlphaCache(ByVal bmpZoom0 As Bitmap, ByVal bmpZoom1 As Bitmap, ByVal bmpZoomMinus1 As Bitmap)
        Me.SetSingleSolreniaAlphaCache(-1, bmpZoom0, bmpZoom1, bmpZoomMinus1, BitmapNr, False)
    End Sub

    ''' <summary>
    ''' Keeps the alpha of a landscape's sprite sheet at zoom 0, 1 and -1, and its colours too when
    ''' keepColour is set.
    ''' </summary>
    Public Sub SetSingleSolreniaAlphaCache(ByVal tLandscapeNr As Integer, ByVal bmpZoom0 As Bitmap, ByVal bmpZoom1 As Bitmap, ByVal bmpZoomMinus1 As Bitmap, ByVal tBitmapNr As Integer, ByVal keepColour As Boolean)
        Dim z As Integer
        Dim bmp As Bitmap
        Dim data As BitmapData
        Dim raw() As Byte
        Dim x As Integer
        Dim y As Integer
        Dim p As Integer
        Dim q As Integer

        LandscapeNr = tLandscapeNr
        BitmapNr = tBitmapNr
        For z = 0 To 2
            bmp = Nothing
            If z = 0 Then bmp = bmpZoomMinus1
            If z = 1 Then bmp = bmpZoom0
            If z = 2 Then bmp = bmpZoom1
            Width(z) = 0
            Height(z) = 0
            Red(z) = Nothing
            Green(z) = Nothing
            Blue(z) = Nothing
            Alpha(z) = Nothing
            If Not IsNothing(bmp) Then
                Width(z) = bmp.Width
                Height(z) = bmp.Height
                ReDim Alpha(z)(Width(z) * Height(z) - 1)
                If keepColour = True Then
                    ReDim Red(z)(Width(z) * Height(z) - 1)
                    ReDim Green(z)(Width(z) * Height(z) - 1)
                    ReDim Blue(z)(Width(z) * Height(z) - 1)
                End If
                data = bmp.LockBits(New Rectangle(0, 0, Width(z), Height(z)), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                ReDim raw(data.Stride * Height(z) - 1)
                Marshal.Copy(data.Scan0, raw, 0, raw.Length)
                bmp.UnlockBits(data)
                ' 32 bpp ARGB lies in memory as blue, green, red, alpha.
                For y = 0 To Height(z) - 1
                    For x = 0 To Width(z) - 1
                        p = y * data.Stride + x * 4
                        q = y * Width(z) + x
                        Alpha(z)(q) = raw(p + 3)
                        If keepColour = True Then
                            Red(z)(q) = raw(p + 2)
                            Green(z)(q) = raw(p + 1)
                            Blue(z)(q) = raw(p)
                        End If
                    Next
                Next
            End If
        Next
    End Sub
End Class
