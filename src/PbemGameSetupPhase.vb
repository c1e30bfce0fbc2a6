''' <summary>
''' Where the intro screen is in setting up or playing a PBEM game.
''' </summary>
Public Enum PbemGameSetupPhase
    None
    MakingChallenge
    ChallengeMade
    Inspecting
    PlayTurn
    Cancel
    CancelPlayTurn
End Enum
