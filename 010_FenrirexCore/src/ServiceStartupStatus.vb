Public Enum ServiceStartupStatus
    ''' <summary>
    ''' Values match the Windows service start types 0 to 4; keep them aligned.
    ''' </summary>
    Boot = 0
    System = 1
    Automatic = 2
    Manual = 3
    Disabled = 4
    ' The older desktop agent's names (022).
    BootLevel = Boot
    StartupLevel = System
End Enum
