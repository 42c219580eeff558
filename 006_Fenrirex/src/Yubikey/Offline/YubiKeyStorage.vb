' Holds one YubiKey's offline record (slot, identifiers, AES key and three counters) and turns it
' to and from a seven-field comma-separated line. The string constructor reads fields in the same
' order ToString writes them, so both must change together. UpdateValues replaces only the
' counters, and GetKey joins public id and slot into a lookup key.
Imports System.Text

Namespace Yubikey.Offline
    Public Class YubiKeyStorage
        Public Property Slot As Int32
        Public Property PublicId As String
        Public Property PrivateId As String
        Public Property AesPrivateKey As String
        Public Property SessionCounter As UInt16
        Public Property TimeStamp As UInt32
        Public Property UseCounter As Byte

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Each field is converted implicitly from text, so a non-numeric or out-of-range value
        ''' throws a conversion error. For example, a useCounter of "256" does not fit a Byte.
        ''' </summary>
        Public Sub New(ByVal values As String)
            Dim myValues As String() = values.Split(New Char() {","c})

            'slot,publicId,privateId,aesKey,sessionCounter,timeStamp,useCounter
            If myValues.Count() = 7 Then
                Slot = myValues(0)
                PublicId = myValues(1)
                PrivateId = myValues(2)
                AesPrivateKey = myValues(3)
                SessionCounter = myValues(4)
                TimeStamp = myValues(5)
                UseCounter = myValues(6)
            Else
                Throw New ArgumentException(String.Format("Values must be a CSV string of 7 elements. Data received: {0}", values))
            End If
        End Sub

        Public Sub UpdateValues(ByVal sessionCounter As UInt16, ByVal timeStamp As UInt32, ByVal useCounter As Byte)
            Me.SessionCounter = sessionCounter
            Me.TimeStamp = timeStamp
            Me.UseCounter = useCounter
        End Sub


        Public Function GetKey() As String
            ' For example, public id "abc" in slot 2 gives "abc-2".
            Return String.Format("{0}-{1}", PublicId, Slot)
        End Function

        ''' <summary>
        ''' Values are joined without escaping, so a field containing a comma would not parse back
        ''' into seven elements.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim myString As New StringBuilder
            myString.Append(Slot)
            myString.Append(",")
            myString.Append(PublicId)
            myString.Append(",")
            myString.Append(PrivateId)
            myString.Append(",")
            myString.Append(AesPrivateKey)
            myString.Append(",")
            myString.Append(SessionCounter)
            myString.Append(",")
            myString.Append(TimeStamp)
            myString.Append(",")
            myString.Append(UseCounter)

            Return myString.ToString
        End Function
    End Class

End Namespace
