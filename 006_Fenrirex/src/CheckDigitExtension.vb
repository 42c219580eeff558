Imports System.Runtime.CompilerServices

''' <summary>The Luhn check digit, as the last digit of an identifier made of digits.</summary>
Public Module CheckDigitExtension

    <Extension>
    Public Function AppendCheckDigit(digits As String) As String
        Dim sum = 0
        For i = 0 To digits.Length - 1
            ' Doubled are every second digit counted from the right of the new, longer number.
            Dim digit = CInt(Char.GetNumericValue(digits(digits.Length - 1 - i)))
            If i Mod 2 = 0 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return digits & ((10 - sum Mod 10) Mod 10).ToString()
    End Function

End Module
