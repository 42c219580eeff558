'This class is used to encode and decode BASE32 string value. 
'From https://github.com/google/google-authenticator-libpam/blob/master/src/base32.c
Public Class Base32
	Private Const Base32AlphabetOriginal As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
	Private Const Base32AlphabetFriendly As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
	Private Const Base32Pad As String = "="

	' Encode Byte array into BASE32 encoded String.
	Public Shared Function ToBase32String(Data As Byte(), Optional IncludePadding As Boolean = True, Optional friendlyAlphabet As Boolean = False) As String

		Dim OutputString As String = ""
		' Each entry holds one 5-byte group as 40 bits, which fits in a Long.
		Dim bitBuffer As New List(Of Long)
		Dim base32Alphabet As String = If(friendlyAlphabet, Base32AlphabetFriendly, Base32AlphabetOriginal)
		Dim count As Integer = 0

		While count < Data.Length

			'Combine the next 5 bytes into 40 bits
			Dim buffer As Long = 0
			Dim i As Integer = 0

			While count < Data.Length And i < 5

				buffer <<= 8
				buffer += Data(count)

				i += 1
				count += 1
			End While

			'if we have less than 5 bytes, shift last byte to left
			buffer <<= (8 * (5 - i))
			bitBuffer.Add(buffer)
		End While

		'Convert 40-bit buffer into 8 bytes 5 bits at a time
		For Each buffer As Long In bitBuffer
			For index As Integer = 0 To 7
				'Index range of byte is from 0 to 7
				OutputString &= base32Alphabet((buffer >> (7 - index) * 5) And &H1F)
			Next
		Next

		'Number of padded bytes needed to make base32 length a whole number
		'Number of bytes of data multiplied by 5 bits to calculate number of bits
		'Divide this by another 8 to get number of full bytes while truncating the remainder
		'If remainder is not null then another byte is needed as this contains partial bits that need 0 padded in order to encode
		Dim numberOfBytes As Integer = Math.Ceiling((Data.Length Mod 5) * 8 / 5)
		'Numbers expressed in 8-bit base32 format to pad accurately with Base32Pad - add full 8 bytes if no remainder
		If numberOfBytes = 0 Then numberOfBytes = 8
		'Truncate extra padding
		OutputString = OutputString.Substring(0, OutputString.Length - (8 - numberOfBytes))

		'Pad the BASE32 encoded string
		If IncludePadding Then OutputString &= New String(Base32Pad, (8 - numberOfBytes))
		' Each group gives 8 symbols; remainders of 1, 2, 3, 4 bytes keep 2, 4, 5, 7 symbols and
		' add 6, 4, 3, 1 pad characters. Empty input returns an empty string.
		Return OutputString
	End Function

	' Converts a BASE32 string to a byte array
	Public Shared Function FromBase32String(ByVal data As String, Optional ByVal friendlyAlphabet As Boolean = False) As Byte()
		' Lookup is case-sensitive against the chosen alphabet, so input must use its upper-case
		' symbols.
		Dim bytes As New List(Of Byte)
		Dim bitBuffer As New List(Of Long)
		Dim base32Alphabet As String = If(friendlyAlphabet, Base32AlphabetFriendly, Base32AlphabetOriginal)

		'Remove any base32 padding
		data = data.TrimEnd(Base32Pad)

		Dim count As Integer = 0
		'Decode string until there is no more data
		While count < data.Length

			'Combine the next 8 characters into 40 bits of buffer from the base32 alphabet
			Dim buffer As Long = 0
			Dim i As Integer = 0

			While count < data.Length And i < 8

				buffer <<= 5
				buffer = buffer Or base32Alphabet.IndexOf(data(count))

				i += 1
				count += 1
			End While

			'If we have less than 8 bytes, shift last byte to left
			buffer <<= (5 * (8 - i))
			bitBuffer.Add(buffer)
		End While

		'Convert the intermediate buffer to the series of bytes
		For Each intermediate As Long In bitBuffer
			For index As Integer = 0 To 4 Step 1
				'Index range of byte is from 0 to 4
				bytes.Add(CByte((intermediate >> (4 - index) * 8) And &HFF))
			Next
		Next

		'Calculate number of bytes in the BASE32 encoded string
		'Multiply string length by 5 to calculate number of bits
		'Divide this by 8 to get full byte while truncating the remainder
		Dim numberOfBytes As Integer = Math.Floor(data.Length * 5 / 8)

		'Remove any extra bytes
		Dim extraBytes = bytes.Count - numberOfBytes
		' Trailing partial bits are dropped: 2 symbols give floor(10 / 8) = 1 byte, 7 give 4, 8
		' give 5.
		bytes.RemoveRange(bytes.Count - extraBytes, extraBytes)

		Return bytes.ToArray
	End Function
End Class
