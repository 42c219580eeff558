' Builds HTML email bodies by loading a template file and editing its text with plain string
' replacement. The base class finds the template, reads it into HtmlBody and strips a header block
' and fixed layout markers. It also provides helpers that replace an HTML comment placeholder with
' a value or cut out everything between a start and an end comment. Each derived alert class first
' calls the base render, then fills its own placeholders and keeps or drops optional blocks
' according to its enum properties. Finally it takes the email subject from the rendered title.
' All steps rewrite the shared HtmlBody string, so a render call must come before HtmlBody or
' EmailSubject is read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Namespace Messages
    ''' <summary>
    ''' Base for the alert messages; it holds the recipient data and HtmlBody, the working text that
    ''' every helper below reads and overwrites in place.
    ''' </summary>
    Public MustInherit Class AbstractHtmlMessage

#Region "Properties"

        ''' <summary>
        ''' Starts empty so the Length checks in the derived renders never meet Nothing, even though
        ''' the base render either fills this or throws first.
        ''' </summary>
        Public Property HtmlBody As String = String.Empty
        Public Property AccountName As String
        Public Property UPN As String
        Public Property Realm As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property EmailAddressTo As String
        Public Property EmailSubject As String
        Public Property DeliveryMethod As DeliveryMethods
        Public Property SSPURL As String
        Public Property MobileNumber As String
        Public Property HtmlTemplateFileName As String

#End Region

#Region "Variables"

        ''' <summary>
        ''' Read once per instance when the object is built; used as a Path.Combine root for the
        ''' Custom subfolder and by plain concatenation for the fallback location.
        ''' </summary>
        Private _programFolder As String = Common.GetProgramFolder()

#End Region

#Region "Methods"

        ''' <summary>
        ''' Resolves the template path, loads the file into HtmlBody and removes the shared layout
        ''' markers, returning the same text it stores. It throws ArgumentException when no name is
        ''' given, a bare name fails Common.IsValidFilename, or no file is found; HtmlBody is not
        ''' touched in those cases.
        ''' </summary>
        Public Overridable Function RenderHtmlFromTemplate() As String
            If String.IsNullOrEmpty(HtmlTemplateFileName) Then Throw New ArgumentException("HtmlTemplateFileName was not specified.")
            ' Side effect on the object itself: an empty UPN is filled from AccountName before the
            ' template lookup, so the change stays even if the lookup then throws.
            If String.IsNullOrEmpty(UPN) Then UPN = AccountName
            Dim templateFullPathName As String
            ' A name containing a path separator is taken as a full path and must exist there. Any
            ' other name is looked up under the program folder, so the folder value must already
            ' end with a separator.
            If HtmlTemplateFileName.Contains(Path.DirectorySeparatorChar) Then
                ''the programmer specified an absolute path for the template
                If File.Exists(HtmlTemplateFileName) Then
                    templateFullPathName = HtmlTemplateFileName
                Else
                    Throw New ArgumentException($"The Html Template File was not found at: {HtmlTemplateFileName}")
                End If
            Else
                ' A bare name that fails Common.IsValidFilename is rejected before any file system
                ' lookup is made.
                If Not Common.IsValidFilename(HtmlTemplateFileName) Then Throw New ArgumentException($"HtmlTemplateFileName contains illegal file name characters.")
                ' A copy under the Custom subfolder is checked first, so a template placed there
                ' is used instead of the file of the same name in the program folder.
                If File.Exists(Path.Combine(_programFolder, "Custom", HtmlTemplateFileName)) Then
                    templateFullPathName = Path.Combine(_programFolder, "Custom", HtmlTemplateFileName)
                ElseIf File.Exists($"{_programFolder}{HtmlTemplateFileName}") Then
                    templateFullPathName = $"{_programFolder}{HtmlTemplateFileName}"
                Else
                    Throw New ArgumentException($"The Html Template File {HtmlTemplateFileName} was not found.")
                End If
            End If
            ' The whole file replaces any earlier HtmlBody, so rendering again starts from fresh
            ' template text rather than from already filled output.
            Using sr As New StreamReader(File.OpenRead(templateFullPathName))
                HtmlBody = sr.ReadToEnd
            End Using
            ' The header is dropped together with its contents; the layout comments after it are
            ' only deleted, so the markup they surround stays.
            RemoveBetweenComments("<!-- START HEADER -->", "<!-- END HEADER -->")
            ClearCommentTag("<!-- Compile this embedded css into an inline template using https://htmlemail.io/inline/ -->")
            ClearCommentTag("<!-- START CENTERED WHITE CONTAINER -->")
            ClearCommentTag("<!-- START NOTIFICATION BANNER -->")
            ClearCommentTag("<!-- END NOTIFICATION BANNER -->")
            ClearCommentTag("<!-- START MAIN CONTENT AREA -->")
            ClearCommentTag("<!-- END MAIN CONTENT AREA -->")
            ClearCommentTag("<!-- START FOOTER -->")
            ClearCommentTag("<!-- END FOOTER -->")
            ClearCommentTag("<!-- END CENTERED WHITE CONTAINER -->")
            Return HtmlBody
        End Function

        ''' <summary>
        ''' Deletes every occurrence of a marker while keeping the text around it, which unwraps an
        ''' optional block that should stay visible.
        ''' </summary>
        Protected Sub ClearCommentTag(comment As String)
            SetCommentToValue(comment, "")
        End Sub

        ''' <summary>
        ''' String.Replace swaps every occurrence and matches case exactly, so a placeholder used
        ''' several times is filled everywhere. The comment argument must not be empty, or Replace
        ''' throws; a value of Nothing, which WebUtility.HtmlEncode returns for Nothing, simply
        ''' deletes the placeholder.
        ''' </summary>
        Protected Sub SetCommentToValue(comment As String, value As String)
            HtmlBody = HtmlBody.Replace(comment, value)
        End Sub

        ''' <summary>
        ''' Deletes the first start marker, the first end marker and everything between them;
        ''' CompareMethod.Text makes both searches case-insensitive, unlike SetCommentToValue.
        ''' </summary>
        Protected Sub RemoveBetweenComments(startComment As String, endComment As String)
            Dim startPos As Integer = InStr(HtmlBody, startComment, CompareMethod.Text)
            Dim endPos As Integer = InStr(HtmlBody, endComment, CompareMethod.Text)
            ' InStr returns 0 for a missing marker, so nothing changes then; this makes a call for
            ' a block that an earlier call already removed harmless.
            If startPos > 0 And endPos > 0 Then
                ' InStr positions are 1-based, hence the minus one, and the end marker is expected
                ' after the start marker. Example: in "ab<S>x<E>cd" with markers "<S>" and "<E>",
                ' startPos is 3 and endPos is 7, so Remove(2, (7 - 3) + 3) cuts "<S>x<E>" and
                ' leaves "abcd".
                HtmlBody = HtmlBody.Remove(startPos - 1, (endPos - startPos) + endComment.Length)
            End If
        End Sub

        ''' <summary>
        ''' Copies the text between the first &lt;title&gt; and &lt;/title&gt; into EmailSubject; an
        ''' empty body leaves the subject unchanged.
        ''' </summary>
        Protected Sub SetEmailSubjectFromTitle()
            If HtmlBody.Length > 0 Then
                Dim startPos As Integer = HtmlBody.IndexOf("<title>") + Len("<title>")
                ' endPos holds a length, not a position. Example: with "<title>" at index 100,
                ' startPos is 107; "</title>" at index 112 gives 5 and a five-character subject.
                ' An empty title gives 0 and a missing closing tag gives a negative value, so
                ' EmailSubject keeps its earlier value in both cases.
                Dim endPos As Integer = HtmlBody.IndexOf("</title>") - startPos
                If startPos > 0 And endPos > 0 Then
                    EmailSubject = HtmlBody.Substring(startPos, endPos)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Wraps the strings in one &lt;ul&gt;, each HTML-encoded inside an &lt;li&gt; on its own
        ''' tab-indented line. An empty list yields an empty &lt;ul&gt; element, and a list of
        ''' Nothing fails in the For Each.
        ''' </summary>
        Protected Function ToHtmlBulletPoint(list As List(Of String)) As String
            Dim sb As New StringBuilder
            sb.AppendLine("<ul>")
            For Each item As String In list
                sb.Append(vbTab)
                sb.Append("<li>")
                sb.Append(WebUtility.HtmlEncode(item))
                sb.AppendLine("</li>")
            Next
            sb.AppendLine("</ul>")
            Return sb.ToString
        End Function


#End Region

    End Class

    ''' <summary>
    ''' Administrator alert for shared, breached, expiring and dormant account cases; Type picks
    ''' which explanation block stays and Action picks which consequence block stays.
    ''' </summary>
    Public Class HtmlAlertAdministratorBreachSharedExpiringDormant
        Inherits AbstractHtmlMessage

#Region "Constructors"

        Public Sub New()
            MyBase.New
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Must be set before rendering, because it is passed straight to ToHtmlBulletPoint, which
        ''' iterates it.
        ''' </summary>
        Public Property AccountDetails As List(Of String)
        Public Property Type As AlertManager.AlertType
        Public Property Action As AccountAction
        Public Property DomainName As String
        Public Property DormantDays As Integer

#End Region

#Region "Methods"

        ''' <summary>
        ''' The base return value is not needed because the loaded text is already in HtmlBody. If
        ''' the template is empty, all filling is skipped but the subject step still runs.
        ''' </summary>
        Public Overrides Function RenderHtmlFromTemplate() As String
            MyBase.RenderHtmlFromTemplate()
            If HtmlBody.Length > 0 Then
                SetCommentToValue("<!-- EmailAddress -->", WebUtility.HtmlEncode(EmailAddressTo))
                SetCommentToValue("<!-- DomainName -->", WebUtility.HtmlEncode(DomainName))
                SetCommentToValue("<!-- AccountDetails -->", ToHtmlBulletPoint(AccountDetails))
                ' Each case removes the other four type blocks and unwraps its own. Only
                ' BreachedPassword keeps the action button block, and only the two dormant cases
                ' fill DormantDays. A Type value not listed here leaves every block and marker in
                ' place.
                Select Case Type
                    Case AlertManager.AlertType.SharedPassword
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")
                        RemoveBetweenComments("<!-- ActionButtonStart -->", "<!-- ActionButtonEnd -->")
                        ClearCommentTag("<!-- SharedPasswordStart -->")
                        ClearCommentTag("<!-- SharedPasswordEnd -->")
                        SetCommentToValue("<!-- Type -->", "Shared Password Security")
                    Case AlertManager.AlertType.BreachedPassword
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")
                        ClearCommentTag("<!-- BreachedPasswordStart -->")
                        ClearCommentTag("<!-- BreachedPasswordEnd -->")
                        ClearCommentTag("<!-- ActionButtonStart -->")
                        ClearCommentTag("<!-- ActionButtonEnd -->")
                        SetCommentToValue("<!-- Type -->", "Breached Password Security")
                    Case AlertManager.AlertType.ExpiringPassword
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")
                        RemoveBetweenComments("<!-- ActionButtonStart -->", "<!-- ActionButtonEnd -->")
                        ClearCommentTag("<!-- ExpiringPasswordStart -->")
                        ClearCommentTag("<!-- ExpiringPasswordEnd -->")
                        SetCommentToValue("<!-- Type -->", "Password Expiry Notification")
                    Case AlertManager.AlertType.DormantAd
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")
                        RemoveBetweenComments("<!-- ActionButtonStart -->", "<!-- ActionButtonEnd -->")
                        ClearCommentTag("<!-- DormantAdAccountStart -->")
                        ClearCommentTag("<!-- DormantAdAccountEnd -->")
                        SetCommentToValue("<!-- DormantDays -->", DormantDays.ToString)
                        SetCommentToValue("<!-- Type -->", "Dormant AD Account Security")
                    Case AlertManager.AlertType.DormantMfa
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- ActionButtonStart -->", "<!-- ActionButtonEnd -->")
                        ClearCommentTag("<!-- DormantMfaAccountStart -->")
                        ClearCommentTag("<!-- DormantMfaAccountEnd -->")
                        SetCommentToValue("<!-- DormantDays -->", DormantDays.ToString)
                        SetCommentToValue("<!-- Type -->", "Dormant MFA Account Security")
                End Select
                ' The consequence text is chosen mostly independently of Type. None keeps the
                ' expiry notice only for ExpiringPassword. MustChangeAtNextLogon uses the MFA
                ' wording for DormantMfa and the password wording otherwise. DisableAccount keeps
                ' only the disable block. Any other Action value leaves these blocks untouched.
                Select Case Action
                    Case AccountAction.None
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")
                        If Type = AlertManager.AlertType.ExpiringPassword Then
                            ClearCommentTag("<!-- WillExpireStart -->")
                            ClearCommentTag("<!-- WillExpireEnd -->")
                        Else
                            RemoveBetweenComments("<!-- WillExpireStart -->", "<!-- WillExpireEnd -->")
                        End If
                    Case AccountAction.MustChangeAtNextLogon
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- WillExpireStart -->", "<!-- WillExpireEnd -->")
                        If Type = AlertManager.AlertType.DormantMfa Then
                            RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                            ClearCommentTag("<!-- MustChangeMfaAtNextLogonStart -->")
                            ClearCommentTag("<!-- MustChangeMfaAtNextLogonEnd -->")
                        Else
                            RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")
                            ClearCommentTag("<!-- MustChangePasswordAtNextLogonStart -->")
                            ClearCommentTag("<!-- MustChangePasswordAtNextLogonEnd -->")
                        End If
                    Case AccountAction.DisableAccount
                        RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- WillExpireStart -->", "<!-- WillExpireEnd -->")
                        ClearCommentTag("<!-- DisableAccountStart -->")
                        ClearCommentTag("<!-- DisableAccountEnd -->")
                End Select
            End If
            ' Runs after all substitutions, so any placeholder inside <title>, such as the type
            ' text, is already filled when the subject is taken.
            SetEmailSubjectFromTitle()
            Return HtmlBody
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Notice to the account owner that a device was added, removed or had its status changed.
    ''' </summary>
    Public Class HtmlAlertDeviceChange
        Inherits AbstractHtmlMessage

#Region "Constructor"

        Public Sub New()
            MyBase.New
        End Sub

#End Region

#Region "Properties"

        Public Property Action As AlertManager.DeviceChangeAction
        Public Property DeviceID As String
        Public Property DeviceType As String
        Public Property DeviceStatus As Boolean

#End Region

#Region "Methods"

        ''' <summary>
        ''' Follows the same sequence as the other alerts: base load, fill names, keep one of three
        ''' device blocks, then read the subject.
        ''' </summary>
        Public Overrides Function RenderHtmlFromTemplate() As String
            MyBase.RenderHtmlFromTemplate()
            If HtmlBody.Length > 0 Then
                ' Greets by AccountName when no first name is known; LastName is still filled,
                ' even if it is empty.
                If String.IsNullOrEmpty(FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", WebUtility.HtmlEncode(AccountName))
                Else
                    SetCommentToValue("<!-- FirstName -->", WebUtility.HtmlEncode(FirstName))
                End If
                SetCommentToValue("<!-- LastName -->", WebUtility.HtmlEncode(LastName))
                SetCommentToValue("<!-- EmailAddress -->", WebUtility.HtmlEncode(EmailAddressTo))
                ' Add fills the device type and a capitalised status, while Status fills a
                ' lowercase status and Remove fills neither; a DeviceStatus of True maps to the
                ' enabled wording. An Action outside these three leaves all three blocks in place.
                Select Case Action
                    Case AlertManager.DeviceChangeAction.Add
                        ClearCommentTag("<!-- DeviceAddedStart -->")
                        ClearCommentTag("<!-- DeviceAddedEnd -->")
                        RemoveBetweenComments("<!-- DeviceRemovedStart -->", "<!-- DeviceRemovedEnd -->")
                        RemoveBetweenComments("<!-- DeviceChangedStart -->", "<!-- DeviceChangedEnd -->")
                        SetCommentToValue("<!-- DeviceType -->", WebUtility.HtmlEncode(DeviceType))
                        SetCommentToValue("<!-- DeviceStatus -->", If(DeviceStatus, "Enabled", "Disabled"))
                    Case AlertManager.DeviceChangeAction.Remove
                        ClearCommentTag("<!-- DeviceRemovedStart -->")
                        ClearCommentTag("<!-- DeviceRemovedEnd -->")
                        RemoveBetweenComments("<!-- DeviceAddedStart -->", "<!-- DeviceAddedEnd -->")
                        RemoveBetweenComments("<!-- DeviceChangedStart -->", "<!-- DeviceChangedEnd -->")
                    Case AlertManager.DeviceChangeAction.Status
                        ClearCommentTag("<!-- DeviceChangedStart -->")
                        ClearCommentTag("<!-- DeviceChangedEnd -->")
                        RemoveBetweenComments("<!-- DeviceAddedStart -->", "<!-- DeviceAddedEnd -->")
                        RemoveBetweenComments("<!-- DeviceRemovedStart -->", "<!-- DeviceRemovedEnd -->")
                        SetCommentToValue("<!-- DeviceStatus -->", If(DeviceStatus, "enabled", "disabled"))
                End Select
                ' Filled after the block choice, so the ID reaches whichever device block remains.
                SetCommentToValue("<!-- DeviceID -->", WebUtility.HtmlEncode(DeviceID))
                ' Without a self-service URL the whole login block is removed; otherwise only the
                ' URL placeholder is filled and the block markers stay in the output as HTML
                ' comments.
                If String.IsNullOrEmpty(SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", WebUtility.HtmlEncode(SSPURL))
                End If
            End If
            SetEmailSubjectFromTitle()
            Return HtmlBody
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Licence alert for administrators; its severity and colour come from an event log entry type.
    ''' </summary>
    Public Class HtmlAlertLicence
        Inherits AbstractHtmlMessage

#Region "Constructor"

        Public Sub New()
            MyBase.New
        End Sub

#End Region

#Region "Properties"

        Public Property Message As String
        Public Property Type As EventLogEntryType
        Public Property ServerName As String

#End Region

#Region "Methods"

        Public Overrides Function RenderHtmlFromTemplate() As String
            MyBase.RenderHtmlFromTemplate()
            If HtmlBody.Length > 0 Then
                SetCommentToValue("<!-- EmailAddress -->", WebUtility.HtmlEncode(EmailAddressTo))
                SetCommentToValue("<!-- ServerName -->", WebUtility.HtmlEncode(ServerName))
                SetCommentToValue("<!-- Message -->", WebUtility.HtmlEncode(Message))
                ' Information and Warning drop the log ticket block, while Error keeps it. Each
                ' case also replaces every occurrence of the exact lowercase colour string #1abc9c
                ' in the template with its own colour. Other entry types change nothing here,
                ' which leaves <!-- Type --> unfilled and the colour as it is.
                Select Case Type
                    Case EventLogEntryType.Information
                        SetCommentToValue("<!-- Type -->", "Information")
                        RemoveBetweenComments("<!-- ShowLogTicketStart -->", "<!-- ShowLogTicketEnd -->")
                        SetCommentToValue("#1abc9c", "#05aae9")
                    Case EventLogEntryType.Warning
                        SetCommentToValue("<!-- Type -->", "Warning")
                        RemoveBetweenComments("<!-- ShowLogTicketStart -->", "<!-- ShowLogTicketEnd -->")
                        SetCommentToValue("#1abc9c", "#f39c12")
                    Case EventLogEntryType.Error
                        SetCommentToValue("<!-- Type -->", "Error")
                        ClearCommentTag("<!-- ShowLogTicketStart -->")
                        ClearCommentTag("<!-- ShowLogTicketEnd -->")
                        SetCommentToValue("#1abc9c", "#e64759")
                End Select
            End If
            SetEmailSubjectFromTitle()
            Return HtmlBody
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Lockout notice to the account owner; LockoutDuration alone decides which unlock text is
    ''' shown.
    ''' </summary>
    Public Class HtmlAlertLockedOut
        Inherits AbstractHtmlMessage

#Region "Constructor"

        Public Sub New()
            MyBase.New
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Zero selects the ManualUnlock block; any other value is written into the AutoUnlock
        ''' text.
        ''' </summary>
        Public Property LockoutDuration As Integer

#End Region

#Region "Methods"

        Public Overrides Function RenderHtmlFromTemplate() As String
            MyBase.RenderHtmlFromTemplate()
            If HtmlBody.Length > 0 Then
                If String.IsNullOrEmpty(FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", WebUtility.HtmlEncode(AccountName))
                Else
                    SetCommentToValue("<!-- FirstName -->", WebUtility.HtmlEncode(FirstName))
                End If
                SetCommentToValue("<!-- LastName -->", WebUtility.HtmlEncode(LastName))
                SetCommentToValue("<!-- EmailAddress -->", WebUtility.HtmlEncode(EmailAddressTo))
                ' A duration of 0 keeps the manual text and drops the automatic one. Any other
                ' value, negative included, keeps the automatic text with the number inserted as
                ' it is, for example 30 becomes "30".
                If LockoutDuration = 0 Then
                    ClearCommentTag("<!-- ManualUnlockStart -->")
                    ClearCommentTag("<!-- ManualUnlockEnd -->")
                    RemoveBetweenComments("<!-- AutoUnlockStart -->", "<!-- AutoUnlockEnd -->")
                Else
                    ClearCommentTag("<!-- AutoUnlockStart -->")
                    ClearCommentTag("<!-- AutoUnlockEnd -->")
                    RemoveBetweenComments("<!-- ManualUnlockStart -->", "<!-- ManualUnlockEnd -->")
                    SetCommentToValue("<!-- LockoutDuration -->", LockoutDuration.ToString)
                End If
            End If
            SetEmailSubjectFromTitle()
            Return HtmlBody
        End Function

#End Region

    End Class

End Namespace
