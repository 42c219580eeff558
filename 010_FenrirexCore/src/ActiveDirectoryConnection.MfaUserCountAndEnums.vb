' Counts the directory accounts enabled for MFA in one domain and declares the connection's public
' and private enumerations. The count runs a paged subtree search on a worker thread and returns
' only the number of matches. If the search fails, it logs the error, writes a warning to the
' event log and returns zero.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Fenrirex.Client
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Fenrirex.Common.Interfaces

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

    Private Async Function GetNumberOfMfaUsersInDomainAsync(domain As String) As Task(Of Integer)

        Log.AddHeader2("GetNumberOfMfaUsersInDomainAsync")
        Log.AddText($"Received Values                domain: {domain}", True, "GetNumberOfMfaUsersInDomainAsync")

        Log.AddText("Getting domain searcher", True, "GetNumberOfMfaUsersInDomainAsync")

        Try

            ' Get Domain Searcher
            Using mySearcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(domain, String.Empty)

                ' Only the number of matches is used, so attribute values are not fetched.
                mySearcher.PropertyNamesOnly = True
                ' A nonzero page size makes the search paged, so matches beyond the server's
                ' result size limit are still counted.
                mySearcher.PageSize = 1500
                ' Matches users flagged through the enabled attribute, or person objects flagged
                ' through the external enabled attribute.
                mySearcher.Filter = $"(|(&(objectCategory=person)(objectClass=user)({CustomLDAPAttributeEnabled}=FenrirexEnabled:1))(&(objectCategory=person)(objectClass=person)({CustomLDAPAttributeEnabledExternal}=FenrirexEnabled:1)))"
                mySearcher.SearchScope = SearchScope.Subtree
                Dim mySearchResultColl As SearchResultCollection = Nothing

                Try
                    mySearchResultColl = Await Task.Run(Function() mySearcher.FindAll).ConfigureAwait(False)
                    Return mySearchResultColl.Count
                Finally
                    ' Runs even after the Return above, so the result collection is released once
                    ' its Count has been read.
                    If mySearchResultColl IsNot Nothing Then mySearchResultColl.Dispose()
                End Try

            End Using

        Catch ex As Exception
            Log.AddText($"Error retrieving CALs. {ex}", True, "GetNumberOfMfaUsersInDomainAsync")
            EventLog.WriteEntry(EventLogs.FenrirexAD, $"Unable to access the domain {domain} to verify licence usage.{vbCrLf}{ex.Message}", EventLogEntryType.Warning, 2817)
        End Try

        ' Reached only when the search threw, so a failed domain counts as zero.
        Return 0

    End Function

#Region "Public Enumerators"

    Public Enum TargetScope
        GC
        PrimaryDomain
        CurrentDomain
    End Enum

    Public Enum GroupType
        None
        GlobalSecurity
        LocalSecurity
        BuiltIn
        UniversalSecurity
        GlobalDistribution
        LocalDistribution
        UniversalDistribution
    End Enum

#End Region

    Private Enum Resources
        GlobalSettings
        AdministratorHit
        OperatorHit
        RealmsContainer
    End Enum

End Class
