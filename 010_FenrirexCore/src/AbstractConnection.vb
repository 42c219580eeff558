' Declares the contract that a directory backend must fulfil: loading, saving, renaming and
' deleting users, password and unlock operations, global settings storage, domain and container
' enumeration, licence counts, and role or group membership checks. Every member is abstract
' except the two-argument GetUsersTable, which forwards to the three-argument overload with an
' empty search. Callers choose a concrete subclass and use it only through these signatures. The
' Log field is Shared, so every subclass and instance uses the same Logfile.
Imports System.DirectoryServices
Imports System.Security.Principal
Public MustInherit Class AbstractConnection

    Protected Shared Log As Logfile

    ''' <summary>
    ''' Both (3) equals MFA (1) Or PSM (2), so a value can be checked bit by bit to see whether it
    ''' includes either product.
    ''' </summary>
    Public Enum Products
        MFA = 1
        PSM = 2
        Both = 3
        ' The domain-controller agent's (025) name for the password security product.
        Password = PSM
    End Enum

    ''' <summary>
    ''' UsersAndComputers (3) equals Users (1) Or Computers (2). Emails (4) occupies a separate bit,
    ''' and None (0) selects no member type.
    ''' </summary>
    Public Enum MemberTypes
        None = 0
        Users = 1
        Computers = 2
        UsersAndComputers = 3
        Emails = 4
    End Enum

    Public MustOverride Function DirectoryConfigured() As Boolean

    Public MustOverride Function IsDirectoryAdmin(PrimaryDomain As String, log As Text.StringBuilder) As Boolean
    Public MustOverride Function TestDirectoryConnection() As Boolean
    ''' <summary>
    ''' Takes a StringBuilder alongside the Boolean result, so an implementation can return
    ''' diagnostic text to the caller as well as success or failure.
    ''' </summary>
    Public MustOverride Function InitialiseDirectory(primaryDomain As String, settings As GlobalSettings, log As Text.StringBuilder) As Boolean
    Public MustOverride Sub LoadAccountDetails(user As User, accountName As String)

    Public MustOverride Sub CreateUser(user As User)

    Public MustOverride Sub LoadUserAd(user As User)

    Public MustOverride Sub LoadUserBasic(user As User)

    Public MustOverride Sub LoadUserProtected(user As User)

    ''' <summary>
    ''' forceModified defaults to False, so existing callers that pass only the user keep the same
    ''' signature.
    ''' </summary>
    Public MustOverride Sub SaveUser(user As User, Optional forceModified As Boolean = False)

    Public MustOverride Sub DeleteUser(user As User)

    Public MustOverride Sub RenameUser(user As User, newName As String)

    Public MustOverride Sub ResetAdPassword(user As User, newPassword As String, OverrideUserCannotChangePassword As Boolean)

    Public MustOverride Sub ChangeAdPassword(user As User, oldPassword As String, newPassword As String)

    Public MustOverride Sub UnlockAdUserAccount(user As User)

    ''' <summary>
    ''' Both filter arguments default to empty strings, so a caller can pass the user alone.
    ''' </summary>
    Public MustOverride Function GetUserDirectoryEntry(user As User, Optional attribute As String = "", Optional value As String = "") As DirectoryEntry

    Public MustOverride Sub SaveGlobalSettings(settings As GlobalSettings)

    Public MustOverride Sub SaveGlobalSettingsBasic(settings As GlobalSettings)

    Public MustOverride Sub LoadGlobalSettingsBasic(settings As GlobalSettings)

    Public MustOverride Sub LoadGlobalSettingsProtected(settings As GlobalSettings)

    Public MustOverride Function DomainsExists(domain As String) As Boolean

    Public MustOverride Function GetDomains() As List(Of String)

    ''' <summary>
    ''' Each entry is a Tuple of three strings, one per container found under the given path.
    ''' </summary>
    Public MustOverride Function GetContainers(path As String) As List(Of Tuple(Of String, String, String))

    Public MustOverride Function GetNumberOfMfaUsers() As Integer

    Public MustOverride Function GetNumberOfPsmUsers() As Integer

    Public MustOverride Function GetEnabledAdUserDistinguishedNamesInDomain(domain As String) As List(Of String)

    Public MustOverride Function GetNumberOfEnabledAdUsersInForest() As Integer

    ''' <summary>
    ''' Passes String.Empty as the search, so this overload and a three-argument call with an empty
    ''' search reach the same subclass implementation.
    ''' </summary>
    Public Function GetUsersTable(domain As String, lic As Products) As String(,)
        Return GetUsersTable(domain, String.Empty, lic)
    End Function
    Public MustOverride Function GetUsersTable(domain As String, search As String, lic As Products) As String(,)
    Public MustOverride Function CurrentContextHasRoleRights(role As Roles) As Boolean
    Public MustOverride Function IsIdentityInRole(role As Roles, identity As IIdentity) As Boolean
    ''' <summary>
    ''' includeTypes is a MemberTypes value, so a caller can request users, computers, both (3),
    ''' emails or none.
    ''' </summary>
    Public MustOverride Function IsMemberInGroup(groupName As String, accountName As String, includeTypes As MemberTypes) As Boolean
    Public MustOverride Function IsDirectPathInRole(DirectPath As String, role As Roles) As Boolean
    Public MustOverride Sub RemoveAccountFromRole(DirectPath As String, role As Roles)
    Public MustOverride Sub AddAccountToRole(DirectPath As String, role As Roles)

    Public MustOverride Function GetUserDetailsInRole(role As Roles) As List(Of Tuple(Of String, String, String, String, String))

    Public MustOverride Function GetDistinguishedNamesInRole(role As Roles) As List(Of String)

    Public MustOverride Function GetEmailAddressesInRole(role As Roles) As List(Of String)

    Public MustOverride Function GetUserEmailDetailsInRole(role As Roles) As List(Of Tuple(Of String, String, String, String, String))

    ''' <summary>
    ''' domain defaults to an empty string, so a caller can request the SID by its WellKnownSidType
    ''' alone.
    ''' </summary>
    Public MustOverride Function GetWellKnownSid(type As WellKnownSidType, Optional domain As String = "") As SecurityIdentifier

End Class
