''' <summary>
''' Combinable recipient flags; for example, Administrators Or User gives 5.
''' </summary>
<Flags()>
Public Enum SendAlertTo
    None = 0
    Administrators = 1
    Manager = 2
    User = 4
End Enum
