' Wraps one role identifier and forwards membership queries and changes for it to a connection
' captured at construction, either the singleton's or one passed in. Display names and role ids
' convert through two mirrored lookup tables. Overloads that take an account and a domain first
' resolve the user to its directory path with User.LoadBasic, then forward that path.
Imports System.DirectoryServices
Imports System.Security.Principal
Public Class Role


    'Keep a local copy of the Auth Connection for performance 
    Private _connection As AbstractConnection


#Region "Constructors"

    ''' <summary>
    ''' RoleId keeps the default value of Roles.
    ''' </summary>
    Public Sub New()
        _connection = Singleton.Instance().Connection
    End Sub

    Public Sub New(role As Roles)
        _RoleId = role
        _connection = Singleton.Instance().Connection
    End Sub
    ''' <summary>
    ''' Construct a new Role object using the displayable role name as shown in ADAC
    ''' </summary>
    Public Sub New(roleName As String)
        ' The name must match exactly, including case; an unknown name gives Roles.None.
        _RoleId = RoleNameToId(roleName)
        _connection = Singleton.Instance().Connection
    End Sub

    ''' <summary>
    ''' Construct a new Role object using the displayable role name as shown in ADAC
    ''' </summary>
    Public Sub New(roleName As String, connection As AbstractConnection)
        ' Only this overload checks its connection; the others always take the singleton's.
        If connection Is Nothing Then
            Throw New ArgumentNullException(NameOf(connection))
        End If
        _RoleId = RoleNameToId(roleName)
        _connection = connection
    End Sub


#End Region


#Region "Base properties"

    ''' <summary>
    ''' Set only by the constructors and exposed read-only through RoleId.
    ''' </summary>
    Private _RoleId As Roles
    Public ReadOnly Property RoleId() As Roles
        Get
            Return Me._RoleId
        End Get
    End Property

#End Region '"Base Properties"


#Region "Interface"

    ''' <summary>
    ''' Any id outside the six listed maps to "None".
    ''' </summary>
    Public Shared Function RoleIdToName(roleId As Roles) As String
        Select Case roleId
            Case Roles.Administrators
                Return "Administrators"
            Case Roles.Operators
                Return "Operators"
            Case Roles.RADIUS
                Return "RADIUS Users"
            Case Roles.ADpassThrough
                Return "AD Passthrough Users"
            Case Roles.PSM
                Return "PSM Users"
            Case Roles.PSMExclusion
                Return "PSM Exclusion"
            Case Else
                Return "None"
        End Select
    End Function
    ''' <summary>
    ''' The mirror of RoleIdToName: each of the six names round-trips to the same id. Any other
    ''' text, including "None", gives Roles.None.
    ''' </summary>
    Public Shared Function RoleNameToId(roleName As String) As Roles
        Select Case roleName
            Case "Administrators"
                Return Roles.Administrators
            Case "Operators"
                Return Roles.Operators
            Case "RADIUS Users"
                Return Roles.RADIUS
            Case "AD Passthrough Users"
                Return Roles.ADpassThrough
            Case "PSM Users"
                Return Roles.PSM
            Case "PSM Exclusion"
                Return Roles.PSMExclusion
            Case Else
                Return Roles.None
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return RoleIdToName(_RoleId)
    End Function

    Public Function GetUserEmailDetails() As List(Of Tuple(Of String, String, String, String, String))
        Return _connection.GetUserEmailDetailsInRole(Me.RoleId)
    End Function

    Public Function GetEmailAddresses() As List(Of String)
        Return _connection.GetEmailAddressesInRole(Me.RoleId)
    End Function

    Public Function GetUserDetails() As List(Of Tuple(Of String, String, String, String, String))
        Return _connection.GetUserDetailsInRole(Me.RoleId)
    End Function

    Public Function GetDistinguishedNames() As List(Of String)
        Return _connection.GetDistinguishedNamesInRole(Me.RoleId)
    End Function

    Public Function IsContextInRole() As Boolean

        Return _connection.CurrentContextHasRoleRights(Me.RoleId)

    End Function

    Public Function IsDirectPathInRole(ByVal DirectPath As String) As Boolean

        ' An empty or Nothing path returns False without contacting the connection.
        If String.IsNullOrEmpty(DirectPath) Then
            Return False
        Else
            Return _connection.IsDirectPathInRole(DirectPath, Me.RoleId)
        End If

    End Function

    ''' <summary>
    ''' Builds a "domain\account" name and loads the user's basic properties to obtain its
    ''' DirectPath, then checks that path. The User is disposed afterwards.
    ''' </summary>
    Public Function IsUserInRole(accountName As String, domainName As String) As Boolean
        Using roleUser = New User($"{domainName}\{accountName}")
            roleUser.LoadBasic()
            Return IsDirectPathInRole(roleUser.DirectPath)
        End Using
    End Function

    ''' <summary>
    ''' Resolves the account the same way as IsUserInRole before adding its path to this role.
    ''' </summary>
    Public Sub AddUser(accountName As String, domainName As String)
        Using roleUser = New User($"{domainName}\{accountName}")
            roleUser.LoadBasic()
            _connection.AddAccountToRole(roleUser.DirectPath, _RoleId)
        End Using
    End Sub

    ''' <summary>
    ''' The path goes to the connection without any check here.
    ''' </summary>
    Public Sub AddUser(directPath As String)
        _connection.AddAccountToRole(directPath, _RoleId)
    End Sub

    ''' <summary>
    ''' Resolves the account as AddUser does, then removes its path from this role.
    ''' </summary>
    Public Sub RemoveUser(accountName As String, domainName As String)
        Using roleUser = New User($"{domainName}\{accountName}")
            roleUser.LoadBasic()
            _connection.RemoveAccountFromRole(roleUser.DirectPath, _RoleId)
        End Using
    End Sub

    Public Sub RemoveUser(directPath As String)
        _connection.RemoveAccountFromRole(directPath, _RoleId)
    End Sub

#End Region

End Class
