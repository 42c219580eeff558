''' <summary>
''' The codes beyond RADIUS's that the service hands its COM bridge (021), which reads them with
''' its RadiusReturnCodes: the same numbers as Core's.
''' </summary>
Public Enum ExtendedRadiusReturnCodes
    DatabaseRelatedError = 95
    AccountRelatedErrors = 111
End Enum
