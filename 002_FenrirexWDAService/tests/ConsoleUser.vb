Imports Fenrirex.Core

''' <summary>
''' The web service's site as its tests run it (020's RunningSite), whose member the console makes a
''' PinGrid user as its wizard does (Core's provisioning, 8 by 8 grid); the member's directory
''' account expires in 10 days. The agents' tests that need the server share it.
''' </summary>
Public Class ConsoleUser
    Implements IDisposable

    ''' <summary>The member's pattern: the diagonal, until a test changes it.</summary>
    Friend Pattern As String = "1,10,19,28,37,46,55,64"

    Friend ReadOnly Site As New RunningSite()

    Public Sub New()
        Using user As New User(Site.Member)
            user.LoadProtected()
            user.PinGridProvision(8, Pattern, True)
            user.PinGridMIPMustChange = False
            user.Save()
        End Using
        Dim domainDn = String.Join(",", Environ("FENRIREX_AD_DOMAIN").Split("."c).Select(Function(part) "DC=" & part))
        Using entry As New DirectoryServices.DirectoryEntry($"LDAP://CN={Site.Member.Split("\"c)(1)},CN=Users,{domainDn}")
            entry.Properties("accountExpires").Value = Date.Today.AddDays(11).ToFileTime().ToString()
            entry.CommitChanges()
        End Using
    End Sub

    ''' <summary>The digits the member reads off a grid (its 64 digits): by default the server's now.</summary>
    Friend Function Passcode(Optional grid As String = Nothing) As String
        grid = If(grid, ServerGrid(Now))
        Return String.Concat(Pattern.Split(","c).Select(Function(cell) grid(CInt(cell) - 1)))
    End Function

    ''' <summary>The grid the server shows the member for that minute, after the logons it recorded.</summary>
    Friend Function ServerGrid(minute As Date) As String
        Dim log As New Logfile()
        Using user As New User(Site.Member)
            user.LoadProtected()
            Return PinGrid.Engine.GenerateCAP(8, PinGrid.Engine.GetMessage(minute, user.PinGridLastLogins, log), user.UserSeed, log)
        End Using
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub

End Class
