''' <summary>
''' Enumerates token kinds by device platform, with zero meaning none specified.
''' </summary>
Public Enum TokenTypes
Unspecified = 0
[WindowsDesktop] = 1
[WindowsStore] = 2
[WindowsPhone] = 3
[Android] = 4
[AppleiOS] = 5
[AppleMacOS] = 6
[BlackBerry] = 7
[YubiKey] = 8
End Enum
