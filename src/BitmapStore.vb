Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The sprite store. Every picture the game loads from graphics/ gets a slot number (its id), kept
''' by the data model and GameClass. File names are relative to GraphicsPath; a copy of the same
''' file under graphicsAlt/ is used instead when present (FileNameOverride). A file that is not
''' there gets a blank, transparent 1 by 1 picture, never an error. A "big" sprite is stored at the
''' three map zoom levels: the file is the zoom 1 picture, zoom 0 is half its size and zoom -1 a
''' quarter. System sprites (the game's own) survive the scenario reloads (FlagForDelete).
''' </summary>
Public Module BitmapStore
    ''' <summary>
    ''' Index of the last slot, -1 when there is none.
    ''' </summary>
    Public Counter As Integer = -1
    Public tmpFileName(0) As String
    Public tmpIsSystem(0) As Boolean
    Public tmpIsBig(0) As Boolean
    ''' <summary>
    ''' Pixel caches CustomBitmapClass builds for hex textures, per slot.
    ''' </summary>
    Public simpleByteCacheObj(0) As SimpleByteCache
    Public simpleByteCacheSet(0) As Boolean
    ''' <summary>
    ''' Folder the file names are relative to.
    ''' </summary>
    Public GraphicsPath As String = AppDomain.CurrentDomain.BaseDirectory & "graphics/"

    Private BitmapObj(0) As Bitmap
    Private BitmapBig(0) As Bitmap
    Private BitmapSmall(0) As Bitmap
    Private Recolored(0) As Boolean
    Private DeleteFlag(0) As Boolean
    Private Placeholder As Bitmap

    ''' <summary>
    ''' A new transparent 1 by 1 picture.
    ''' </summary>
    Private Function BlankBitmap() As Bitmap
        Dim b As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
        b.SetResolution(DPIx, DPIy)
        Return b
    End Function

    ''' <summary>
    ''' Loads a picture file into a new premultiplied 32-bit bitmap (the file is closed again).
    ''' Nothing when the file is missing or unreadable.
    ''' </summary>
    Private Function LoadImageFile(ByVal path As String) As Bitmap
        Dim fs As FileStream
        Dim img As Image
        Dim bmp As Bitmap
        Dim g As Graphics
        If Not File.Exists(path) Then Return Nothing
        Try
            fs = New FileStream(path, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs)
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(bmp)
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
            g.Dispose()
            img.Dispose()
            fs.Close()
            fs.Dispose()
            Return bmp
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' bmp resized by tFactor with high quality resampling (at least 1 by 1).
    ''' </summary>
    Private Function Shrink(ByVal bmp As Bitmap, ByVal tFactor As Double) As Bitmap
        Dim w As Integer = Math.Max(1, CInt(Math.Floor(bmp.Width * tFactor)))
        Dim h As Integer = Math.Max(1, CInt(Math.Floor(bmp.Height * tFactor)))
        Dim b As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        b.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(b)
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.DrawImage(bmp, New Rectangle(0, 0, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.Dispose()
        Return b
    End Function

    ''' <summary>
    ''' The full path a relative file name loads from.
    ''' </summary>
    Private Function FullPath(ByVal fileName As String) As String
        Return FileNameOverride((GraphicsPath & fileName).Replace("\", "/"))
    End Function

    ''' <summary>
    ''' A path with graphics/ replaced by graphicsAlt/ when that file exists, else the path itself.
    ''' </summary>
    Public Function FileNameOverride(ByVal s As String) As String
        Dim alt As String
        If IsNothing(s) Then Return s
        alt = s.Replace("graphics/", "graphicsAlt/").Replace("graphics\", "graphicsAlt\")
        If alt <> s Then
            If File.Exists(alt) Then Return alt
        End If
        Return s
    End Function

    Private Sub FreeSlotBitmaps(ByVal nr As Integer)
        If Not IsNothing(BitmapBig(nr)) Then
            If Not BitmapBig(nr) Is BitmapObj(nr) Then BitmapBig(nr).Dispose()
            BitmapBig(nr) = Nothing
        End If
        If Not IsNothing(BitmapSmall(nr)) Then
            BitmapSmall(nr).Dispose()
            BitmapSmall(nr) = Nothing
        End If
        If Not IsNothing(BitmapObj(nr)) Then
            BitmapObj(nr).Dispose()
            BitmapObj(nr) = Nothing
        End If
        simpleByteCacheObj(nr) = Nothing
        simpleByteCacheSet(nr) = False
    End Sub

    ''' <summary>
    ''' Puts a loaded picture (or a blank one) into slot nr at its zoom levels.
    ''' </summary>
    Private Sub FillSlot(ByVal nr As Integer, ByVal bmp As Bitmap, ByVal tIsBig As Boolean)
        FreeSlotBitmaps(nr)
        If IsNothing(bmp) Then bmp = BlankBitmap()
        If tIsBig And (bmp.Width > 1 Or bmp.Height > 1) Then
            BitmapBig(nr) = bmp
            BitmapObj(nr) = Shrink(bmp, 0.5)
            BitmapSmall(nr) = Shrink(bmp, 0.25)
        Else
            BitmapObj(nr) = bmp
        End If
    End Sub

    ''' <summary>
    ''' Loads a file (relative to GraphicsPath) into a free slot and returns its id. tIsSystem marks
    ''' the game's own sprites, tIsBig a sprite kept at the three zoom levels. tReserved is accepted
    ''' for the callers' argument lists.
    ''' </summary>
    Public Function AddFile(ByVal fileName As String, Optional ByVal tIsSystem As Boolean = False, Optional ByVal tIsBig As Boolean = False, Optional ByVal tReserved As Boolean = False) As Integer
        Dim nr As Integer
        Dim i As Integer
        If IsNothing(fileName) Then fileName = ""
        nr = -1
        For i = 0 To Counter
            If tmpFileName(i) = "" And IsNothing(BitmapObj(i)) Then
                nr = i
                Exit For
            End If
        Next i
        If nr = -1 Then
            Counter = Counter + 1
            nr = Counter
            ReDim Preserve tmpFileName(Counter)
            ReDim Preserve tmpIsSystem(Counter)
            ReDim Preserve tmpIsBig(Counter)
            ReDim Preserve simpleByteCacheObj(Counter)
            ReDim Preserve simpleByteCacheSet(Counter)
            ReDim Preserve BitmapObj(Counter)
            ReDim Preserve BitmapBig(Counter)
            ReDim Preserve BitmapSmall(Counter)
            ReDim Preserve Recolored(Counter)
            ReDim Preserve DeleteFlag(Counter)
        End If
        Return ReloadFile(nr, fileName, tIsSystem, tIsBig)
    End Function

    ''' <summary>
    ''' Loads a file into slot nr and returns nr; a slot that does not exist (such as -1) gives a
    ''' new one through AddFile. With tKeepIfMissing a missing file leaves the slot as it was.
    ''' tReserved is accepted for the callers' argument lists.
    ''' </summary>
    Public Function ReloadFile(ByVal nr As Integer, ByVal fileName As String, Optional ByVal tIsSystem As Boolean = False, Optional ByVal tIsBig As Boolean = False, Optional ByVal tKeepIfMissing As Boolean = False, Optional ByVal tReserved As Boolean = False) As Integer
        If IsNothing(fileName) Then fileName = ""
        If nr < 0 Or nr > Counter Then
            Return AddFile(fileName, tIsSystem, tIsBig)
        End If
        If tKeepIfMissing And Not File.Exists(FullPath(fileName)) Then Return nr
        FillSlot(nr, LoadImageFile(FullPath(fileName)), tIsBig)
        tmpFileName(nr) = fileName
        tmpIsSystem(nr) = tIsSystem
        tmpIsBig(nr) = tIsBig
        Recolored(nr) = False
        DeleteFlag(nr) = False
        Return nr
    End Function

    ''' <summary>
    ''' Frees slot nr; the slot may be given out again by AddFile.
    ''' </summary>
    Public Sub RemoveBitmapNr(ByVal nr As Integer)
        If nr < 0 Or nr > Counter Then Exit Sub
        FreeSlotBitmaps(nr)
        tmpFileName(nr) = ""
        tmpIsSystem(nr) = False
        tmpIsBig(nr) = False
        Recolored(nr) = False
        DeleteFlag(nr) = False
    End Sub

    ''' <summary>
    ''' The picture in slot nr at a map zoom level (1 big, 0 normal, -1 small; sprites that are not
    ''' big have one size). An empty or unknown slot gives a blank 1 by 1 picture.
    ''' </summary>
    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Bitmap
        If nr < 0 Or nr > Counter Then
            If IsNothing(Placeholder) Then Placeholder = BlankBitmap()
            Return Placeholder
        End If
        If IsNothing(BitmapObj(nr)) Then
            If IsNothing(Placeholder) Then Placeholder = BlankBitmap()
            Return Placeholder
        End If
        If zoom = 1 And Not IsNothing(BitmapBig(nr)) Then Return BitmapBig(nr)
        If zoom = -1 And Not IsNothing(BitmapSmall(nr)) Then Return BitmapSmall(nr)
        Return BitmapObj(nr)
    End Function

    Public Function GetWidth(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Width
    End Function

    Public Function GetHeight(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Height
    End Function

    ''' <summary>
    ''' Loads a picture file outside the store (the caller owns it). A missing file gives a blank
    ''' 1 by 1 picture.
    ''' </summary>
    Public Function LoadBitmap(ByVal path As String) As Bitmap
        Dim bmp As Bitmap
        bmp = LoadImageFile(FileNameOverride(path))
        If IsNothing(bmp) Then bmp = BlankBitmap()
        Return bmp
    End Function

    ''' <summary>
    ''' Memory the stored pictures take, in thousands of bytes (32 bits a pixel).
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim total As Double
        Dim i As Integer
        For i = 0 To Counter
            If Not IsNothing(BitmapObj(i)) Then total = total + CDbl(BitmapObj(i).Width) * BitmapObj(i).Height * 4
            If Not IsNothing(BitmapBig(i)) Then total = total + CDbl(BitmapBig(i).Width) * BitmapBig(i).Height * 4
            If Not IsNothing(BitmapSmall(i)) Then total = total + CDbl(BitmapSmall(i).Width) * BitmapSmall(i).Height * 4
        Next i
        Return CInt(total / 1000)
    End Function

    ''' <summary>
    ''' Marks every scenario (not system) picture; the ones not loaded again before
    ''' DeleteFlaggedBitmaps are freed then.
    ''' </summary>
    Public Sub FlagForDelete()
        Dim i As Integer
        For i = 0 To Counter
            If Not tmpIsSystem(i) And Not IsNothing(BitmapObj(i)) Then DeleteFlag(i) = True
        Next i
    End Sub

    Public Sub DeleteFlaggedBitmaps()
        Dim i As Integer
        For i = 0 To Counter
            If DeleteFlag(i) Then RemoveBitmapNr(i)
        Next i
    End Sub

    ''' <summary>
    ''' True when slot i holds a picture whose file name contains tName (case and slash style
    ''' ignored).
    ''' </summary>
    Private Function NameMatches(ByVal i As Integer, ByVal tName As String) As Boolean
        Dim n As String
        If IsNothing(tName) Then Return False
        n = LCase(Trim(tName)).Replace("\", "/")
        If n.Length = 0 Then Return False
        If IsNothing(BitmapObj(i)) Or IsNothing(tmpFileName(i)) Then Return False
        Return InStr(LCase(tmpFileName(i)).Replace("\", "/"), n) > 0
    End Function

    ''' <summary>
    ''' Recolours every stored picture whose file name contains tName (all zoom levels) as a
    ''' gradient from (r, g, b) for black to (r2, g2, b2) for white. True when one was found.
    ''' </summary>
    Public Function ModifyColorOfNameInstr(ByVal tName As String, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal r2 As Integer, ByVal g2 As Integer, ByVal b2 As Integer) As Boolean
        Dim i As Integer
        Dim found As Boolean
        For i = 0 To Counter
            If NameMatches(i, tName) Then
                ModifyColorOfBitmapHighSpeed(BitmapObj(i), r, gg, b, r2, g2, b2)
                If Not IsNothing(BitmapBig(i)) Then ModifyColorOfBitmapHighSpeed(BitmapBig(i), r, gg, b, r2, g2, b2)
                If Not IsNothing(BitmapSmall(i)) Then ModifyColorOfBitmapHighSpeed(BitmapSmall(i), r, gg, b, r2, g2, b2)
                Recolored(i) = True
                found = True
            End If
        Next i
        Return found
    End Function

    ''' <summary>
    ''' Turns every stored picture whose file name contains tName towards grey by tStrength / 255.
    ''' True when one was found.
    ''' </summary>
    Public Function ModifyColorOfNameInstrToGray(ByVal tName As String, ByVal tStrength As Integer) As Boolean
        Dim i As Integer
        Dim found As Boolean
        For i = 0 To Counter
            If NameMatches(i, tName) Then
                ModifyColorOfBitmapToGrayHighSpeed(BitmapObj(i), tStrength)
                If Not IsNothing(BitmapBig(i)) Then ModifyColorOfBitmapToGrayHighSpeed(BitmapBig(i), tStrength)
                If Not IsNothing(BitmapSmall(i)) Then ModifyColorOfBitmapToGrayHighSpeed(BitmapSmall(i), tStrength)
                Recolored(i) = True
                found = True
            End If
        Next i
        Return found
    End Function

    ''' <summary>
    ''' Loads every stored picture whose file name contains tName again, from tFile when that is
    ''' given (the slot keeps its own name, so ReloadAllRecoloredBitmaps can restore it), else from
    ''' its own file, so the recolour rows after it start from a fresh picture.
    ''' </summary>
    Public Sub ReloadBeforeRecolor(ByVal tName As String, ByVal tFile As String)
        Dim i As Integer
        Dim source As String
        For i = 0 To Counter
            If NameMatches(i, tName) Then
                source = tmpFileName(i)
                If Not IsNothing(tFile) Then
                    If Trim(tFile).Length > 0 Then source = Trim(tFile)
                End If
                FillSlot(i, LoadImageFile(FullPath(source)), tmpIsBig(i))
                Recolored(i) = (source <> tmpFileName(i))
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Loads every recoloured picture again from its own file.
    ''' </summary>
    Public Sub ReloadAllRecoloredBitmaps()
        Dim i As Integer
        For i = 0 To Counter
            If Recolored(i) And Not IsNothing(BitmapObj(i)) Then
                FillSlot(i, LoadImageFile(FullPath(tmpFileName(i))), tmpIsBig(i))
                Recolored(i) = False
            End If
        Next i
    End Sub
End Module
