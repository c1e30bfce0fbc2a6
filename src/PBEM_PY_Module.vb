' Plain data holders for PBEM challenges, game instances, tournaments, players, ratings and user
' actions, with public fields and default values. A challenge keeps its players in a list. An
' instance keeps its players, its user actions and one tournament, and that tournament keeps one
' round. Every date field starts at DateTimeOffset.MinValue, every number at zero, every flag at
' False and every string empty. So an object built with New is fully usable before any field is
' filled in.
Imports Newtonsoft.Json
Imports System.Net.Mail

''' <summary>
''' Nothing else in this file refers to this class; all its fields start at zero or False.
''' </summary>
Public Class Pbem3PlayerPointsClass
    Public UserID As Integer = 0
    Public PointsPercentage As Integer = 0
    Public IsWinning As Boolean = False
End Class

''' <summary>
''' Objects of this type fill the Players list of Pbem3ChallengeClass.
''' </summary>
Public Class Pbem3ChallengePlayerClass
    Public SideNum As Integer = 0
    Public UserID As Integer = 0
    ''' <summary>
    ''' MinValue marks the time as not set, unless a caller assigns it explicitly.
    ''' </summary>
    Public JoinDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public NextPlayer As Boolean = False
    Public IsChallenger As Boolean = False

    Public Username As String = ""
    Public MiscDataB64 As String = ""
    Public MiscDataText As String = ""
    Public RatingScore As Integer = 0
End Class

Public Class Pbem3ChallengeClass
    Public ChallengeID As Integer = 0
    Public ParentProductID As Integer = 0
    ''' <summary>
    ''' Nothing ties PlayersNum or SidesNum to Players.Count, so callers must keep them consistent
    ''' themselves.
    ''' </summary>
    Public PlayersNum As Integer = 0
    Public SidesNum As Integer = 0
    Public Type As Integer = 0
    Public Title As String = ""
    Public PrivateGame As Boolean = False
    Public Paired As Boolean = False
    Public RequiredProductID As Integer = 0
    Public MiscDataB64 As String = ""
    Public MiscDataText As String = ""
    Public Status As Integer = 0
    Public CreatedDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public StartDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public FinishDateTime As DateTimeOffset = DateTimeOffset.MinValue

    'auxiliary fields
    Public StepMaxTime As Integer = 0
    Public Quick As Boolean = False
    Public Ranked As Boolean = False
    Public PBEMVersion As Integer = 0
    Public NextTransactionUID As String = ""

    ''' <summary>
    ''' The list is created with the object, so callers can Add to it straight away without a
    ''' Nothing check.
    ''' </summary>
    Public Players As New List(Of Pbem3ChallengePlayerClass)
End Class

Public Class Pbem3TournamentRoundClass
    Public RoundNum As Integer = 0
    Public RoundExpirationDateTime As DateTimeOffset = DateTimeOffset.MinValue
End Class
Public Class Pbem3TournamentClass
    Public TournamentID As Integer = 0
    Public Title As String = ""
    ''' <summary>
    ''' The constructor fills this field, but it is public and can later be set to Nothing.
    ''' </summary>
    Public Round As Pbem3TournamentRoundClass

    Public Sub New()
        ' Creating the round here lets callers read or set Round.RoundNum on a new tournament
        ' right away.
        Round = New Pbem3TournamentRoundClass
    End Sub
End Class

Public Class Pbem3InstancePlayerClass
    Public SideNum As Integer = 0
    Public UserID As Integer = 0
    Public Status As Integer = 0
    Public LastPlayDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public PlayingStatus As Integer = 0

    Public Username As String = ""
    Public InstanceViewed As Boolean = False
    Public MiscDataB64 As String = ""
    Public MiscDataText As String = ""
    Public RatingScore As Integer = 0

    Public InitialRatingScore As Integer = 0
    Public RawJson As String = ""
End Class

Public Class Pbem3EloRatingClass
    Public UserID As Integer = 0
    Public Username As String = ""
    Public LastChangeDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public Rating As Integer = 0
    Public GameID As Integer = 0
    Public RawJson As String = ""
End Class

Public Class Pbem3UserActionClass
    Public UserID As Integer = 0
    Public StepNum As Integer = 0
    Public Action As Integer = 0
    Public ItemDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public RawJson As String = ""
End Class
Public Class Pbem3InstanceClass
    Public ChallengeID As Integer = 0
    Public InstanceID As Integer = 0
    Public Tournament As Pbem3TournamentClass
    Public ParentProductID As Integer = 0
    Public SidesNum As Integer = 0
    Public Type As Integer = 0
    Public Title As String = ""
    Public StepNum As Integer = 0
    Public Paired As Boolean = False
    Public RequiredProductID As Integer = 0
    Public MiscDataB64 As String = ""
    Public MiscDataText As String = ""
    Public Status As Integer = 0
    Public CreatedDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public StartDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public FinishDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public LastPlayDateTime As DateTimeOffset = DateTimeOffset.MinValue
    ''' <summary>
    ''' Both this list and UsersActions start empty rather than Nothing.
    ''' </summary>
    Public Players As New List(Of Pbem3InstancePlayerClass)

    'auxiliary fields
    Public StepMaxTime As Integer = 0
    ''' <summary>
    ''' Like the other dates, this stays at MinValue until a caller sets a real timeout.
    ''' </summary>
    Public StepTimeoutDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public NextTransactionUID As String = ""
    Public PBEMVersion As Integer = 0
    Public Ranked As Boolean = False
    Public FinishedBy As Integer = 0
    Public UsersActions As New List(Of Pbem3UserActionClass)
    Public RawJson As String = ""

    Public Sub New()
        ' Creating the tournament here gives Tournament.Round a value too, so
        ' Tournament.Round.RoundNum can be read on any new instance without a null check.
        Tournament = New Pbem3TournamentClass
    End Sub
End Class
