' Integer-backed push notification actions; an unset value defaults to Unknown, numbered zero.
Namespace Push
Public Enum NotificationAction As Integer
	Unknown = 0
	[Update] = 1
	Authenticate = 2
	Ping = 3
End Enum
End Namespace
