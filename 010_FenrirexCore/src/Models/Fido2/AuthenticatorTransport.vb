' Authenticator transports numbered from zero in order: Internal, Usb, Nfc, Ble.
Namespace Models.Fido2
Public Enum AuthenticatorTransport
    Internal
    Usb
    Nfc
    Ble
End Enum
End Namespace
