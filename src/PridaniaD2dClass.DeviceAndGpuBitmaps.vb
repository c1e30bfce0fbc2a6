Imports SharpDX
Imports SharpDX.Direct2D1
Imports SharpDX.Mathematics.Interop
Partial Public Class PridaniaD2dClass

    ''' <summary>
    ''' Makes the render target the GDI bitmaps are drawn through: a DeviceContextRenderTarget on
    ''' the class factory, premultiplied BGRA as GDI+ keeps it, at the DPI of g. It is bound to an
    ''' HDC only when drawing starts (BeginDraw, CopyDefaultGdiBitmapTo). False when Direct2D cannot
    ''' make it.
    ''' </summary>
    Private Function InitializeDevice(ByVal g As Graphics) As Boolean
        Dim props As RenderTargetProperties
        Try
            props = New RenderTargetProperties(RenderTargetType.Default, New PixelFormat(SharpDX.DXGI.Format.B8G8R8A8_UNorm, AlphaMode.Premultiplied), g.DpiX, g.DpiY, RenderTargetUsage.GdiCompatible, FeatureLevel.Level_DEFAULT)
            TargetGdi = New DeviceContextRenderTarget(Factory, props)
            ' The draw calls go through the device context of the target in use, also after a
            ' size change has made a new target.
            dc = TargetGdi.QueryInterface(Of SharpDX.Direct2D1.DeviceContext)()
            Return True
        Catch ex As Exception
            TargetGdi = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads tBmp to the GPU into slot tSlot, or into a free slot when tSlot is -1, and writes
    ''' the slot number into tBmp.Tag so the draw calls find it. The GPU copy lives until
    ''' RemoveGdiBitmapFromGpu, a size change of the target, or DisposeTarget.
    ''' </summary>
    Public Sub AddGdiBitmapToGpu(ByVal tBmp As System.Drawing.Bitmap, ByVal tSlot As Integer)
        Dim i As Integer
        Dim data As System.Drawing.Imaging.BitmapData
        Dim props As BitmapProperties

        If IsNothing(tBmp) Or IsNothing(TargetGdi) Then Exit Sub
        If tSlot = -1 Then
            For i = 0 To gpuBitmapCount
                If IsNothing(gpuBitmap(i)) And IsNothing(gpuBitmapGdiBitmapRef(i)) Then
                    tSlot = i
                    Exit For
                End If
            Next
        End If
        If tSlot = -1 Then
            If gpuBitmapCount >= gpuBitmap.GetUpperBound(0) Then
                ' All 1,001 slots hold a bitmap: the copies whose GDI bitmap is gone are dropped
                ' and their slots taken again.
                GarbageCollectGpuBitmaps()
                For i = 0 To gpuBitmapCount
                    If IsNothing(gpuBitmap(i)) Then
                        tSlot = i
                        Exit For
                    End If
                Next
                If tSlot = -1 Then Exit Sub
            Else
                gpuBitmapCount += 1
                tSlot = gpuBitmapCount
            End If
        End If
        If tSlot > gpuBitmapCount Then gpuBitmapCount = tSlot
        If Not IsNothing(gpuBitmap(tSlot)) Then
            gpuBitmap(tSlot).Dispose()
            gpuBitmap(tSlot) = Nothing
        End If

        props = New BitmapProperties(New PixelFormat(SharpDX.DXGI.Format.B8G8R8A8_UNorm, AlphaMode.Premultiplied))
        data = tBmp.LockBits(New System.Drawing.Rectangle(0, 0, tBmp.Width, tBmp.Height), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Try
            gpuBitmap(tSlot) = New SharpDX.Direct2D1.Bitmap(TargetGdi, New Size2(tBmp.Width, tBmp.Height), New DataPointer(data.Scan0, data.Stride * tBmp.Height), data.Stride, props)
        Finally
            tBmp.UnlockBits(data)
        End Try
        gpuBitmapGdiBitmapRef(tSlot) = tBmp
        tBmp.Tag = tSlot
    End Sub

    ''' <summary>
    ''' Draws from now on onto tBitmap (through g) instead of the class's own 512x512 bitmap. The
    ''' target is rebuilt when the size differs, which drops the GPU copies.
    ''' </summary>
    Public Sub BindToUI(ByVal g As Graphics, ByVal tBitmap As System.Drawing.Bitmap)
        useG = g
        curGdiBitmap = tBitmap
        curGdiBitmapType = EnumCurGdiBitmapType.UiBitmap
        EnsureReady(useG, curGdiBitmap.Size)
    End Sub

    ''' <summary>
    ''' Goes back to drawing on the class's own bitmap; the screen's Graphics is no longer used.
    ''' </summary>
    Public Sub UnbindFromUI()
        If IsNothing(defaultGdiBitmap) Then Exit Sub
        useG = defaultG
        curGdiBitmap = defaultGdiBitmap
        curGdiBitmapType = EnumCurGdiBitmapType.DefaultBitmap
        EnsureReady(useG, curGdiBitmap.Size)
    End Sub

    ''' <summary>
    ''' Shows tBmp on the form, scaled to tPercent percent of its size, through a render target of
    ''' its own bound to the form's HDC. Pixels are doubled sharply at 100 and 200 percent, other
    ''' sizes are smoothed when direct2d.txt asks for the extra scaling operations.
    ''' </summary>
    Public Sub StretchOperation(ByVal tForm As Form, ByVal tBmp As System.Drawing.Bitmap, ByVal tPercent As Integer)
        Dim g As Graphics
        Dim props As RenderTargetProperties
        Dim bmpProps As BitmapProperties
        Dim data As System.Drawing.Imaging.BitmapData
        Dim destW As Integer
        Dim destH As Integer
        Dim interpolation As SharpDX.Direct2D1.BitmapInterpolationMode
        Dim newBounds As SharpDX.Rectangle

        If IsNothing(tBmp) Or IsNothing(tForm) Then Exit Sub
        If tPercent < 1 Then tPercent = 100
        destW = CInt(tBmp.Width * tPercent / 100)
        destH = CInt(tBmp.Height * tPercent / 100)

        If IsNothing(targetStretch) Then
            props = New RenderTargetProperties(RenderTargetType.Default, New PixelFormat(SharpDX.DXGI.Format.B8G8R8A8_UNorm, AlphaMode.Premultiplied), 0, 0, RenderTargetUsage.GdiCompatible, FeatureLevel.Level_DEFAULT)
            targetStretch = New DeviceContextRenderTarget(stretchFactory, props)
        End If

        g = Graphics.FromHwnd(tForm.Handle)
        stretchHdc = g.GetHdc()
        Try
            newBounds = New SharpDX.Rectangle(0, 0, destW, destH)
            stretchBounds = newBounds
            targetStretch.BindDeviceContext(stretchHdc, New RawRectangle(0, 0, destW, destH))
            targetStretch.BeginDraw()

            ' The GPU copy is kept between frames and only made again when the picture size
            ' changes; otherwise the new pixels are copied into it.
            If Not IsNothing(stretchBitmap) Then
                If stretchBitmap.PixelSize.Width <> tBmp.Width Or stretchBitmap.PixelSize.Height <> tBmp.Height Then
                    stretchBitmap.Dispose()
                    stretchBitmap = Nothing
                End If
            End If
            data = tBmp.LockBits(New System.Drawing.Rectangle(0, 0, tBmp.Width, tBmp.Height), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            Try
                If IsNothing(stretchBitmap) Then
                    bmpProps = New BitmapProperties(New PixelFormat(SharpDX.DXGI.Format.B8G8R8A8_UNorm, AlphaMode.Premultiplied))
                    stretchBitmap = New SharpDX.Direct2D1.Bitmap(targetStretch, New Size2(tBmp.Width, tBmp.Height), New DataPointer(data.Scan0, data.Stride * tBmp.Height), data.Stride, bmpProps)
                Else
                    stretchBitmap.CopyFromMemory(data.Scan0, data.Stride)
                End If
            Finally
                tBmp.UnlockBits(data)
            End Try

            interpolation = SharpDX.Direct2D1.BitmapInterpolationMode.NearestNeighbor
            If tPercent <> 100 And tPercent <> 200 And game.useD2D_ExtraScalingOps Then
                interpolation = SharpDX.Direct2D1.BitmapInterpolationMode.Linear
            End If
            targetStretch.DrawBitmap(stretchBitmap, New RawRectangleF(0, 0, destW, destH), 1.0F, interpolation, New RawRectangleF(0, 0, tBmp.Width, tBmp.Height))
            targetStretch.EndDraw()
        Finally
            g.ReleaseHdc(stretchHdc)
            stretchHdc = IntPtr.Zero
            g.Dispose()
        End Try
    End Sub

End Class
