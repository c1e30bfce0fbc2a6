' Stand-in for the game's PBEM3 server: one game in progress (an IGOUGO instance) and the file of
' every step.
Public Class InstanceClass
    Public InstanceID As Integer
    Public ChallengeID As Integer
    Public Title As String
    Public Ranked As Boolean
    ''' <summary>
    ''' 1 running, 2 finished.
    ''' </summary>
    Public Status As Integer
    Public CreatedDateTime As DateTimeOffset
    Public LastPlayDateTime As DateTimeOffset
    Public FinishDateTime As DateTimeOffset
    Public FinishedBy As Integer
    Public NextTransactionUID As String
    Public MiscDataB64 As String
    ''' <summary>
    ''' The side that holds the file and plays the next step; 0 once the game is finished.
    ''' </summary>
    Public PlayingSide As Integer
    ' Step 0 is the challenge's scenario file; each upload adds the next step.
    Public StepNum As Integer
    Public StepFile()() As Byte
    Public StepMiscDataB64() As String
    ' Indexed by side number 1 to SidesNum.
    Public SidesNum As Integer
    Public SideUserID() As Integer
    ''' <summary>
    ''' 1 playing, 2 left the game.
    ''' </summary>
    Public SideStatus() As Integer
    Public SideLastPlayDateTime() As DateTimeOffset
    Public SideViewed() As Boolean
    Public SideInitialRating() As Integer
    ' A chunked upload being put together: the step it is for and the chunks received so far.
    Public ChunkStepNum As Integer
    Public ChunkPart()() As Byte
End Class
