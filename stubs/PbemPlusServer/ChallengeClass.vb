' Stand-in for the game's PBEM++ server: one challenge with its game file.
Public Class ChallengeClass
    Public ChallengeID As Integer
    Public UserID As Integer
    Public ChallengerSide As Integer
    Public FirstPlayerSide As Integer
    Public GameName As String
    Public DateIssued As Date
    Public Password As String
    Public ProductID As Integer
    Public ArmyName As String
    Public ArmyPoints As Integer
    Public ShowName As Integer
    Public MiscData As String
    Public FileData() As Byte
    ''' <summary>
    ''' 0 open, 1 accepted, 2 cancelled.
    ''' </summary>
    Public Status As Integer
End Class
