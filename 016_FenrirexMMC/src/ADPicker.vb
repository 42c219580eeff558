Imports Fenrirex

' **************************************************************************
' class for storing selected items in ADPicker
' **************************************************************************
Public Class ADPickerItem
    ''' <summary>
    ''' Each field is copied from one object picker result every time ShowDialog runs.
    ''' </summary>
    Private _ADPath As String
    Private _ADClass As String
    Private _Name As String
    Private _UPN As String

    Public Property ADPath() As String
        Get
            Return _ADPath
        End Get
        Set(ByVal Value As String)
            _ADPath = Value
        End Set
    End Property
    ' ADClass - class name of selected object
    Public Property ADClass() As String
        Get
            Return _ADClass
        End Get
        Set(ByVal Value As String)
            _ADClass = Value
        End Set
    End Property
    ' Name - name of selected object
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ' UPN - UPN of selected object (if there is one)
    Public Property UPN() As String
        Get
            Return _UPN
        End Get
        Set(ByVal Value As String)
            _UPN = Value
        End Set
    End Property

End Class

' **************************************************************************
' Class encapsulates calling Microsoft's Active Directory Object Selection
' feature
' **************************************************************************
Public Class Picker
    Implements IDisposable

    ''' <summary>
    ''' Wrapped COM picker, created in the constructor. Every property reads or writes it
    ''' directly, so they fail once Dispose has set it to Nothing.
    ''' </summary>
    Private ADObjectPicker As ADObjectSelect2Lib.ADObjectPicker
    ''' <summary>
    ''' Holds ADPickerItem objects. Items returns this same list, so a caller's reference is
    ''' emptied and refilled on the next ShowDialog.
    ''' </summary>
    Private ADObjectsColl As Collections.ArrayList

#Region "enums"

    ' Flags that describe how to interpret the "scope" values
    ' passed to IDsObjectPickerName(s).InvokeDialog
    Public Enum DSOP_SCOPE As Integer
        ''' <summary>
        ''' Each value is a single bit, so flags are combined with Or before being assigned.
        ''' </summary>
        STARTING_SCOPE = 1
        WANT_PROVIDER_WINNT = 2
        WANT_PROVIDER_LDAP = 4
        WANT_PROVIDER_GC = 8
        WANT_SID_PATH = 16
        WANT_DOWNLEVEL_BUILTIN_PATH = 32
        DEFAULT_FILTER_USERS = 64
        DEFAULT_FILTER_GROUPS = 128
        DEFAULT_FILTER_COMPUTERS = 256
        DEFAULT_FILTER_CONTACTS = 512
    End Enum

    ' Flags for describing the types of scope nodes
    ' DSOP_SCOPE_TYPE describes the type of scope nodes that
    ' IDsObjectPicker(s).InvokeDialog creates.  InitInfo structures
    ' reference these flags to specify the types of scope nodes they
    ' want.
    Public Enum DSOP_SCOPE_TYPE As Integer
        ''' <summary>
        ''' Single-bit values, combined with Or to request several kinds of scope node at once.
        ''' </summary>
        TARGET_COMPUTER = 1                           ' scope node describing the computer
        UPLEVEL_JOINED_DOMAIN = 2                ' scope node describing the computer's joined domain, if its a Windows 2000 or higher domain
        DOWNLEVEL_JOINED_DOMAIN = 4              ' scope node describing the computer's joined domain, if its a Windows NT 4.0 or earlier domain
        ENTERPRISE_DOMAIN = 8                         ' scope node for the computer's enterprise domain
        GLOBAL_CATALOG = 16                             ' scope node describing the enterprise global catalog
        EXTERNAL_UPLEVEL_DOMAIN = 32             ' scope node describing a trusted Windows 2000 or higher domain
        EXTERNAL_DOWNLEVEL_DOMAIN = 64         ' scope node describing a trusted Windows NT 4.0 or earlier domain (or a domain that is not Windows 2000 or higher)
        WORKGROUP = 128                                   ' scope node describing a computers workgroup
        USER_ENTERED_UPLEVEL_SCOPE = 256    ' scope node describing a Windows 2000 or higher domain, entered by the user
        USER_ENTERED_DOWNLEVEL_SCOPE = 512  ' scope node describing a domain-like object (a Windows NT 4.0 or earlier domain) entered by the user
    End Enum

    Public Enum DSOP_OPTIONS As Integer
        ''' <summary>
        ''' Without MULTISELECT the dialog returns at most one object.
        ''' </summary>
        MULTISELECT = 1                     ' multiple objects can be selected
        SKIP_TARGET_COMPUTER_DC_CHECK = 2   ' skip check for whether specified target computer is a domain controller
    End Enum

    ' These flags are used to filter objects of downlevel or mixed mode
    ' scope, i.e. up-level objects as well as down-level objects.
    Public Enum DSOP_DOWNLEVEL_FILTER As Integer
        ''' <summary>
        ''' Bit flags combined with Or. The value passes unchanged to the picker's
        ''' DownLevelFilterFlags.
        ''' </summary>
        USERS = &H1
        LOCAL_GROUPS = &H2
        GLOBAL_GROUPS = &H4
        COMPUTERS = &H8
        WORLD = &H10
        AUTHENTICATED_USER = &H20
        ANONYMOUS = &H40
        BATCH = &H80
        CREATOR_OWNER = &H100
        CREATOR_GROUP = &H200
        DIALUP = &H400
        INTERACTIVE = &H800
        NETWORK = &H1000
        SERVICE = &H2000
        SYSTEM = &H4000
        EXCLUDE_BUILTIN_GROUPS = &H8000
        TERMINAL_SERVER = &H10000
        ALL_WELLKNOWN_SIDS = &H20000
        LOCAL_SERVICE = &H40000
        NETWORK_SERVICE = &H80000
        REMOTE_LOGON = &H100000
    End Enum

    ' These flags are used to filter objects of up-level scope.
    Public Enum DSOP_UPLEVEL_FILTER As Integer
        ''' <summary>
        ''' Bit flags combined with Or. The same values serve the Both, MixedMode and NativeMode
        ''' filter properties.
        ''' </summary>
        INCLUDE_ADVANCED_VIEW = &H1
        USERS = &H2
        BUILTIN_GROUPS = &H4
        WELL_KNOWN_PRINCIPALS = &H8
        UNIVERSAL_GROUPS_DL = &H10
        UNIVERSAL_GROUPS_SE = &H20
        GLOBAL_GROUPS_DL = &H40
        GLOBAL_GROUPS_SE = &H80
        DOMAIN_LOCAL_GROUPS_DL = &H100
        DOMAIN_LOCAL_GROUPS_SE = &H200
        CONTACTS = &H400
        COMPUTERS = &H800
    End Enum
#End Region

#Region "Properties"
    ' Name of computer whose scopes should be enumerated for IDsObjectPicker(s).
    ' If its value is NULL, object picker enumerates scopes relative
    ' to the current system.
    ' Computer names must begin with "\\", e.g. \\Computer
    Public Property ComputerName() As String
        Get
            ' Passed straight to the COM object. The "\\" prefix is not checked here.
            Return ADObjectPicker.ComputerName
        End Get
        Set(ByVal Value As String)
            ADObjectPicker.ComputerName = Value
        End Set
    End Property

    ' Flags for filtering down-level objects, i.e. elements of non-W2K scope
    Public Property NTObjectTypeFilter() As DSOP_DOWNLEVEL_FILTER
        Get
            ' A combination of flags comes back as one integer value that need not match any
            ' single enum member.
            Return CType(ADObjectPicker.DownLevelFilterFlags, DSOP_DOWNLEVEL_FILTER)
        End Get
        Set(ByVal Value As DSOP_DOWNLEVEL_FILTER)
            ADObjectPicker.DownLevelFilterFlags = Value
        End Set
    End Property

    ' Initial options for the object picker dialog
    Public Property InitialOptions() As DSOP_OPTIONS
        Get
            Return CType(ADObjectPicker.InitInfo_OptionFlags, DSOP_OPTIONS)
        End Get
        Set(ByVal Value As DSOP_OPTIONS)
            ADObjectPicker.InitInfo_OptionFlags = Value
        End Set
    End Property

    ' Flags for initializing scope nodes
    Public Property ResultType() As DSOP_SCOPE
        Get
            Return CType(ADObjectPicker.ScopeFlags, DSOP_SCOPE)
        End Get
        Set(ByVal Value As DSOP_SCOPE)
            ADObjectPicker.ScopeFlags = Value
        End Set
    End Property

    ' The type of scope objects
    Public Overloads Property DirectorySearchScope() As DSOP_SCOPE_TYPE
        Get
            Return CType(ADObjectPicker.ScopeTypeFlags, DSOP_SCOPE_TYPE)
        End Get
        Set(ByVal Value As DSOP_SCOPE_TYPE)
            ADObjectPicker.ScopeTypeFlags = Value
        End Set
    End Property

    ' Flags for filtering up-level objects, i.e. elements of W2K or higher scope
    Public Property ADObjectTypeFilter_Both() As DSOP_UPLEVEL_FILTER
        Get
            Return CType(ADObjectPicker.UplevelFilterFlags_Both, DSOP_UPLEVEL_FILTER)
        End Get
        Set(ByVal Value As DSOP_UPLEVEL_FILTER)
            ADObjectPicker.UplevelFilterFlags_Both = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets UplevelFilterFlags_Mixed on the picker, separately from the Both and NativeMode
    ''' filters.
    ''' </summary>
    Public Property ADObjectTypeFilter_MixedMode() As DSOP_UPLEVEL_FILTER
        Get
            Return CType(ADObjectPicker.UplevelFilterFlags_Mixed, DSOP_UPLEVEL_FILTER)
        End Get
        Set(ByVal Value As DSOP_UPLEVEL_FILTER)
            ADObjectPicker.UplevelFilterFlags_Mixed = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets UplevelFilterFlags_Native on the picker, separately from the Both and MixedMode
    ''' filters.
    ''' </summary>
    Public Property ADObjectTypeFilter_NativeMode() As DSOP_UPLEVEL_FILTER
        Get
            Return CType(ADObjectPicker.UplevelFilterFlags_Native, DSOP_UPLEVEL_FILTER)
        End Get
        Set(ByVal Value As DSOP_UPLEVEL_FILTER)
            ADObjectPicker.UplevelFilterFlags_Native = Value
        End Set
    End Property

    ' Collection of objects selected by the end-user
    Public ReadOnly Property Items() As ArrayList
        Get
            ' Empty until ShowDialog has run at least once.
            Return ADObjectsColl
        End Get
    End Property
#End Region

    ' Constructor
    Public Sub New()
        ' Any failure creating the COM object, typically an unregistered library, becomes the
        ' ApplicationException below. The original exception is not attached.
        Try
            ADObjectPicker = New ADObjectSelect2Lib.ADObjectPicker
        Catch ex As Exception
            Throw New ApplicationException("Unable to load the Active Directory picker window." & vbNewLine & "Ensure that ObjADSelect.dll is correctly registered using regsvr32.")
        End Try
        ' Only reached when the picker loaded, so a constructed Picker always has both members
        ' set.
        ADObjectsColl = New ArrayList
    End Sub

    ' *************************************************************************
    ' Invoke Microsoft's accompanying Active Directory Object Selection
    ' dialog
    ' *************************************************************************
    Public Sub ShowDialog(ByVal CallingFormHandle As Integer)
        Dim item As ADObjectSelect2Lib.IADObjectInfo
        Dim obj As ADPickerItem

        ' Cleared first so Items holds only the picks from this call.
        ADObjectsColl.Clear()

        ' The handle is the owner window for the modal dialog. The call returns once the
        ' dialog closes.
        ADObjectPicker.InvokeDialog(CallingFormHandle)

        ' Each result is copied into an ADPickerItem, so callers never hold the COM result
        ' objects.
        For Each item In CType(ADObjectPicker.ADObjectsColl, ADObjectSelect2Lib.IADObjectColl)
            obj = New ADPickerItem
            obj.ADClass = item.Class
            obj.ADPath = item.ADPath
            obj.Name = item.Name
            obj.UPN = item.UPN
            ADObjectsColl.Add(obj)
        Next
    End Sub

    ' *************************************************************************
    ' Implements IDispose to perform any cleanup required
    ' *************************************************************************
    Private Sub Dispose() Implements System.IDisposable.Dispose
        ' release COM object
        ADObjectPicker = Nothing
    End Sub

End Class
