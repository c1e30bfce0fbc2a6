' Stand-in for the irrKlang sound engine. There is no sound device here: the engine only keeps
' track of the sounds it was asked to play and of their state (playing, paused, stopped).
Namespace irrKlang

    Public Class ISoundEngine
        Implements IDisposable

        ' Every sound started and not yet stopped.
        Private SoundCounter As Integer = -1
        Private SoundObj(0) As ISound

        ''' <summary>
        ''' Starts a sound from a file. No audio is produced, so the file is not read and looping
        ''' makes no difference: the returned sound is playing (or paused when startPaused is True)
        ''' until it is stopped.
        ''' </summary>
        Public Function Play2D(ByVal soundFileName As String, ByVal playLooped As Boolean, ByVal startPaused As Boolean) As ISound
            Dim snd As New ISound(soundFileName, startPaused)
            Dim i As Integer
            ' Stopped sounds leave the list, so it holds only the live ones.
            For i = SoundCounter To 0 Step -1
                If SoundObj(i).Finished Then RemoveSound(i)
            Next
            SoundCounter += 1
            If SoundCounter > SoundObj.GetUpperBound(0) Then ReDim Preserve SoundObj(SoundCounter)
            SoundObj(SoundCounter) = snd
            Return snd
        End Function

        ''' <summary>
        ''' True when a sound started from this file is playing: not stopped and not paused.
        ''' </summary>
        Public Function IsCurrentlyPlaying(ByVal soundName As String) As Boolean
            Dim i As Integer
            For i = 0 To SoundCounter
                If SoundObj(i).FileName = soundName And Not SoundObj(i).Finished And Not SoundObj(i).Paused Then Return True
            Next
            Return False
        End Function

        Public Sub StopAllSounds()
            Dim i As Integer
            For i = 0 To SoundCounter
                SoundObj(i).Stop()
            Next
            SoundCounter = -1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopAllSounds()
        End Sub

        Private Sub RemoveSound(ByVal nr As Integer)
            Dim i As Integer
            For i = nr To SoundCounter - 1
                SoundObj(i) = SoundObj(i + 1)
            Next
            SoundObj(SoundCounter) = Nothing
            SoundCounter -= 1
        End Sub
    End Class

End Namespace
