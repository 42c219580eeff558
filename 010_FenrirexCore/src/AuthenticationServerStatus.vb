''' <summary>
''' Values are explicit, so Offline 0 is the default of an unset field.
''' </summary>
Public Enum AuthenticationServerStatus
    Offline = 0
    Online = 1
    External = 2
    ' The desktop agent's names (002): the same status under its name, or a status of its own.
    None = Offline
    OnlineServer = Online
    ExternalAccessServer = External
    ExternalAAA = External
    WebServiceProxy = External
    Unknown = 3
    Degraded = 4
    OnlineFallback = 5
    ServiceConnected = 6
    ' The older desktop agent's names (022, 023): the same status under its name, or a status of its own.
    OfflineAuthentication = Offline
    LocalActiveDirectoryRuntime = Online
    RemoteWebApiRuntime = External
    Disabled = 7
End Enum
