''' <summary>
''' White is 0, so an unset theme value reads as White.
''' </summary>
Public Enum MatrixThemes
    White = 0
    Transparent = 1
    Black = 2
    [Default] = White
    ' The older desktop agent's (022) theme of its own.
    Greyscale = 3
End Enum
