Imports System.IO
Imports irrKlang

''' <summary>
''' All sound goes through here: short effects (PlayAWave), the voice of an event or message
''' (PlayEventWave) and the looping background music (PlayEventBackground). Losing focus stops the
''' event wave and the music and sets NOSOUND; getting focus back clears it and restarts LastSong.
''' Missing files are skipped, and nothing plays when the engine could not start.
''' </summary>
Public Module SoundMod
    ''' <summary>
    ''' True while the form has lost focus: nothing new is played until it is cleared.
    ''' </summary>
    Public NOSOUND As Boolean = False
    ''' <summary>
    ''' The background music last asked for, kept so RestartLastBackground can play it again.
    ''' </summary>
    Public LastSong As String = ""

    Private Engine As ISoundEngine
    Private WaveSound As ISound
    Private EventWaveSound As ISound
    Private BackgroundSound As ISound

    Public Sub InitSound(ByVal tformref As Form1)
        Try
            Engine = New ISoundEngine
        Catch
            Engine = Nothing
        End Try
    End Sub

    Public Sub EndSound()
        If IsNothing(Engine) Then Exit Sub
        Engine.StopAllSounds()
        Engine.Dispose()
        Engine = Nothing
        WaveSound = Nothing
        EventWaveSound = Nothing
        BackgroundSound = Nothing
    End Sub

    ''' <summary>
    ''' Plays a sound effect once (or looped) at EditObj.Volume2 percent, starting startPosition
    ''' milliseconds into the file. Effects may overlap; StopWave stops the last one.
    ''' </summary>
    Public Sub PlayAWave(ByVal filename As String, ByVal EditObj As EditClass, Optional ByVal looped As Boolean = False, Optional ByVal startPosition As Integer = 0)
        If EditObj.SoundOn = False Then Exit Sub
        WaveSound = StartSound(filename, EditObj, looped)
        If IsNothing(WaveSound) Then Exit Sub
        If startPosition > 0 Then WaveSound.PlayPosition = CUInt(startPosition)
        WaveSound.Paused = False
    End Sub

    Public Sub StopWave()
        WaveSound = StopSound(WaveSound)
    End Sub

    ''' <summary>
    ''' Plays the voice or sound of an event or message, replacing the one still playing.
    ''' </summary>
    Public Sub PlayEventWave(ByVal filename As String, ByVal EditObj As EditClass)
        STopEventWave()
        If EditObj.SoundOn = False Then Exit Sub
        EventWaveSound = StartSound(filename, EditObj, False)
        If IsNothing(EventWaveSound) Then Exit Sub
        EventWaveSound.Paused = False
    End Sub

    Public Sub STopEventWave()
        EventWaveSound = StopSound(EventWaveSound)
    End Sub

    ''' <summary>
    ''' Loops filename as the background music, replacing the music playing now. The file is kept
    ''' in LastSong even when it cannot be played now (no focus, missing file).
    ''' </summary>
    Public Sub PlayEventBackground(ByVal filename As String, ByVal EditObj As EditClass)
        LastSong = filename
        STopEventBackground()
        BackgroundSound = StartSound(filename, EditObj, True)
        If IsNothing(BackgroundSound) Then Exit Sub
        BackgroundSound.Paused = False
    End Sub

    ''' <summary>
    ''' Stops the music. LastSong is kept, so it can be restarted.
    ''' </summary>
    Public Sub STopEventBackground()
        BackgroundSound = StopSound(BackgroundSound)
    End Sub

    ''' <summary>
    ''' Plays LastSong again, unless intro and background music are switched off.
    ''' </summary>
    Public Sub RestartLastBackground(ByVal EditObj As EditClass)
        If EditObj.IntroSoundOn = False Then Exit Sub
        If Len(LastSong) < 1 Then Exit Sub
        PlayEventBackground(LastSong, EditObj)
    End Sub

    ''' <summary>
    ''' Returns the new sound paused with its volume set, or Nothing when it cannot play.
    ''' </summary>
    Private Function StartSound(ByVal filename As String, ByVal EditObj As EditClass, ByVal looped As Boolean) As ISound
        Dim snd As ISound
        If IsNothing(Engine) Then Return Nothing
        If NOSOUND = True Then Return Nothing
        If Len(filename) < 1 Then Return Nothing
        If File.Exists(filename) = False Then Return Nothing
        snd = Engine.Play2D(filename, looped, True)
        If IsNothing(snd) Then Return Nothing
        snd.Volume = CSng(Math.Max(0, Math.Min(100, EditObj.Volume2)) / 100)
        Return snd
    End Function

    Private Function StopSound(ByVal snd As ISound) As ISound
        If Not IsNothing(snd) Then
            If snd.Finished = False Then snd.Stop()
        End If
        Return Nothing
    End Function

    '----------------------------------------------------------------------------------------------
    ' Dynamic soundtrack. The music follows two groups: EditObj.dssLastDominant, set by the
    ' scenario's events (exec 330), and EditObj.dssCustom1, the political system of the regime
    ' (RepublicaClass), -1 or 0 meaning none. Their tracks are sound/dss/dominant<group>_<n>.ogg and
    ' sound/dss/custom<group>_<n>.ogg, n counting from 1 while the files exist; with rule 990 set a
    ' track's "_alternate" version is played when there is one. A pick draws from both groups at
    ' once: a dominant track weighs 1, a custom track 1 + dssWeightMulti. The chosen track loops as
    ' the background music until a group changes or dssEnd is called.
    '----------------------------------------------------------------------------------------------
    Private dssPlayingDominant As Integer = 0
    Private dssPlayingCustom As Integer = -1
    Private dssPicked As Boolean = False

    ''' <summary>
    ''' Form1 calls this every tick: when the groups asked for differ from the ones the playing
    ''' track was picked for, a new track is picked and played.
    ''' </summary>
    Public Sub dssTimer(ByVal EditObj As EditClass)
        Dim folder As String
        Dim prefix As String
        Dim group As Integer
        Dim weight As Integer
        Dim tracks(0) As String
        Dim weights(0) As Integer
        Dim counter As Integer
        Dim total As Integer
        Dim alternate As Boolean
        Dim s As String
        Dim k As Integer
        Dim n As Integer
        Dim r As Integer

        If IsNothing(EditObj) Then Exit Sub
        If EditObj.dssLastDominant < 1 And EditObj.dssCustom1 < 1 Then
            dssPicked = False
            Exit Sub
        End If
        If NOSOUND = True Then Exit Sub
        If EditObj.IntroSoundOn = False Then Exit Sub
        If dssPicked And EditObj.dssLastDominant = dssPlayingDominant And EditObj.dssCustom1 = dssPlayingCustom Then Exit Sub
        dssPicked = True
        dssPlayingDominant = EditObj.dssLastDominant
        dssPlayingCustom = EditObj.dssCustom1

        alternate = False
        If Not IsNothing(DrawMod.TGame) Then
            If Not IsNothing(DrawMod.TGame.Data) Then alternate = (DrawMod.TGame.Data.RuleVar(990) = 1)
        End If
        folder = AppDomain.CurrentDomain.BaseDirectory & "sound/dss/"
        counter = -1
        total = 0
        For k = 0 To 1
            If k = 0 Then
                prefix = "dominant"
                group = EditObj.dssLastDominant
                weight = 1
            Else
                prefix = "custom"
                group = EditObj.dssCustom1
                weight = 1 + Math.Max(0, EditObj.dssWeightMulti)
            End If
            If group > 0 Then
                n = 1
                Do While n < 100 And File.Exists(folder & prefix & group.ToString & "_" & n.ToString & ".ogg")
                    s = folder & prefix & group.ToString & "_" & n.ToString & ".ogg"
                    If alternate And File.Exists(folder & prefix & group.ToString & "_" & n.ToString & "_alternate.ogg") Then
                        s = folder & prefix & group.ToString & "_" & n.ToString & "_alternate.ogg"
                    End If
                    counter = counter + 1
                    ReDim Preserve tracks(counter)
                    ReDim Preserve weights(counter)
                    tracks(counter) = s
                    weights(counter) = weight
                    total = total + weight
                    n = n + 1
                Loop
            End If
        Next
        ' A group without tracks ends the track picked for the groups before.
        If counter < 0 Then
            If InStr(LastSong, "sound/dss/") > 0 Then
                STopEventBackground()
                LastSong = ""
            End If
            Exit Sub
        End If

        r = DrawMod.RandyNumber.Next(total)
        For k = 0 To counter
            If r < weights(k) Then
                PlayEventBackground(tracks(k), EditObj)
                Exit Sub
            End If
            r = r - weights(k)
        Next
    End Sub

    ''' <summary>
    ''' Ends the soundtrack's current track and picks the next one at once (RepublicaClass calls it
    ''' when the political system changed).
    ''' </summary>
    Public Sub dssEnd(ByVal EditObj As EditClass)
        If dssPicked And InStr(LastSong, "sound/dss/") > 0 Then STopEventBackground()
        dssPicked = False
        dssTimer(EditObj)
    End Sub
End Module
