' Holds the details of a trial licence: customer identity, directory, contact and postal details,
' quantity, comments and product name. It has only a parameterless constructor, and every value is
' set through its properties.
Namespace Licensing.Data
''' <summary>
''' Represents the Trial Licence object.
''' </summary>
Public Class TrialLicence
    Public Property CustomerId As Guid
    Public Property DirectoryId As String

    Public Property CustName As String

    Public Property Telephone As String
    Public Property AddressLine1 As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property AddressLine4 As String
    Public Property PostCode As String
    Public Property Country As String
    Public Property ContactName As String
    Public Property Email As String
    Public Property Quantity As Int32
    Public Property Comments As String
    Public Property ProductName As String

    Public Sub New()
    End Sub
End Class
End Namespace
