''' <summary>
''' Where the static part (AD password or PIN) stands beside the one-time code. Stored as
''' numbers; the other names of a position share its number.
''' </summary>
Public Enum PinPositions
    Any = 0
    Left = 1
    Prefix = 1
    Start = 1
    Middle = 2
    Right = 3
    Last = 3
    FourthOfFour = 3
End Enum
