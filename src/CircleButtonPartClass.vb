' Draws a round button into the inherited OwnBitmap: a filled circle, an optional "Hvy" label and
' a centred icon fetched from BitmapStore. The constructor stores the geometry and colours. When a
' background bitmap is given, it copies the matching region of that bitmap into a private bitmap.
' Paint draws the normal state and PaintOverlay the highlighted state, and each first restores
' that background copy. SubDispose releases the copy.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D

Public Class CircleButtonPartClass
    Inherits SubPartClass

    Private OwnBitmapNr As Integer

    Private useRect As Rectangle
    Private bmpRect As Rectangle
    Private useCol As Color
    Private useColHigh As Color
    ''' <summary>
    ''' Stays Nothing when no background is passed; both paint methods then draw on whatever
    ''' OwnBitmap already holds.
    ''' </summary>
    Private backbitmap As Bitmap
    Private drawArtCodeSfType As Integer
    Private drawArtCodePpl As Integer
    Private drawUnitNr As Integer
    Private optNumber As Integer
    Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then backbitmap.Dispose() : backbitmap = Nothing
    End Sub
    Sub New(tbmpnr As Integer, tbmpRect As Rectangle, trect As Rectangle, tUseCol As Color, tUseColHigh As Color, Optional tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional bbx As Integer = -1, Optional bby As Integer = -1, Optional tArtCodeSfType As Integer = -1, Optional tArtCodePeople As Integer = -1, Optional tUnitNr As Integer = -1, Optional tOptNumber As Integer = -1)
        MyBase.New(trect.Width, trect.Height)
        OwnBitmapNr = tbmpnr
        Descript = tDescript
        useRect = trect
        useCol = tUseCol
        drawArtCodePpl = tArtCodePeople
        drawArtCodeSfType = tArtCodeSfType
        drawUnitNr = tUnitNr
        bmpRect = tbmpRect
        useColHigh = tUseColHigh
        optNumber = tOptNumber
        If Not IsNothing(tBackbitmap) Then
            ' The copy matches OwnBitmap's size, and bbx and bby give the top-left corner of the
            ' source region inside tBackbitmap.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)

            Dim gx As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy writes the source pixels, alpha included, straight into the copy instead
            ' of blending them.
            gx.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            gx.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            gx.CompositingMode = Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(gx) Then
                gx.Dispose() : gx = Nothing
            End If
        End If
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim myg As Graphics
        Dim oldSmoothingMode As Integer
        Dim tx, ty As Integer
        myg = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            myg.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            ' Copying the background with SourceCopy replaces the previous frame's circle and
            ' icon, so repeated paints do not pile up. SourceOver is then restored so the circle
            ' blends its antialiased edges.
            DrawSimple(myg, backbitmap, 0, 0)
            myg.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        ' Only the circle and the label are antialiased; the saved mode is put back before the
        ' icon is drawn.
        oldSmoothingMode = myg.SmoothingMode
        myg.SmoothingMode = SmoothingMode.AntiAlias
        DrawFilledCircle(myg, 0, 0, useRect.Width, useRect.Height, useCol.R, useCol.G, useCol.B, useCol.A)
        ' The whole test reduces to optNumber from 2 to 9 inclusive. For example, 1 or -1 draws no
        ' label.
        If optNumber > 0 AndAlso optNumber <> 1 AndAlso optNumber >= 2 And optNumber <= 9 Then
            ' The text is black on a light-gray fill and light gray on any other fill, so it
            ' contrasts with useCol.
            If Color.LightGray = useCol Then
                DrawTextColouredB(myg, "Hvy", TGame.BradatroFont5, 8, 29, Color.Black, useCol)
            Else
                DrawTextColouredB(myg, "Hvy", TGame.BradatroFont5, 8, 29, Color.LightGray, useCol)
            End If
        End If
        myg.SmoothingMode = oldSmoothingMode

        ' This centres the icon. For a 41-wide button and a 20-wide icon, 21 / 2 gives 10.5, which
        ' converts to 10 on assignment to an Integer.
        tx = (useRect.Width - bmpRect.Width) / 2
        ty = (useRect.Height - bmpRect.Height) / 2

        If drawArtCodePpl > -1 Then
            ' The art-code path centres a fixed 35×17 area. For example, a 40-wide button gives
            ' CInt(2.5), which is 2.
            tx = CInt((useRect.Width - 35) / 2)
            ty = CInt((useRect.Height - 17) / 2)
            DrawWithArtCode(myg, BitmapStore.GetBitmap(OwnBitmapNr, 0), 34, 17, drawArtCodeSfType, drawArtCodePpl, tx, ty, -1, -1, drawUnitNr)
        Else
            DrawSimplePart2(myg, BitmapStore.GetBitmap(OwnBitmapNr, 0), bmpRect, New Rectangle(tx, ty, bmpRect.Width, bmpRect.Height))
        End If

        If Not IsNothing(myg) Then myg.Dispose() : myg = Nothing

        Return OwnBitmap
    End Function
    Public Overrides Function PaintOverlay() As Bitmap
        Dim myg As Graphics

        Dim oldSmoothingMode As Integer
        Dim tx, ty As Integer
        myg = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            myg.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(myg, backbitmap, 0, 0)
            myg.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        oldSmoothingMode = myg.SmoothingMode
        myg.SmoothingMode = SmoothingMode.AntiAlias
        ' This circle is drawn over the restored background, not over the base circle. It leaves
        ' margins of 2 left, 3 top, 5 right and 4 bottom.
        DrawFilledCircle(myg, 2, 3, useRect.Width - 7, useRect.Height - 7, useColHigh.R, useColHigh.G, useColHigh.B, useColHigh.A)
        If optNumber > 0 AndAlso optNumber <> 1 AndAlso optNumber >= 2 And optNumber <= 9 Then
            ' The label's background colour stays useCol even though the fill here is useColHigh.
            If Color.LightGray = useCol Then
                DrawTextColouredB(myg, "Hvy", TGame.BradatroFont5, 8, 29, Color.Black, useCol)
            Else
                DrawTextColouredB(myg, "Hvy", TGame.BradatroFont5, 8, 29, Color.LightGray, useCol)
            End If
        End If
        myg.SmoothingMode = oldSmoothingMode

        tx = (useRect.Width - bmpRect.Width) / 2
        ty = (useRect.Height - bmpRect.Height) / 2
        If drawArtCodePpl > -1 Then
            tx = CInt((useRect.Width - 35) / 2)
            ty = CInt((useRect.Height - 17) / 2)

            DrawWithArtCode(myg, BitmapStore.GetBitmap(OwnBitmapNr, 0), 34, 17, drawArtCodeSfType, drawArtCodePpl, tx, ty, -1, -1, drawUnitNr)
        Else
            DrawSimplePart2(myg, BitmapStore.GetBitmap(OwnBitmapNr, 0), bmpRect, New Rectangle(tx, ty, bmpRect.Width, bmpRect.Height))
        End If
        If Not IsNothing(myg) Then myg.Dispose() : myg = Nothing

        Return OwnBitmap
    End Function
End Class
