''' <summary>
''' Numbers icons for nodes and actions: None is -1, and each following member without a value takes
''' the next number, so Folder is 0, as the trailing comments show, up to PINphrase at 26; the later
''' names are aliases sharing those numbers, for example FenrirexRoot equals BlueBuilding, 15.
''' </summary>
Public Enum IconTypes' As Integer
	None = -1
	Folder'           = 0
	FolderRefresh'    = 1
	FolderOU'         = 2
	Domain'           = 3
	DomainRoot'       = 4
	User'             = 5
	UserDisabled'     = 6
	UserExpired'      = 7
	Enable'           = 8
	Disable'          = 9
	Refresh'          = 10
	AddUser'          = 11
	Search'           = 12
	SearchClear'      = 13
	SMS'              = 14
	BlueBuilding'     = 15
	Server'           = 16
	TwoServers'       = 17
	Lic'              = 18
	DirectoryConfig'  = 19
	Roles'            = 20
	Password'         = 21
	Certificate'      = 22
    YubiKey = 23
    PINgrid = 24
    PINpass = 25
    PINphrase = 26
    ' The nodes' and actions' names for icons of the list above.
    FenrirexRoot = BlueBuilding
    ADForest = DomainRoot
    ADDomain = Domain
    FolderOpen = FolderRefresh
    Realm = TwoServers
    DirectoryWizard = DirectoryConfig
    FenrirexFavicon = Lic
    FenrirexAction = Password
End Enum
