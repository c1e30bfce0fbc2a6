''' <summary>
''' Result returned by the handlers below. A new instance has NewScreen 0 and flag False, which is
''' what HandleKeyPress returns for keys it ignores.
''' </summary>
Public Class ScreenReturnClass
    Public NewScreen As Integer
    Public flag As Boolean
    Public OpenPopUp As Boolean
    Public ClosePopUp As Boolean
End Class
''' <summary>
''' Plays steps 0 to 20, each lasting pagespeed milliseconds. Pictures change at steps 1, 4, 7, 10,
''' 13 and 16. When step 20 runs out, or on a click, Escape or Space, it returns NewScreen 12.
''' </summary>
Public Class CinematicsScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Set at construction, so step 0 (no picture, black screen) lasts 500 ms from then.
    ''' </summary>
    Dim lasttime As Date = Now
    Dim lastfadetime As Date
    ''' <summary>
    ''' Milliseconds the current step lasts. Paint sets it per step, so HandleTimer compares against
    ''' whatever the latest Paint left.
    ''' </summary>
    Dim pagespeed As Integer
    Dim fadespeed As Integer
    Dim pagenr As Integer
    Dim lastpagenr As Integer
    Dim fadenr As Integer
    ''' <summary>
    ''' Cross-fade opacity is fadenr / fadeFrameCap. With 14 the new picture goes from 1/14 to 13/14
    ''' and is then drawn solid.
    ''' </summary>
    Dim fadeFrameCap As Integer
    Dim bmp As Bitmap
    Dim lastbmp As Bitmap

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        pagespeed = 500
        fadeFrameCap = 14
        fadespeed = 30
        pagenr = 0
        lastpagenr = 20
        If Game.EditObj.IntroSoundOn Then SoundMod.PlayEventBackground(Game.AppPath & "sound/" & Game.ModOpeningSoundtrack, Game.EditObj)
        loadPageStuff(pagenr)
    End Sub

    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBackground)

        Dim destwidth, x As Integer
        Dim destheight, y As Integer
        Dim newx, newy As Integer
        If Not IsNothing(bmp) Then
            destwidth = Game.ScreenWidth
            destheight = Game.ScreenHeight
            ' Fit to 16:9. At 1280x1024: newx 1820 and newy 1024 give 1821x1025, which covers the
            ' screen. Then x = -(1821-1280)/2 = -270 crops both sides evenly.
            newx = 1.7777777777777777 * destheight
            newy = 0.5625 * newx
            destwidth = newx + 1
            destheight = newy + 1
            ' Scales up until both sides cover the screen, so no bars are left.
            If destwidth < Game.ScreenWidth Then
                destheight = destheight * (Game.ScreenWidth / destwidth)
                destwidth = Game.ScreenWidth
            End If
            If destheight < Game.ScreenHeight Then
                destwidth = destwidth * (Game.ScreenHeight / destheight)
                destheight = Game.ScreenHeight
            End If
            ' The one-pixel slack absorbs the +1 padding, so an exact 16:9 screen such as
            ' 1920x1080 keeps x and y at 0.
            If destwidth > Game.ScreenWidth + 1 Then
                x -= (destwidth - Game.ScreenWidth) / 2
            End If
            If destheight > Game.ScreenHeight + 1 Then
                y -= (destheight - Game.ScreenHeight) / 2
            End If
            ' The source rectangle is fixed at 1920x1080, so the picture files are expected at
            ' that size. The first picture has no lastbmp and appears without a fade.
            If Not IsNothing(lastbmp) And fadenr >= 1 And fadenr < fadeFrameCap Then
                'cross-fade from the previous picture
                DrawMod.DrawSimplePart2(g, lastbmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(x, y, destwidth, destheight))
                DrawMod.DrawSimplePartAlpha(g, bmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(x, y, destwidth, destheight), fadenr / fadeFrameCap)
            Else
                'just one frame: simply draw
                DrawMod.DrawSimplePart2(g, bmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(x, y, destwidth, destheight))
            End If
        Else
            g.Clear(Color.Black)
        End If

        ' Captions sit in a 768-high band centred on the screen. At height 1080, StartY = 156 +
        ' 100 = 256.
        Dim StartY As Integer = (Game.ScreenHeight - 768) / 2 + 100

        ' Picture steps carry no caption. The picture is repainted over the whole screen, so each
        ' later step redraws all of its lines.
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
    ''' Centres s horizontally. Four copies offset one pixel left, right, up and down go first, then
    ''' the white copy on top. Mode 1 sits at 30 + plusy and mode 2 at 100 + plusy; any other mode
    ''' draws nothing.
    ''' </summary>
    Public Sub introText(ByRef g As Graphics, ByVal s As String, ByVal mode As Integer, ByVal plusy As Integer)
        Dim cx As Integer = Game.ScreenWidth / 2
        Dim cy As Integer = Game.ScreenHeight / 2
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


        ' Set on every tick, so the form timer runs at 1 ms for the whole sequence.
        Game.FormRef.Timer1.Interval = 1

        Dim n As Date = Now
        Dim span As TimeSpan = n.Subtract(lasttime)

        ' Only the seconds and milliseconds parts are summed, so the measure spans 0 to 59999 and
        ' ignores whole minutes.
        If span.Milliseconds + span.Seconds * 1000 > pagespeed Then
            If pagenr >= lastpagenr Then
                sr.NewScreen = 12
                unloadAnyStuff()
            Else
                pagenr += 1
                ' Restarting the fade clock here gives the first frame of a new picture a full
                ' fadespeed interval.
                lastfadetime = Now
                loadPageStuff(pagenr)
            End If
            lasttime = Now
            sr.flag = True
        End If

        span = n.Subtract(lastfadetime)
        ' At most one fade frame per tick, each after more than 30 ms, so going from 1 to 14 takes
        ' at least about 400 ms. On steps without a new picture fadenr keeps rising past the cap
        ' with no effect.
        If span.Milliseconds + span.Seconds * 1000 > fadespeed Then
            lastfadetime = Now
            fadenr += 1
            sr.flag = True
        End If

        Return sr

    End Function

    ''' <summary>
    ''' Any button, anywhere, ends the whole sequence.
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

        ' 27 is Escape and 32 is Space. If unloading throws, the Catch swallows it and the final
        ' Return still hands back sr with screen 12 set.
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
    ''' Can run more than once: each bitmap is checked and then set to Nothing.
    ''' </summary>
    Public Sub unloadAnyStuff()
        If Not IsNothing(bmp) Then
            bmp.Dispose()
            bmp = Nothing
        End If
        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only steps 1, 4, 7, 10, 13 and 16 load anything; other steps leave bmp, lastbmp and fadenr
    ''' alone. With prefsNewGfxVidcom set, step 4 loads AppPath &amp;
    ''' "intrographics/se2_newgfx.jpg".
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
    ''' The outgoing picture becomes lastbmp for the cross-fade, and the older lastbmp is dropped
    ''' first. If the file is missing, the FileStream constructor throws after bmp is already
    ''' Nothing.
    ''' </summary>
    Public Sub loadSpecificBmp(ByVal s As String)
        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If

        If Not IsNothing(bmp) Then
            lastbmp = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
        End If

        Dim fs As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Dim b3 As Bitmap = Image.FromStream(fs)
        ' Copying into a new premultiplied 32-bit bitmap lets the stream close, since an image
        ' from Image.FromStream needs its stream open while in use.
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
        ' Starts the cross-fade for the new picture.
        fadenr = 1
    End Sub


End Class
