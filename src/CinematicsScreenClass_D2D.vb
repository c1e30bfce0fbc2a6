''' <summary>
''' Same sequence, but pictures go through Game.PridaniaD2D while captions are still written with
''' GDI+ onto OwnBackground. The fade is longer here, and the first picture fades in too.
''' </summary>
Public Class CinematicsScreenClass_D2D
    Inherits ScreenClass

    Dim lasttime As Date = Now
    Dim lastfadetime As Date
    Dim pagespeed As Integer
    Dim fadespeed As Integer
    Dim pagenr As Integer
    Dim lastpagenr As Integer
    Dim fadenr As Integer
    Dim fadeFrameCap As Integer
    Dim bmp As Bitmap
    Dim lastbmp As Bitmap

    ''' <summary>
    ''' Created once in the constructor and bound to the renderer together with OwnBackground. The
    ''' binding is released only in unloadAnyStuff.
    ''' </summary>
    Dim backgroundG As Graphics


    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        pagespeed = 500
        ' Opacity steps by 1/25, so going from 1 to 25 takes at least about 750 ms.
        fadeFrameCap = 25
        fadespeed = 30
        pagenr = 0
        lastpagenr = 20
        If Game.EditObj.IntroSoundOn Then SoundMod.PlayEventBackground(Game.AppPath & "sound/" & Game.ModOpeningSoundtrack, Game.EditObj)
        Me.backgroundG = Graphics.FromImage(Me.OwnBackground)
        Game.PridaniaD2D.BindToUI(Me.backgroundG, Me.OwnBackground)
        loadPageStuff(pagenr)
    End Sub

    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        ' The picture pass runs between BeginDraw and EndDraw. Captions are written with GDI+ only
        ' after EndDraw.
        Game.PridaniaD2D.BeginDraw()


        Dim destwidth, x As Integer
        Dim destheight, y As Integer
        Dim newx, newy As Integer
        If Not IsNothing(bmp) Then
            destwidth = Game.ScreenWidth
            destheight = Game.ScreenHeight
            ' At 1366x768: newx = CInt(1365.33) = 1365 and newy = CInt(767.81) = 768, giving
            ' 1366x769. Both cover the screen and neither exceeds it by more than one pixel, so x
            ' and y stay 0.
            newx = CInt(1.7777777777777777 * destheight)
            newy = CInt(0.5625 * newx)
            destwidth = newx + 1
            destheight = newy + 1
            If destwidth < Game.ScreenWidth Then
                destheight = CInt(destheight * (Game.ScreenWidth / destwidth))
                destwidth = Game.ScreenWidth
            End If
            If destheight < Game.ScreenHeight Then
                destwidth = CInt(destwidth * (Game.ScreenHeight / destheight))
                destheight = Game.ScreenHeight
            End If
            If destwidth > Game.ScreenWidth + 1 Then
                x -= CInt((destwidth - Game.ScreenWidth) / 2)
            End If
            If destheight > Game.ScreenHeight + 1 Then
                y -= CInt((destheight - Game.ScreenHeight) / 2)
            End If
            ' The source rectangle is fixed at 1920x1080. The last argument is fadenr /
            ' fadeFrameCap during a fade and 1.0 otherwise.
            If Not IsNothing(lastbmp) And fadenr >= 1 And fadenr < fadeFrameCap Then
                Game.PridaniaD2D.DrawBitmapPartRect(lastbmp, x, y, destwidth, destheight, 0, 0, 1920, 1080, 1.0F)

                Game.PridaniaD2D.DrawBitmapPartRect(bmp, x, y, destwidth, destheight, 0, 0, 1920, 1080, fadenr / fadeFrameCap)
            ElseIf IsNothing(lastbmp) And fadenr >= 1 And fadenr < fadeFrameCap Then
                Game.PridaniaD2D.DrawClear(0.0F, 0, 0)
                Game.PridaniaD2D.DrawBitmapPartRect(bmp, x, y, destwidth, destheight, 0, 0, 1920, 1080, fadenr / fadeFrameCap)
            Else
                ' Once fadenr reaches 25, lastbmp is no longer drawn.
                Game.PridaniaD2D.DrawBitmapPartRect(bmp, x, y, destwidth, destheight, 0, 0, 1920, 1080, 1.0F)
            End If
        Else
            Game.PridaniaD2D.DrawClear(0.0F, 0, 0)
        End If

        Game.PridaniaD2D.EndDraw()

        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        ' At height 768, StartY = 100, so a heading sits at y 130 and the first line at 200.
        Dim StartY As Integer = CInt((Game.ScreenHeight - 768) / 2 + 100)

        ' Same step table as the GDI+ screen: picture steps carry no caption, and each step writes
        ' all of its lines itself.
        If pagenr = 1 Then pagespeed = 1200

        If pagenr = 2 Then
            introText(g, "Once upon a time...", 1, StartY + 0)
            pagespeed = 2000
        End If


        If pagenr = 3 Then
            introText(g, "Once upon a time...", 1, StartY + 0)
            introText(g, "A Galactic Republic united tens of thousands of stars", 2, StartY + 0)
            pagespeed = 4500
        End If

        If pagenr = 4 Then pagespeed = 2500

        If pagenr = 5 Then
            introText(g, "Once upon a time...", 1, StartY + 0)
            pagespeed = 2000
        End If


        If pagenr = 6 Then
            introText(g, "Once upon a time...", 1, StartY + 0)
            introText(g, "An interstellar senate reigned over millenia of peace and tranquility", 2, StartY + 0)
            pagespeed = 4500
        End If

        If pagenr = 7 Then pagespeed = 2500

        If pagenr = 8 Then
            introText(g, "Until...", 1, StartY + 0)
            pagespeed = 2000
        End If

        If pagenr = 9 Then
            introText(g, "Until...", 1, StartY + 0)
            introText(g, "The Dissolution War destroyed the star lanes and the high economy", 2, StartY + 0)
            pagespeed = 4500
        End If

        If pagenr = 10 Then pagespeed = 2500

        If pagenr = 11 Then
            introText(g, "It was a time...", 1, StartY + 0)
            pagespeed = 2000
        End If

        If pagenr = 12 Then
            introText(g, "It was a time...", 1, StartY + 0)
            introText(g, "Where each planet found itself isolated and alone", 2, StartY + 0)
            pagespeed = 4500
        End If

        If pagenr = 13 Then pagespeed = 2500

        If pagenr = 14 Then
            introText(g, "It was a time...", 1, StartY + 0)
            pagespeed = 2000
        End If

        If pagenr = 15 Then
            introText(g, "It was a time...", 1, StartY + 0)
            introText(g, "Where chaos and anarchy ripped apart civilisation", 2, StartY + 0)
            pagespeed = 4500
        End If

        If pagenr = 16 Then pagespeed = 2500

        If pagenr = 17 Then
            introText(g, "Now...", 1, StartY + 0)
            pagespeed = 2000
        End If

        If pagenr = 18 Then
            introText(g, "Now...", 1, StartY + 0)
            introText(g, "New leaders are rising", 2, StartY + 0)
            pagespeed = 2500
        End If

        If pagenr = 19 Then
            introText(g, "Now...", 1, StartY + 0)
            introText(g, "New leaders are rising", 2, StartY + 0)
            introText(g, "Eager for conquest", 2, StartY + 100)
            pagespeed = 2500
        End If

        If pagenr = 20 Then
            introText(g, "Now...", 1, StartY + 0)
            introText(g, "New leaders are rising", 2, StartY + 0)
            introText(g, "Eager for conquest", 2, StartY + 100)
            introText(g, "Eager to re-unite humanity", 2, StartY + 200)
            pagespeed = 4500
        End If


        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If


        Return OwnBackground


    End Function


    ''' <summary>
    ''' Mode 2 adds 40 to plusy, placing its text at 100 + plusy, 70 pixels below a mode 1 heading
    ''' with the same plusy. cx is centred; each caption gets four one-pixel offset copies under the
    ''' white one.
    ''' </summary>
    Public Sub introText(ByRef g As Graphics, ByVal s As String, ByVal mode As Integer, ByVal plusy As Integer)
        Dim cx As Integer = CInt(Game.ScreenWidth / 2)
        Dim cy As Integer = CInt(Game.ScreenHeight / 2)
        If mode = 1 Then
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont1, cx + 1, 30 + plusy, Color.FromArgb(0, 0, 0, 58), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont1, cx + 0, 31 + plusy, Color.FromArgb(0, 0, 0, 58), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont1, cx - 1, 30 + plusy, Color.FromArgb(0, 0, 0, 58), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont1, cx - 0, 29 + plusy, Color.FromArgb(0, 0, 0, 58), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont1, cx, 30 + plusy, Color.FromArgb(255, 255, 255, 255), False)
        ElseIf mode = 2 Then
            plusy += 40
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont2, cx + 1, 60 + plusy, Color.FromArgb(0, 0, 0, 65), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont2, cx + 0, 61 + plusy, Color.FromArgb(0, 0, 0, 65), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont2, cx - 1, 60 + plusy, Color.FromArgb(0, 0, 0, 65), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont2, cx - 0, 59 + plusy, Color.FromArgb(0, 0, 0, 65), False)
            DrawMod.DrawTextColouredBradatroCenter(g, s, Game.introFont2, cx + 0, 60 + plusy, Color.FromArgb(255, 255, 255, 255), False)
        End If
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim sr As New ScreenReturnClass


        ' 30 ms between ticks normally, and 1 ms only while a fade is running.
        Game.FormRef.Timer1.Interval = 30
        If fadenr >= 1 And fadenr < fadeFrameCap Then Game.FormRef.Timer1.Interval = 1

        Dim n As Date = Now
        Dim span As TimeSpan = n.Subtract(lasttime)

        ' Seconds and milliseconds only, so elapsed time wraps at 60 s, far above the longest step
        ' of 4500 ms.
        If span.Milliseconds + span.Seconds * 1000 > pagespeed Then
            If pagenr >= lastpagenr Then
                sr.NewScreen = 12
                unloadAnyStuff()
            Else
                pagenr += 1
                lastfadetime = Now
                loadPageStuff(pagenr)
            End If
            lasttime = Now
            sr.flag = True
        End If

        span = n.Subtract(lastfadetime)
        ' fadenr keeps counting after the cap on steps without a new picture; only values below 25
        ' matter.
        If span.Milliseconds + span.Seconds * 1000 > fadespeed Then
            lastfadetime = Now
            fadenr += 1
            sr.flag = True
        End If

        Return sr

    End Function

    ''' <summary>
    ''' Any button ends the sequence, and unloadAnyStuff also unbinds the renderer.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        sr.NewScreen = 12
        sr.flag = True

        unloadAnyStuff()

        Return sr
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim wr As New WindowReturnClass

        Dim sr As New ScreenReturnClass

        ' 27 is Escape and 32 is Space. An exception while unloading is swallowed, and sr, already
        ' set to screen 12, is still returned.
        Try
            If nr = 27 Or nr = 32 Then
                sr.NewScreen = 12
                sr.flag = True
                unloadAnyStuff()
                Return sr
            End If
        Catch
        End Try

        Return sr
    End Function

    ''' <summary>
    ''' Each bitmap's GPU copy is removed before the bitmap is disposed. UnbindFromUI runs on every
    ''' call, even when both bitmaps are already Nothing.
    ''' </summary>
    Public Sub unloadAnyStuff()
        If Not IsNothing(bmp) Then
            Game.PridaniaD2D.RemoveGdiBitmapFromGpu(bmp)
            bmp.Dispose()
            bmp = Nothing
        End If
        If Not IsNothing(lastbmp) Then
            Game.PridaniaD2D.RemoveGdiBitmapFromGpu(lastbmp)
            lastbmp.Dispose()
            lastbmp = Nothing
        End If
        Game.PridaniaD2D.UnbindFromUI()
    End Sub

    ''' <summary>
    ''' Same picture steps and file names as the GDI+ screen: se1 to se6, with "_newgfx" before
    ''' ".jpg" when prefsNewGfxVidcom is set.
    ''' </summary>
    Public Sub loadPageStuff(ByVal nr As Integer)
        Dim a As String = ""
        If Not IsNothing(Game.EditObj) Then
            If Game.EditObj.prefsNewGfxVidcom = True Then a = "_newgfx"
        End If
        Dim jpg As String = ".jpg"
        If nr = 1 Then loadSpecificBmp(Game.AppPath & "intrographics/se1" & a & jpg)
        If nr = 4 Then loadSpecificBmp(Game.AppPath & "intrographics/se2" & a & jpg)
        If nr = 7 Then loadSpecificBmp(Game.AppPath & "intrographics/se3" & a & jpg)
        If nr = 10 Then loadSpecificBmp(Game.AppPath & "intrographics/se4" & a & jpg)
        If nr = 13 Then loadSpecificBmp(Game.AppPath & "intrographics/se5" & a & jpg)
        If nr = 16 Then loadSpecificBmp(Game.AppPath & "intrographics/se6" & a & jpg)

    End Sub

    ''' <summary>
    ''' The current picture leaves the GPU before being cloned into lastbmp. Only the new bmp is
    ''' added back with AddGdiBitmapToGpu.
    ''' </summary>
    Public Sub loadSpecificBmp(ByVal s As String)
        If Not IsNothing(lastbmp) Then
            Game.PridaniaD2D.RemoveGdiBitmapFromGpu(lastbmp)
            lastbmp.Dispose()
            lastbmp = Nothing
        End If

        If Not IsNothing(bmp) Then
            Game.PridaniaD2D.RemoveGdiBitmapFromGpu(bmp)
            lastbmp = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
        End If

        Dim fs As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Dim b3 As Bitmap = Image.FromStream(fs)
        ' Redrawing into a new premultiplied 32-bit bitmap lets the stream and b3 be closed, since
        ' an image from Image.FromStream needs its stream open while in use.
        Dim xx As New Bitmap(b3.Width, b3.Height, Imaging.PixelFormat.Format32bppPArgb)
        Dim g As Graphics = Graphics.FromImage(xx)
        g.DrawImage(b3, New Rectangle(0, 0, b3.Width, b3.Height))
        g.Dispose()
        g = Nothing
        xx.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        fs.Close()
        fs.Dispose()
        fs = Nothing
        b3.Dispose()
        b3 = Nothing

        bmp = xx
        Game.PridaniaD2D.AddGdiBitmapToGpu(bmp, -1)
        ' Restarts the fade, which also switches HandleTimer to the 1 ms interval until fadenr
        ' reaches 25.
        fadenr = 1
    End Sub


End Class
