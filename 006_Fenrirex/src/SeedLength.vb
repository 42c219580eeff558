''' <summary>
''' Two seed sizes numbered implicitly: Bits128 is zero and the default, Bits256 is one.
''' </summary>
Public Enum SeedLength
    Bits128
    Bits256
End Enum
