Imports System.IO
Imports Fenrirex.Core.Messages
Imports Xunit

''' <summary>
''' The e-mail alerts and letters rendered from the templates in the program folder, and the
''' codeword list beside them.
''' </summary>
<Collection("Machine")>
Public Class MessageTests
    Implements IDisposable

    Private ReadOnly _programFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly _registry As New RegistryValues(Registry.AuthenticationServerPath,
        New Dictionary(Of String, Object) From {{"ProgramFolder", AppDomain.CurrentDomain.BaseDirectory}})

    Public Sub Dispose() Implements IDisposable.Dispose
        _registry.Dispose()
    End Sub

    <Fact>
    Public Sub AlertsKeepOnlyTheSectionsThatApply()
        Dim lockedOut As New HtmlAlertLockedOut With {.FirstName = "Ann", .LastName = "Lee", .LockoutDuration = 0,
            .HtmlTemplateFileName = AlertManager.ALERT_USER_LOCKED_OUT_TEMPLATE}
        Dim body = lockedOut.RenderHtmlFromTemplate()
        Assert.Contains("Dear Ann Lee", body)
        Assert.Contains("until an administrator unlocks it", body)
        Assert.DoesNotContain("unlocks by itself", body)
        Assert.Equal("Fenrirex: account locked out", lockedOut.EmailSubject)

        Dim dormant As New HtmlAlertAdministratorBreachSharedExpiringDormant With {
            .Type = AlertManager.AlertType.DormantAd, .Action = AccountAction.DisableAccount, .DormantDays = 45,
            .DomainName = "example.com", .AccountDetails = New List(Of String) From {"<jo>"},
            .HtmlTemplateFileName = AlertManager.ALERT_ADMINISTRATOR_BREACH_SHARED_EXPIRING_DORMANT_TEMPLATE}
        body = dormant.RenderHtmlFromTemplate()
        Assert.Contains("have not been used for 45 days", body)
        Assert.Contains("<li>&lt;jo&gt;</li>", body)
        Assert.Contains("The accounts have been disabled.", body)
        Assert.DoesNotContain("breached", body)
        Assert.Equal("Fenrirex: Dormant AD Account Security in example.com", dormant.EmailSubject)
    End Sub

    <Fact>
    Public Sub PasswordResetLetterCarriesTheCode()
        Dim reset As New HtmlPasswordReset With {.AccountName = "jo", .Code = "482913",
            .HtmlTemplateFileName = AlertManager.ALERT_PASSWORD_RESET_TEMPLATE}

        Dim body = reset.RenderHtmlFromTemplate()

        Assert.Contains("Dear jo,", body)
        Assert.Contains("<b>482913</b>", body)
        Assert.DoesNotContain("START HEADER", body)
    End Sub

    <Fact>
    Public Sub ACustomTemplateWinsAndAMissingOneIsRefused()
        Dim custom = Path.Combine(_programFolder, "Custom")
        Directory.CreateDirectory(custom)
        File.WriteAllText(Path.Combine(custom, "PasswordResetTemplate.html"), "<title>Custom</title>Code: <!-- Code -->")
        Try
            Dim reset As New HtmlPasswordReset With {.Code = "1234", .HtmlTemplateFileName = "PasswordResetTemplate.html"}
            Assert.Equal("<title>Custom</title>Code: 1234", reset.RenderHtmlFromTemplate())
            Assert.Equal("Custom", reset.EmailSubject)
        Finally
            Directory.Delete(custom, True)
        End Try

        Dim missing As New HtmlPasswordReset With {.HtmlTemplateFileName = "NoSuchTemplate.html"}
        Assert.Throws(Of ArgumentException)(Function() missing.RenderHtmlFromTemplate())
    End Sub

    <Fact>
    Public Sub CodewordsComeFromTheWordList()
        Dim words As New Dictionary(7)
        words.Load(Common.GetProgramFolder() & "dictionary.txt")

        Dim word = words.GetRandomWord()

        Assert.True(word.Length >= 7, word)
        Assert.Matches("^[a-z]+$", word)
    End Sub

End Class
