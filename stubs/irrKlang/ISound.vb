' Stand-in for the irrKlang sound engine. One sound started by ISoundEngine.Play2D: it records its
' file, volume, position and state (playing, paused, stopped) and produces no audio.
Namespace irrKlang

    Public Class ISound
        Private IsPaused As Boolean
        Private IsStopped As Boolean
        ''' <summary>The file it was started from.</summary>
        Friend FileName As String

        ''' <summary>0 is silent, 1 is full volume.</summary>
        Public Volume As Single = 1
        ''' <summary>Position in milliseconds.</summary>
        Public PlayPosition As UInteger

        Friend Sub New(ByVal soundFileName As String, ByVal startPaused As Boolean)
            FileName = soundFileName
            IsPaused = startPaused
        End Sub

        Public Property Paused As Boolean
            Get
                Return IsPaused
            End Get
            Set(ByVal value As Boolean)
                If Not IsStopped Then IsPaused = value
            End Set
        End Property

        ''' <summary>True once the sound has been stopped.</summary>
        Public ReadOnly Property Finished As Boolean
            Get
                Return IsStopped
            End Get
        End Property

        Public Sub [Stop]()
            IsStopped = True
            IsPaused = False
        End Sub
    End Class

End Namespace
