' Holds three FIDO2 option strings as a value type. The default instance, with every string
' Nothing, counts as empty.
Namespace Models.Fido2
Public Structure CredentialOptions

    Public Property AttestationOptions As String

    Public Property AssertionOptions As String

    Public Property AssertionVerificationResult As String

    Public Shared ReadOnly Property Empty() As CredentialOptions = Nothing

    Public Function IsEmpty() As Boolean
        ' Uses the structure's field-by-field value equality, so an instance is empty only when
        ' all three strings are Nothing.
        Return Equals(Empty)
    End Function

    Public Overrides Function ToString() As String
        If IsEmpty() Then
            Return "Empty"
        End If
        Return $"CredentialOptions: (AttestationOptions: [{AttestationOptions}], AssertionOptions: [{AssertionOptions}])"
    End Function
End Structure
End Namespace
