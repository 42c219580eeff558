''' <summary>
''' Values are explicit, so Offline 0 is the default of an unset field.
''' </summary>
Public Enum AuthenticationServerStatus
    Offline = 0
    Online = 1
    External = 2
End Enum
