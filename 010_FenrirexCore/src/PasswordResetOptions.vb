''' <summary>
''' Combinable flags for reset channels; for example, SMS Or Email gives 3.
''' </summary>
<Flags()>
Public Enum PasswordResetOptions
    None = 0
    SMS = 1
    Email = 2
    AlternateEmail = 4
End Enum
