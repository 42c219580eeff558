' Holds one consent or grant record and writes only opt-in members to JSON through
' Newtonsoft.Json. Key, Description, CreationTime, Expiration and ConsumedTime carry JsonProperty,
' so only they are serialized.
Imports Newtonsoft.Json

Namespace Models.Identity

    ''' <summary>
    ''' Models a consent
    ''' Ported from https://github.com/IdentityServer/IdentityServer4/blob/main/src/Stores/IdentityServer4.Stores/src/Entities/Grant.cs
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Public Class Grant

        <JsonProperty>
        Public Property Key As String

        ''' <summary>
        ''' Has no JsonProperty, so under OptIn it is left out of the JSON, as are SubjectId,
        ''' SessionId, ClientId and Data.
        ''' </summary>
        Public Property Type As String

        Public Property SubjectId As String

        Public Property SessionId As String

        Public Property ClientId As String

        <JsonProperty>
        Public Property Description As String

        <JsonProperty>
        Public Property CreationTime As Date

        <JsonProperty>
        Public Property Expiration As Date?

        <JsonProperty>
        Public Property ConsumedTime As Date?

        Public Property Data As String

        Public Overrides Function ToString() As String
            ' Omits the three dates and Data.
            Return $"Models.Identity.Grant (Key {Key}, Type {Type}, SubjectId {SubjectId}, SessionId {SessionId}, ClientId {ClientId}, Description {Description})"
        End Function

    End Class

End Namespace
