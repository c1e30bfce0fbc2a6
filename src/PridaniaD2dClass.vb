' Draws with Direct2D onto GDI+ bitmaps by binding a Direct2D render target to the device context
' of a System.Drawing bitmap, and keeps GPU copies of GDI bitmaps in a slot table whose index is
' stored in each GDI bitmap's Tag. A frame runs BeginDraw, then any Draw calls through dc, then
' EndDraw; the succes flag and the held Hdc carry state between those calls. EnsureReady rebuilds
' the target whenever the bitmap size changes, and DisposeAll tears everything down. When
' game.useD2D_Cinematic is false, the constructor, Initialize and DisposeAll do nothing.
Imports SharpDX
Imports SharpDX.Direct2D1
Imports SharpDX.Mathematics.Interop
Public Partial Class PridaniaD2dClass


    Dim game As GameClass
    ''' <summary>
    ''' Set from the result of InitializeDevice and cleared by DisposeTarget; while it is false,
    ''' BeginDraw and Initialize show a message and stop.
    ''' </summary>
    Dim Ready As Boolean ' initialize to false
    Dim _factory As Factory = New Factory()
    Private TargetGdi As DeviceContextRenderTarget

    ''' <summary>
    ''' Canvas rectangle the current target was built for; EnsureReady compares each new size
    ''' against it.
    ''' </summary>
    Private Bounds As SharpDX.Rectangle


    ''' <summary>
    ''' Device context handle taken from useG; ReleaseHDC always puts it back to IntPtr.Zero, which
    ''' CopyDefaultGdiBitmapTo checks for.
    ''' </summary>
    Private Hdc As IntPtr
    ''' <summary>
    ''' Set true at the start of BeginDraw and false on any failure; EndDraw only ends drawing while
    ''' it is still true.
    ''' </summary>
    Private succes As Boolean


    ''' <summary>
    ''' Taken from TargetGdi in Initialize; every effect and Draw method goes through it.
    ''' </summary>
    Dim dc As DeviceContext

    Dim useG As Graphics
    Dim defaultG As Graphics
    Dim defaultGdiBitmap As System.Drawing.Bitmap
    Dim curGdiBitmap As System.Drawing.Bitmap ' we must be able to switch what bitmap to draw on (back buffer, or a help buffer) to Clear it or others
    Dim curGdiBitmapType As EnumCurGdiBitmapType

    Dim targetStretch As DeviceContextRenderTarget

    Dim stretchBitmap As SharpDX.Direct2D1.Bitmap
    Dim _stretchFactory As Factory = New Factory()

    Private stretchBounds As SharpDX.Rectangle
    Private stretchHdc As IntPtr

    ''' <summary>
    ''' Highest slot index the cleanup loops scan, walking down to 0; -1 means no slot has been
    ''' used.
    ''' </summary>
    Dim gpuBitmapCount As Integer = -1
    ''' <summary>
    ''' Slot i pairs the GDI bitmap in gpuBitmapGdiBitmapRef(i) with its GPU copy in gpuBitmap(i),
    ''' and that GDI bitmap's Tag holds i; indexes run from 0 to 1000.
    ''' </summary>
    Dim gpuBitmapGdiBitmapRef(1000) As System.Drawing.Bitmap
    Dim gpuBitmap(1000) As SharpDX.Direct2D1.Bitmap


    Dim bmpBrush As BitmapBrush
    Dim effectShadow As Effects.Shadow
    Dim effectColorMatrix As Effects.ColorMatrix
    Dim effectBlendy As Effects.Blend
    Dim effectComposite As Effects.Composite
    Dim effectAffine As Effects.AffineTransform2D
    Dim effectAtlas As Effects.Atlas
    Dim effectAtlas2 As Effects.Atlas

    Sub New(ByVal tgame As GameClass)
        game = tgame
        If game.useD2D_Cinematic = False Then Exit Sub

        defaultGdiBitmap = New System.Drawing.Bitmap(512, 512, Imaging.PixelFormat.Format32bppPArgb)
        defaultGdiBitmap.SetResolution(96, 96)  ' unsure if necessary

        defaultG = Graphics.FromImage(defaultGdiBitmap)

        useG = defaultG
        curGdiBitmap = defaultGdiBitmap
        curGdiBitmapType = EnumCurGdiBitmapType.DefaultBitmap
        InitializeDevice(useG)

        Ready = True
        Call Initialize()

    End Sub
    ''' <summary>
    ''' GPU bitmaps and their Tags are dropped before the target, so the next GetGpuBitmapSlot call
    ''' uploads each bitmap anew.
    ''' </summary>
    Public Sub DisposeTarget()


        If Not TargetGdi Is Nothing Then
            Me.RemoveAllGpuBitmaps(True)
            TargetGdi.Dispose()
            TargetGdi = Nothing
        End If

        Ready = False
    End Sub
    <CLSCompliant(False)>
    Public Shadows Property Factory() As Factory
        Get
            Return _factory
        End Get
        Set(ByVal value As Factory)
            ' The old factory is disposed before it is replaced, so assigning Nothing, as
            ' EnsureFactoryReleased does, releases it.
            If Not IsNothing(_factory) Then _factory.Dispose()
            _factory = value
        End Set
    End Property
    <CLSCompliant(False)>
    Public Shadows Property stretchFactory() As Factory
        Get
            Return _stretchFactory
        End Get
        Set(ByVal value As Factory)
            If Not IsNothing(_stretchFactory) Then _stretchFactory.Dispose()
            _stretchFactory = value
        End Set
    End Property


    Public Sub Initialize()
        ' only called once during whole program
        If game.useD2D_Cinematic = False Then Exit Sub
        EnsureReady(useG, curGdiBitmap.Size)
        If Not Me.Ready Then
            MsgBox("bug in d2d !!!")
            succes = False
            Exit Sub
        End If
        Try

            ' The DeviceContext interface is needed because effects and DrawImage are not
            ' available on the plain render target.
            dc = TargetGdi.QueryInterface(Of SharpDX.Direct2D1.DeviceContext)()

            effectShadow = New Effects.Shadow(dc)
            effectAffine = New Effects.AffineTransform2D(dc)
            effectComposite = New Effects.Composite(dc)
            effectAtlas = New Effects.Atlas(dc)
            effectAtlas2 = New Effects.Atlas(dc)
            effectColorMatrix = New Effects.ColorMatrix(dc)
            effectBlendy = New Effects.Blend(dc)

        Catch ex As Exception
            ' On any failure the D2D path is switched off, so later calls to Initialize and
            ' DisposeAll exit at once.
            game.useD2D_Cinematic = False
        End Try


    End Sub
    Public Sub BeginDraw()
        ' called every frame
        EnsureReady(useG, curGdiBitmap.Size)
        If Not Me.Ready Then
            MsgBox("bug in d2d...")
            succes = False
            Exit Sub
        End If

        Dim lockArea As System.Drawing.Rectangle
        Try
            succes = True
            ' Only the UI bitmap is bound to an HDC here; the default bitmap is bound in
            ' CopyDefaultGdiBitmapTo.
            If curGdiBitmapType = EnumCurGdiBitmapType.UiBitmap Then
                lockArea.Width = curGdiBitmap.Width
                lockArea.Height = curGdiBitmap.Height

                ' If GetHdc throws, the Graphics is recreated from curGdiBitmap and tried once
                ' more; a second failure falls to the outer Catch and clears succes.
                Try
                    Hdc = useG.GetHdc()
                Catch ex As Exception
                    useG.Dispose()

                    useG = Graphics.FromImage(curGdiBitmap)

                    Hdc = useG.GetHdc()
                End Try

                ' RawRectangle takes left, top, right, bottom; with X and Y at 0, a 512x512 bitmap
                ' binds as (0,0,512,512), the whole bitmap.
                Dim lockRectangle As RawRectangle = New RawRectangle(lockArea.X, lockArea.Y, lockArea.Width, lockArea.Height)
                TargetGdi.BindDeviceContext(Hdc, lockRectangle)
            End If
            TargetGdi.BeginDraw()

        Catch ex As Exception
            succes = False
        End Try


    End Sub
    Public Sub GarbageCollectGpuBitmaps()
        ' remove gpubitmap when gdibitmap is removed by gdi drawing class
        ' Remark: Currently the gpu do not remove automatically when gdibitmap equals nothing during draw,
        For i As Integer = Me.gpuBitmapCount To 0 Step -1
            If Not IsNothing(gpuBitmap(i)) Then

                If IsNothing(gpuBitmapGdiBitmapRef(i)) Then
                    gpuBitmap(i).Dispose()
                    gpuBitmap(i) = Nothing
                End If
            End If
        Next
    End Sub
    Public Sub RemoveGdiBitmapFromGpu(ByRef tBmp As System.Drawing.Bitmap)

        ' Tag holds the slot index; the reference slot and the Tag are both cleared, so a later
        ' draw of the same bitmap uploads it again.
        If Not IsNothing(tBmp.Tag) Then
            ' we got to remove it from the gpu...
            Dim devBmpId = CInt(tBmp.Tag)
            gpuBitmap(devBmpId).Dispose()
            gpuBitmap(devBmpId) = Nothing
            If Not IsNothing(gpuBitmapGdiBitmapRef(devBmpId)) Then
                gpuBitmapGdiBitmapRef(devBmpId).Tag = Nothing
                gpuBitmapGdiBitmapRef(devBmpId) = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' With False the GDI references and Tags stay in place, which lets LoadD2DBitmap upload the
    ''' same bitmaps again.
    ''' </summary>
    Public Sub RemoveAllGpuBitmaps(ByVal removeGdiBitmapReferences As Boolean)
        For i As Integer = Me.gpuBitmapCount To 0 Step -1

            If Not IsNothing(gpuBitmap(i)) Then
                gpuBitmap(i).Dispose()
                gpuBitmap(i) = Nothing
                If removeGdiBitmapReferences Then
                    If Not IsNothing(gpuBitmapGdiBitmapRef(i)) Then
                        gpuBitmapGdiBitmapRef(i).Tag = Nothing
                        gpuBitmapGdiBitmapRef(i) = Nothing
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each slot that still has a GDI reference is uploaded again at its own index i, so the index
    ''' already stored in that bitmap's Tag stays correct.
    ''' </summary>
    Private Sub LoadD2DBitmap()

        RemoveAllGpuBitmaps(False)
        For i As Integer = Me.gpuBitmapCount To 0 Step -1

            If IsNothing(gpuBitmap(i)) Then
                If Not IsNothing(gpuBitmapGdiBitmapRef(i)) Then
                    Me.AddGdiBitmapToGpu(Me.gpuBitmapGdiBitmapRef(i), i)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' On the UI bitmap the HDC taken in BeginDraw is released only after EndDraw has finished with
    ''' it.
    ''' </summary>
    Public Sub EndDraw()

        If succes Then
            Try
                TargetGdi.EndDraw()
                If curGdiBitmapType = EnumCurGdiBitmapType.UiBitmap Then
                    Me.ReleaseHDC(useG)
                End If

            Catch ex As Exception
                succes = False
            End Try
        End If
        If Not succes Then
            MsgBox("bug in d2d")
        End If

    End Sub
    Public Sub CopyDefaultGdiBitmapTo(ByRef targetG As Graphics, ByRef targetBitmap As System.Drawing.Bitmap)
        Dim lockArea As System.Drawing.Rectangle
        lockArea.Width = curGdiBitmap.Width
        lockArea.Height = curGdiBitmap.Height

        Dim sedestRect As System.Drawing.Rectangle
        If Me.curGdiBitmapType = EnumCurGdiBitmapType.UiBitmap Then

            sedestRect.Width = targetBitmap.Width
            sedestRect.Height = targetBitmap.Height

            ' In UI mode the target is already bound, so only the copy of defaultGdiBitmap into
            ' targetBitmap is done.
            DrawMod.DrawSimplePart2Fast(targetG, defaultGdiBitmap, targetBitmap, sedestRect, sedestRect)

        ElseIf Me.curGdiBitmapType = EnumCurGdiBitmapType.DefaultBitmap Then

            ' Any HDC still held is released first, so only one is outstanding on useG.
            If Hdc <> IntPtr.Zero Then Me.ReleaseHDC(useG)
            Hdc = useG.GetHdc()

            Dim lockRectangle As RawRectangle = New RawRectangle(lockArea.X, lockArea.Y, lockArea.Width, lockArea.Height)
            TargetGdi.BindDeviceContext(Hdc, lockRectangle)

            sedestRect.Width = targetBitmap.Width
            sedestRect.Height = targetBitmap.Height

            DrawMod.DrawSimplePart2Fast(targetG, defaultGdiBitmap, targetBitmap, sedestRect, sedestRect)

            TargetGdi.EndDraw()


        End If
    End Sub
    ''' <summary>
    ''' The effects are created together in Initialize, so checking effectAtlas alone guards the
    ''' whole group.
    ''' </summary>
    Public Sub Uninitialize()
        ' reponsible for releasing all COM related or large resources
        If Not IsNothing(Me.bmpBrush) Then bmpBrush.Dispose()
        If Not IsNothing(effectAtlas) Then
            effectShadow.Dispose()
            effectComposite.Dispose()
            effectAffine.Dispose()
            effectBlendy.Dispose()
            effectColorMatrix.Dispose()
            effectAtlas.Dispose()
            effectAtlas2.Dispose()
        End If
        If Not IsNothing(dc) Then
            dc.Dispose()
            dc = Nothing
        End If

    End Sub
    Private Sub EnsureReady(ByVal g As Graphics, ByVal canvasSize As Size)
        ' The size is turned into a rectangle at the origin, for example 512x512 gives
        ' (0,0,512,512). An equal rectangle keeps the target; any other rectangle disposes it and
        ' builds a new one.
        Dim newBounds As SharpDX.Rectangle = New SharpDX.Rectangle(0, 0, canvasSize.Width, canvasSize.Height)
        If Ready Then
            If SameBounds(newBounds) Then
                Exit Sub
            Else
                DisposeTarget()
            End If
        End If
        Bounds = newBounds
        Ready = InitializeDevice(g)
    End Sub
    Private Sub ReleaseHDC(ByVal g As Graphics)
        Try
            ' Hdc is reset in Finally whether or not the release throws.
            If Not IsNothing(Hdc) Then g.ReleaseHdc(Hdc)
        Catch ex As Exception
            Hdc = Nothing
        Finally
            Hdc = Nothing
        End Try
    End Sub
    Public Sub DisposeAll()
        If game.useD2D_Cinematic = False Then Exit Sub
        ' Effects and dc are released before the target they came from, and the GDI Graphics and
        ' bitmap are released last.
        Uninitialize()

        If curGdiBitmapType = EnumCurGdiBitmapType.DefaultBitmap Then
            Me.ReleaseHDC(useG)
        End If
        DisposeTarget()
        EnsureFactoryReleased()
        If Not IsNothing(useG) Then
            useG.Dispose()
            useG = Nothing
        End If
        If Not IsNothing(defaultGdiBitmap) Then
            defaultGdiBitmap.Dispose()
            defaultGdiBitmap = Nothing
        End If

    End Sub
    Private Sub EnsureFactoryReleased()
        Factory = Nothing
        stretchFactory = Nothing
    End Sub
    Private Function SameBounds(ByVal newBounds As SharpDX.Rectangle) As Boolean
        Return newBounds.Equals(Bounds)
    End Function
    Private Function GetGpuBitmapSlot(ByVal tBmp As System.Drawing.Bitmap) As Integer


        ' An untagged bitmap is added to a new slot, and the slot is then read back from the Tag
        ' the add leaves.
        If Not IsNothing(tBmp.Tag) Then

            Return CInt(tBmp.Tag)
        Else
            ' we got to add it...
            AddGdiBitmapToGpu(tBmp, -1)
            Return CInt(tBmp.Tag)
        End If

    End Function
    Public Sub DrawClear() ' Clear the screen

        ' Alpha is fixed at 1 in both overloads, so the clear is always opaque; this overload uses
        ' r=1, g=0.5, b=0.
        dc.Clear(New RawColor4(1, 0.5, 0, 1))

    End Sub
    Public Sub DrawClear(ByVal r As Single, ByVal g As Single, ByVal b As Single) ' Clear the screen
        dc.Clear(New RawColor4(r, g, b, 1))

    End Sub
    Public Sub DrawBitmap(ByVal tBmp As System.Drawing.Bitmap, ByVal tx As Integer, ByVal ty As Integer)

        Dim devBmpId As Integer = GetGpuBitmapSlot(tBmp)


        ' Drawn at the bitmap's own size with no scaling; a 32x16 bitmap at (10,20) fills
        ' (10,20,42,36).
        Dim rawCord As New RawRectangleF(tx, ty, tx + tBmp.Width, ty + tBmp.Height)


        dc.DrawBitmap(gpuBitmap(devBmpId), rawCord, 1, SharpDX.Direct2D1.BitmapInterpolationMode.NearestNeighbor)

    End Sub
    Public Sub DrawBitmapPartRect(ByVal tBmp As System.Drawing.Bitmap, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer, ByVal sx As Integer, ByVal sy As Integer, ByVal sw As Integer, ByVal sh As Integer, Optional alpha As Single = 1.0)

        Dim devBmpId As Integer = GetGpuBitmapSlot(tBmp)


        ' Widths and heights become right and bottom edges; sx=64, sy=0, sw=32, sh=32 reads source
        ' (64,0,96,32), and Linear smooths any scaling to tw by th.
        Dim rawCord As New RawRectangleF(tx, ty, tx + tw, ty + th)
        Dim rawPartCord As New RawRectangleF(sx, sy, sx + sw, sy + sh)

        dc.DrawBitmap(gpuBitmap(devBmpId), rawCord, alpha, SharpDX.Direct2D1.BitmapInterpolationMode.Linear, rawPartCord)


    End Sub

    Public Sub DrawBitmapWithBitmapMask(ByVal tBmp As System.Drawing.Bitmap, ByVal tMask As System.Drawing.Bitmap, ByVal destX As Integer, ByVal destY As Integer, ByVal origX As Integer, ByVal origY As Integer, ByVal origW As Integer, ByVal origH As Integer, ByVal maskX As Integer, ByVal maskY As Integer)
        'prepare effect
        Dim origBmpSlot As Integer = GetGpuBitmapSlot(tBmp)
        Dim maskBmpSlot As Integer = GetGpuBitmapSlot(tMask)

        Me.effectAtlas.SetInput(0, Me.gpuBitmap(origBmpSlot), True)
        ' RawVector4 is left, top, right, bottom, so the picture is cropped to the origW by origH
        ' area at origX, origY.
        Me.effectAtlas.InputRectangle = New SharpDX.Mathematics.Interop.RawVector4(origX, origY, origX + origW, origY + origH)
        Me.effectAtlas2.SetInput(0, Me.gpuBitmap(maskBmpSlot), True)
        ' The mask is cropped to an area of the same size, starting at maskX, maskY.
        Me.effectAtlas2.InputRectangle = New SharpDX.Mathematics.Interop.RawVector4(maskX, maskY, maskX + origW, maskY + origH)

        ' Composite input 0 is the destination (the mask) and input 1 is the source (the cropped
        ' picture).
        Me.effectComposite.SetInputEffect(1, effectAtlas, True)
        Me.effectAffine.SetInputEffect(0, effectAtlas2, True)
        ' The cropped mask is moved onto the picture's coordinates; with maskX=0 and origX=100 it
        ' shifts right by 100.
        Me.effectAffine.TransformMatrix = New RawMatrix3x2(1, 0, 0, 1, origX - maskX, origY - maskY)
        Me.effectComposite.SetInputEffect(0, effectAffine, True)

        ' SourceIn keeps picture pixels only where the mask has alpha.
        Me.effectComposite.Mode = CompositeMode.SourceIn


        ' The atlas output keeps its source coordinates, so it is offset back; origX=100 and
        ' destX=10 give -90, putting picture pixel 100 at x=10.
        Dim dest = New RawVector2(destX - origX, destY - origY)
        dc.DrawImage(effectComposite, dest)


    End Sub





End Class
