' Stand-in for the ADObjectSelect2Lib COM library (a wrapper over the Windows Active Directory object
' picker, IDsObjectPicker), which can't be had here: its coclasses ADObjectPicker and ADObjectInfo as
' plain classes, with the members that 016_FenrirexMMC's Picker calls. InvokeDialog shows a plain
' WinForms dialog that searches the directory (System.DirectoryServices, the default naming context
' of the server the directory settings name) for the object kinds the filter flags ask for, by name,
' and hands back what the user selected: name, object class, LDAP path and UPN.
Imports System.Collections
Imports System.Collections.Generic
Imports System.DirectoryServices
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.ADObjectSelect2Lib

    ''' <summary>One object the user picked.</summary>
    Public Class ADObjectInfo
        Implements IADObjectInfo

        Public Property Name As String Implements IADObjectInfo.Name
        Public Property [Class] As String Implements IADObjectInfo.Class
        Public Property ADPath As String Implements IADObjectInfo.ADPath
        Public Property UPN As String Implements IADObjectInfo.UPN
    End Class

    ''' <summary>The objects picked by the last InvokeDialog.</summary>
    Public Class ADObjectColl
        Implements IADObjectColl

        Private ReadOnly _items As New List(Of ADObjectInfo)

        Friend Sub New(items As IEnumerable(Of ADObjectInfo))
            _items.AddRange(items)
        End Sub

        Public Function Item(index As Integer) As ADObjectInfo Implements IADObjectColl.Item
            Return _items(index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IADObjectColl.GetEnumerator, IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class ADObjectPicker
        ' Flag values as the picker's callers pass them (DSOP_* in the Windows SDK).
        Private Const MultiSelect As Integer = &H1
        Private Const UplevelUsers As Integer = &H2, UplevelGroups As Integer = &H3F4, UplevelContacts As Integer = &H400, UplevelComputers As Integer = &H800
        Private Const DownlevelUsers As Integer = &H1, DownlevelGroups As Integer = &H6, DownlevelComputers As Integer = &H8

        Public Property ComputerName As String
        Public Property DownLevelFilterFlags As Integer
        ''' <summary>Several objects may be picked unless the caller takes MULTISELECT away.</summary>
        Public Property InitInfo_OptionFlags As Integer = MultiSelect
        Public Property ScopeFlags As Integer
        Public Property ScopeTypeFlags As Integer
        Public Property UplevelFilterFlags_Both As Integer
        Public Property UplevelFilterFlags_Mixed As Integer
        Public Property UplevelFilterFlags_Native As Integer
        Public Property ADObjectsColl As Object = New ADObjectColl(New ADObjectInfo() {})

        ''' <summary>Shows the dialog modally over the window hwnd; Cancel leaves an empty collection.</summary>
        Public Sub InvokeDialog(hwnd As Integer)
            Using dialog As New PickerDialog(Me)
                Dim owner As IWin32Window = If(hwnd = 0, Nothing, Control.FromHandle(New IntPtr(hwnd)))
                If dialog.ShowDialog(owner) = DialogResult.OK Then
                    ADObjectsColl = New ADObjectColl(dialog.Picked)
                Else
                    ADObjectsColl = New ADObjectColl(New ADObjectInfo() {})
                End If
            End Using
        End Sub

        ''' <summary>The LDAP filter for the object kinds the flags ask for (users when none is named).</summary>
        Friend Function ClassFilter() As String
            Dim uplevel = UplevelFilterFlags_Both Or UplevelFilterFlags_Mixed Or UplevelFilterFlags_Native
            Dim kinds As New List(Of String)
            If (uplevel And UplevelUsers) <> 0 OrElse (DownLevelFilterFlags And DownlevelUsers) <> 0 Then kinds.Add("(&(objectCategory=person)(objectClass=user))")
            If (uplevel And UplevelGroups) <> 0 OrElse (DownLevelFilterFlags And DownlevelGroups) <> 0 Then kinds.Add("(objectClass=group)")
            If (uplevel And UplevelContacts) <> 0 Then kinds.Add("(objectClass=contact)")
            If (uplevel And UplevelComputers) <> 0 OrElse (DownLevelFilterFlags And DownlevelComputers) <> 0 Then kinds.Add("(objectClass=computer)")
            If kinds.Count = 0 Then kinds.Add("(&(objectCategory=person)(objectClass=user))")
            Return "(|" & String.Concat(kinds) & ")"
        End Function

        ''' <summary>The objects of those kinds in the domain whose name, account name or UPN starts with text.</summary>
        Friend Function Search(text As String) As List(Of ADObjectInfo)
            Dim found As New List(Of ADObjectInfo)
            Dim namingContext As String
            Using rootDse As New DirectoryEntry("LDAP://RootDSE")
                namingContext = CStr(rootDse.Properties("defaultNamingContext").Value)
            End Using
            Dim prefix = EscapeFilterValue(If(text, "").Trim()) & "*"
            Using root As New DirectoryEntry("LDAP://" & namingContext),
                  searcher As New DirectorySearcher(root)
                searcher.Filter = $"(&{ClassFilter()}(|(name={prefix})(sAMAccountName={prefix})(userPrincipalName={prefix})))"
                searcher.PropertiesToLoad.AddRange({"name", "objectClass", "distinguishedName", "userPrincipalName"})
                For Each result As SearchResult In searcher.FindAll()
                    Dim classes = result.Properties("objectClass")
                    found.Add(New ADObjectInfo With {
                        .Name = CStr(result.Properties("name")(0)),
                        .Class = CStr(classes(classes.Count - 1)),
                        .ADPath = "LDAP://" & CStr(result.Properties("distinguishedName")(0)),
                        .UPN = If(result.Properties("userPrincipalName").Count > 0, CStr(result.Properties("userPrincipalName")(0)), "")})
                Next
            End Using
            found.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.CurrentCultureIgnoreCase))
            Return found
        End Function

        Private Shared Function EscapeFilterValue(value As String) As String
            Dim escaped As New System.Text.StringBuilder
            For Each c In value
                If "*()\".IndexOf(c) >= 0 OrElse c = ChrW(0) Then escaped.Append("\" & AscW(c).ToString("x2")) Else escaped.Append(c)
            Next
            Return escaped.ToString()
        End Function
    End Class

    ''' <summary>The picker's window: a name box, Find Now, the matching objects, OK and Cancel.</summary>
    Public Class PickerDialog
        Inherits Form

        Private ReadOnly _picker As ADObjectPicker
        Public ReadOnly NameBox As New TextBox With {.Dock = DockStyle.Fill}
        Public ReadOnly FindNow As New Button With {.Text = "Find Now", .Dock = DockStyle.Right}
        Public ReadOnly Results As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Public ReadOnly OKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Private ReadOnly _cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

        Friend Sub New(picker As ADObjectPicker)
            _picker = picker
            Text = "Select Objects"
            Size = New Size(560, 420)
            StartPosition = FormStartPosition.CenterParent
            Results.MultiSelect = (picker.InitInfo_OptionFlags And &H1) <> 0
            Results.Columns.Add("Name", 180)
            Results.Columns.Add("Type", 80)
            Results.Columns.Add("User logon name", 260)
            Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 28, .Padding = New Padding(4)}
            top.Controls.Add(NameBox)
            top.Controls.Add(FindNow)
            top.Controls.Add(New Label With {.Text = "Name starts with:", .Dock = DockStyle.Left, .Width = 110, .TextAlign = ContentAlignment.MiddleLeft})
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            buttons.Controls.AddRange({_cancel, OKButton})
            Controls.Add(Results)
            Controls.Add(top)
            Controls.Add(buttons)
            AcceptButton = OKButton
            CancelButton = _cancel
            AddHandler FindNow.Click, Sub() Find()
            AddHandler Load, Sub() Find()
        End Sub

        ''' <summary>Lists the objects whose names start with the text in the name box.</summary>
        Public Sub Find()
            Results.Items.Clear()
            Try
                For Each info In _picker.Search(NameBox.Text)
                    Results.Items.Add(New ListViewItem({info.Name, info.Class, info.UPN}) With {.Tag = info})
                Next
            Catch ex As Exception
                MessageBox.Show(Me, "The directory could not be searched." & vbNewLine & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Friend ReadOnly Property Picked As IEnumerable(Of ADObjectInfo)
            Get
                Dim items As New List(Of ADObjectInfo)
                For Each row As ListViewItem In Results.SelectedItems
                    items.Add(CType(row.Tag, ADObjectInfo))
                Next
                Return items
            End Get
        End Property
    End Class

End Namespace
