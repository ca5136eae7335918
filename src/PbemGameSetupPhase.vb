''' <summary>
''' Four play-by-email setup phases, with None as value 0 and the enum default.
''' </summary>
Public Enum PbemGameSetupPhase
    None
    MakingChallenge
    Inspecting
    PlayTurn
End Enum
