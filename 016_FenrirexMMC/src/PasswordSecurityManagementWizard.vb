Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity

''' <summary>
''' Sets up password security management for the forest's domains: which domains it covers
''' (GlobalSettings.PsmEnabledDomains) and each covered domain's hash database, made where it is
''' missing and made again where it has an older layout (the server's synchronisation fills it).
''' The password policy in force on this machine is shown for reference.
''' </summary>
Public Class PasswordSecurityManagementWizard
    Inherits Form

    ''' <summary>
    ''' Read only in the Load handler below, not in the constructor, because an object initializer
    ''' such as the tests' With {.ApplicationProductName = ...} assigns it only after New has
    ''' returned.
    ''' </summary>
    Public Property ApplicationProductName As String

    Private Const ColumnDatabase As Integer = 1
    Private ReadOnly _log As Logfile = Singleton.Instance().GetLogfile("PasswordSecurityManagementWizard")
    Private ReadOnly _globalSettings As GlobalSettings = Singleton.Instance().GetGlobalSettings()
    ''' <summary>
    ''' Each row's check box holds the choice that Apply reads. Column 0 is the domain's DNS name
    ''' and column 1 is the state text from DatabaseState.
    ''' </summary>
    Friend ReadOnly Domains As New ListView With {.Dock = DockStyle.Top, .Height = 160, .View = View.Details, .CheckBoxes = True, .FullRowSelect = True}
    Friend ReadOnly Progress As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Friend ReadOnly ApplyButton As New Button With {.Text = "&Apply", .AutoSize = True}

    Public Sub New()
        Size = New Size(560, 460)
        StartPosition = FormStartPosition.CenterScreen
        Domains.Columns.Add("Domain protected by password security management", 300)
        Domains.Columns.Add("Hash database", 200)
        ' The policy is read once, when the form is built, and is not read again after Apply. It
        ' shows "enabled" only when Load succeeded and EnablePasswordPolicy is set, so a policy
        ' that failed to load reads as "not enabled".
        Dim policy As New PasswordSecurityPolicy(_log)
        policy.Load()
        Dim header As New Label With {.Dock = DockStyle.Top, .Height = 48,
            .Text = "Tick the domains whose passwords are to be checked, then click Apply. A hash database is made for each ticked domain that has none or an older one." & vbNewLine &
                    $"Password policy on this computer: {If(policy.Loaded AndAlso policy.EnablePasswordPolicy, "enabled", "not enabled")}."}
        ' With DialogResult set to Cancel, this button and Esc (through CancelButton below) both
        ' close the modal dialog.
        Dim closeButton As New Button With {.Text = "&Close", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        ' The panel flows right to left, so Close sits at the far right with Apply to its left.
        buttons.Controls.AddRange({closeButton, ApplyButton})
        ' Docking is laid out from the last-added control back. The buttons take the bottom and
        ' the header the top, Domains docks under the header, and Progress, added first, fills
        ' what is left. Reordering these Add calls changes the layout.
        Controls.Add(Progress)
        Controls.Add(Domains)
        Controls.Add(header)
        Controls.Add(buttons)
        CancelButton = closeButton
        AddHandler ApplyButton.Click, Sub() Apply()
        ' The list is filled on Load, not in the constructor, so the rows appear only when the
        ' form is shown.
        AddHandler Load, Sub()
                             Text = ApplicationProductName
                             RefreshDomains()
                         End Sub
    End Sub

    ''' <summary>Lists the forest's domains, ticking those in PsmEnabledDomains, with their hash database's state.</summary>
    Friend Sub RefreshDomains()
        ' Clearing first keeps the refresh that ends Apply from adding a second copy of every row.
        Domains.Items.Clear()
        ' A null setting is read as no domain, so every row starts unticked.
        Dim enabled As New List(Of String)(If(_globalSettings.PsmEnabledDomains, New String() {}))
        ' Only the forest's domains get rows. A domain in PsmEnabledDomains that is not listed
        ' here gets no row, so the next Apply drops it from the setting.
        For Each domain As String In Singleton.Instance().GetDomainControllerManager().DomainDnsNames
            ' Matching ignores case, so a stored "CORP.LOCAL" ticks the row for "corp.local".
            Dim item As New ListViewItem({domain, DatabaseState(domain)}) With {.Checked = enabled.Contains(domain, StringComparer.OrdinalIgnoreCase)}
            Domains.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Returns "None", "Ready", "Upgrade required" or "Unavailable: " plus the error text. Any
    ''' exception is turned into that last text, so one unreachable domain does not stop the list
    ''' from filling.
    ''' </summary>
    Private Function DatabaseState(domain As String) As String
        Try
            Using database As New HashDatabase(domain, _globalSettings, Singleton.Instance().GetDomainControllerManager(), _log)
                If Not database.DatabaseExists() Then Return "None"
                Return If(database.IsLatestVersion, "Ready", "Upgrade required")
            End Using
        Catch ex As Exception
            Return $"Unavailable: {ex.Message}"
        End Try
    End Function

    ''' <summary>Saves the ticked domains and makes their missing or older hash databases.</summary>
    Friend Sub Apply()
        ' Built only from ticked rows, so an unticked domain leaves the setting; its hash database
        ' is left in place.
        Dim enabled As New List(Of String)
        For Each item As ListViewItem In Domains.Items
            Dim domain As String = item.Text
            If Not item.Checked Then Continue For
            ' The domain is kept before its database is touched, so it stays covered even if
            ' making its database fails below.
            enabled.Add(domain)
            ' Each domain has its own Try, so a failure is reported and logged and the loop goes
            ' on to the next domain.
            Try
                Using database As New HashDatabase(domain, _globalSettings, Singleton.Instance().GetDomainControllerManager(), _log)
                    ' An older layout is deleted and then made again. For a missing database only
                    ' CreateDatabase runs, and a progress line appears only when it returns True.
                    If database.DatabaseExists() AndAlso Not database.IsLatestVersion Then
                        AddToProgress($"- Removing the older hash database of {domain}...")
                        database.DeleteDatabase()
                    End If
                    If database.CreateDatabase() Then AddToProgress($"- The hash database of {domain} has been made.")
                End Using
            Catch ex As Exception
                AddToProgress($"- Error: the hash database of {domain} could not be made. {ex.Message}")
                EventLog.WriteEntry(EventLogs.FenrirexMMC, $"The hash database of {domain} could not be made. {ex.Message}", EventLogEntryType.Error, 3720)
            End Try
        Next
        ' The settings are saved after every ticked domain has been tried, whether or not each
        ' database was made.
        Try
            _globalSettings.PsmEnabledDomains = enabled.ToArray()
            _globalSettings.Save()
            ' For example, ticked "a.local" and "b.local" give "covers: a.local, b.local."; with
            ' nothing ticked it reads "covers: no domain.".
            AddToProgress($"- Password security management covers: {If(enabled.Count = 0, "no domain", String.Join(", ", enabled))}.")
        Catch ex As Exception
            AddToProgress($"- Error: the settings could not be saved. {ex.Message}")
        End Try
        ' Rebuilds the rows from the settings just assigned and from fresh database states.
        RefreshDomains()
    End Sub

    Private Sub AddToProgress(text As String)
        Progress.AppendText(text & vbNewLine)
    End Sub

End Class
