' Holds a subject name and claims as string pairs; both start as Nothing.
Namespace Models.Identity
Public Structure SamlClaimsMappingResult
    Public SubjectName As String
    Public Claims As List(Of (String, String))
End Structure
End Namespace
