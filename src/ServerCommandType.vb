''' <summary>
''' Commands of the PBEM++ client (ServerClass).
''' </summary>
Public Enum ServerCommandType
    None
    Login
    Logout
    Register
    Refresh
    Initialize
    Challenge
    AcceptChallenge
    CancelChallenge
    PlayTurn
    UploadInstance
    Claim
    CheckPlayer
End Enum
