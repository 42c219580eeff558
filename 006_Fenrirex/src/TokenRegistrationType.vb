Public Enum TokenRegistrationType
    ''' <summary>
    ''' Manual is 0 and the default; inserting members shifts later numbers.
    ''' </summary>
    Manual
    Offline
    [Online]
End Enum
