''' <summary>
''' Account action: none, force a password change at next logon, or disable.
''' </summary>
Public Enum AccountAction
    None
    MustChangeAtNextLogon
    DisableAccount
End Enum
