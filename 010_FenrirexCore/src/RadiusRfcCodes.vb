''' <summary>
''' Packet codes numbered as in the RFC; 6 through 10 have no member.
''' </summary>
Public Enum RadiusRfcCodes
    ' From RFC2865, Section 3
    AccessRequest = 1
    AccessAccept = 2
    AccessReject = 3
    AccountingRequest = 4
    AccountingResponse = 5
    AccessChallenge = 11
    StatusServer = 12
    StatusClient = 13
    Reserved = 255
End Enum
