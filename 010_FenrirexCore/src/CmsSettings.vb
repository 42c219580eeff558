''' <summary>
''' Value type, so each copy is independent. An instance whose fields are all default counts as
''' the "empty" settings.
''' </summary>
Public Structure CmsSettings

    Public CmsCallbackEnabled As Boolean

    Public CmsAuthServerUrl As String

    Public CmsCallbackServerUrl As String

    Public CmsClientId As String

    Public CmsClientSecret As String

    Public CmsClientScope As String

    ''' <summary>
    ''' Holds all-default fields. Empty returns this structure by value, so callers get a copy
    ''' and cannot change the shared instance.
    ''' </summary>
    Private Shared _Empty As New CmsSettings

    ''' <summary>
    ''' Gets the empty settings.
    ''' </summary>
    Public Shared ReadOnly Property Empty() As CmsSettings

        Get

            Return _Empty

        End Get

    End Property

    ''' <summary>
    ''' Gets the initialization state of this instance.
    ''' </summary>
    ''' <returns><c>true</c> if this instance is not initialized, otherwise, <c>false</c>.</returns>
    Public Function IsEmpty() As Boolean

        ' VB string comparison treats Nothing and "" as equal, so an instance with the
        ' callback disabled and every string empty also counts as empty.
        Return Equals(Empty)

    End Function

    ''' <summary>
    ''' Returns a value indicating if this instance is equivalent to the
    ''' specified <see cref="System.Object" />.
    ''' </summary>
    ''' <param name="obj">An <see cref="System.Object" /> to compare to this instance.</param>
    ''' <returns><c>true</c> if <paramref name="obj" /> is a <c>CmsSettings</c> and has
    ''' the same value as this instance; otherwise, <c>false</c>.</returns>
    Public Overrides Function Equals(obj As Object) As Boolean

        If obj Is Nothing Then Return False

        Try

            ' If obj is not a CmsSettings this cast throws, and the Catch below turns that
            ' into False.
            Dim other As CmsSettings = CType(obj, CmsSettings)

            If other.CmsCallbackEnabled <> CmsCallbackEnabled Then Return False
            If other.CmsAuthServerUrl <> CmsAuthServerUrl Then Return False
            If other.CmsCallbackServerUrl <> CmsCallbackServerUrl Then Return False
            If other.CmsClientId <> CmsClientId Then Return False
            If other.CmsClientSecret <> CmsClientSecret Then Return False
            If other.CmsClientScope <> CmsClientScope Then Return False
            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Returns a description of the values of this instance.
    ''' </summary>
    ''' <returns>A <see cref="System.String" /> describing this instance.</returns>
    Public Overrides Function ToString() As String

        If IsEmpty() Then
            Return "Empty"
        End If

        ' CmsClientSecret is never part of this text.
        Return String.Format("EnabledP:{0}, AuthServerUrl:{1}, CallbackServerUrl:{2}, ClientId: {3}, ClientScope: {4}",
                             CmsCallbackEnabled,
                             CmsAuthServerUrl,
                             CmsCallbackServerUrl,
                             CmsClientId,
                             CmsClientScope)

    End Function

End Structure
