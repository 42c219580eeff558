''' <summary>
''' Expiry rule for temporary access codes: by logins or time, logins only, or time only.
''' </summary>
Public Enum TemporaryAccessCodeExpiryMethods
    nLoginsOrTimePeriod
    nLogins
    TimePeriod
End Enum
