Public Enum ComplexityCheckReturnCodes
    ''' <summary>
    ''' Succeeded is 0; every non-zero value names a distinct failure reason.
    ''' </summary>
    Succeeded = 0
    InvalidLength = 1
    BlockSequentialStraightLines = 2
    BlockSinglePlane = 3
    RestrictSequentialLinearAdjacencies = 4
    RestrictCellRepeatUsage = 5
    AccountRelatedError = 6
    DirectorySettingsError = 7
    HistoryUsed = 8
    ServerUnavailable = 9
    ChangedWithinLastDays = 10
    AccessDenied = 11
End Enum
