' Holds one user's protected profile values (failed-login dates, mobile number, devices,
' credentials, seeds, emergency-override settings, push and OATH login records) and converts them
' to and from an encrypted XML string. The constructor decrypts the stored blob with
' XmlCommon.DecryptXML and parses it with ConvertXMLtoProperties, writing fields directly so
' loading does not set Modified. After that, each property setter sets Modified only when the new
' value differs from the stored one. A caller can check Modified before saving through
' GetXMLdataEncrypted, which rebuilds the XML with GetXmlData and encrypts it with the first key
' passed to the constructor.
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports Fenrirex.Core.Models
Imports Fenrirex.Push
Imports Fenrirex.Core.Models.Fido2

Friend Class XmlBlobCoreUserProtected
    Private _badLogins() As Date
    Private _mobileNumber As String
    ''' <summary>
    ''' Filled only when parsing older blobs; GetXmlData writes no TokenIDs element, so these values
    ''' live only in memory and are dropped on the next save.
    ''' </summary>
    <Obsolete("The tokenIDs property is deprecated from schema v9 and higher. Use Devices property.")>
    Private _tokenIDs() As String
    Private _devices As List(Of Device)
    Private _credentials As List(Of Models.Credential)
    Private _keySetupParameters As KeySetupParameters
    Private _credentialOptions As CredentialOptions
    Private _userSeed As String
    Private _userSalt As String
    <Obsolete("This method is deprecated. Exists for upgrades from 4.1 only")>
    Private _requireRemoteSeed As Boolean
    Private _encryptedADpassword As String
    Private _passwordLengthAD As Integer
    Private _radiusAccessChallengeSet As Date
    Private _emergencyOverrideEnabled As Boolean
    Private _emergencyOverrideExpiryMethod As Integer
    Private _emergencyOverrideUseADpassword As Boolean
    Private _emergencyOverrideCode As String
    Private _emergencyOverrideSet As Date
    Private _emergencyOverrideUses As Integer
    ''' <summary>
    ''' The first entry of the constructor's key list; GetXMLdataEncrypted always encrypts with it,
    ''' whichever key decrypted the blob.
    ''' </summary>
    Private _key As String
    Private _requireBiometricSeed As Boolean
    Private _pushLastLogins() As String
    Private _pushDeclinedLogins() As DateTimeOffset
    Private _oathLastLogins() As Long

    ''' <summary>
    ''' TypeNameHandling.Auto makes Json.NET emit a $type marker only where an object's runtime type
    ''' differs from its declared type, so subclasses of Credential in the list keep their concrete
    ''' type.
    ''' </summary>
    Private _jsonSerializerAddTypeNames As JsonSerializerSettings = New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Auto}

    Public Property Modified As Boolean

    Public Property BadLogins As Date()
        Get
            Return _badLogins
        End Get
        Set
            ' A Nothing value is stored as an empty array, so the getter returns Nothing only when
            ' no BadLogins list was parsed or assigned.
            If Common.IsArraySame(Value, _badLogins) = False Then
                If Value Is Nothing Then
                    Dim dateList As New List(Of Date)
                    _badLogins = dateList.ToArray
                Else
                    _badLogins = Value
                End If
                _Modified = True
            End If
        End Set
    End Property

    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set(value As String)
            ' VB string <> treats Nothing and "" as equal, so assigning "" over Nothing does not
            ' set Modified; the other string setters behave the same way.
            If value <> _mobileNumber Then
                _mobileNumber = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only: the only way to fill it is the XML parse, and GetXmlData never writes it back.
    ''' </summary>
    <Obsolete("The TokenIDs property is deprecated from schema v9 and higher. Use Devices property.")>
    Public ReadOnly Property TokenIDs As String()
        Get
            Return _tokenIDs
        End Get
    End Property

    Public Property Devices As List(Of Device)
        Get
            ' The empty list returned here is not stored, so items added to it are lost unless the
            ' list is assigned back through the setter.
            If _devices Is Nothing Then
                Return New List(Of Device)
            Else
                Return _devices
            End If
        End Get
        Set(value As List(Of Device))
            ' Nothing is normalised to an empty list and always counts as a change, even if the
            ' stored list was already empty.
            If value Is Nothing Then
                _devices = New List(Of Device)
                _Modified = True
                Return
            End If

            ' Passing back the same list instance always sets Modified, so a list edited in place
            ' through the getter and reassigned is saved even though a comparison would find it
            ' equal to itself.
            If value Is _devices OrElse Common.IsArraySame(value, _devices) = False Then
                _devices = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property Credentials As List(Of Models.Credential)
        Get
            If _credentials Is Nothing Then
                Return New List(Of Models.Credential)
            Else
                Return _credentials
            End If
        End Get
        Set(value As List(Of Models.Credential))
            ' Same normalisation as Devices, but here the same list instance is only marked
            ' modified if Common.IsArraySame reports a difference.
            If value Is Nothing Then
                _credentials = New List(Of Models.Credential)
                _Modified = True
                Return
            End If

            If Common.IsArraySame(value, _credentials) = False Then
                _credentials = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property KeySetupParameters As KeySetupParameters
        Get
            Return _keySetupParameters
        End Get
        Set(value As KeySetupParameters)
            ' Object.Equals handles Nothing on either side and otherwise uses the type's own
            ' Equals, so what counts as a change depends on KeySetupParameters.
            If Not Object.Equals(value, _keySetupParameters) Then
                _keySetupParameters = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property CredentialOptions As CredentialOptions
        Get
            Return _credentialOptions
        End Get
        Set(value As CredentialOptions)
            If Not Object.Equals(value, _credentialOptions) Then
                _credentialOptions = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property UserSeed As String
        Get
            Return _userSeed
        End Get
        Set(value As String)
            If value <> _userSeed Then
                _userSeed = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property UserSalt As String
        Get
            Return _userSalt
        End Get
        Set(value As String)
            If value <> _userSalt Then
                _userSalt = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only: filled from either RequireRemoteSeed or EnableRemoteSeed during parsing and never
    ''' written by GetXmlData.
    ''' </summary>
    <Obsolete("This method is deprecated. Exists for upgrades from 4.1 only")>
    Public ReadOnly Property RequireRemoteSeed As Boolean
        Get
            Return _requireRemoteSeed
        End Get
    End Property

    ''' <summary>
    ''' Backed by the EncryptedADpassword XML element; the property name differs from the element
    ''' name.
    ''' </summary>
    Public Property OnlineVaultAdPassword As String
        Get
            Return _encryptedADpassword
        End Get
        Set(value As String)
            If value <> _encryptedADpassword Then
                _encryptedADpassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusAccessChallengeSet As Date
        Get
            Return _radiusAccessChallengeSet
        End Get
        Set(value As Date)
            ' Date.Compare compares ticks only and ignores Kind, so the same clock time marked
            ' Local and Utc counts as unchanged.
            If Date.Compare(value, _radiusAccessChallengeSet) <> 0 Then
                _radiusAccessChallengeSet = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PasswordLengthAD As Integer
        Get
            Return _passwordLengthAD
        End Get
        Set(value As Integer)
            If _passwordLengthAD <> value Then
                _passwordLengthAD = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideEnabled As Boolean
        Get
            Return _emergencyOverrideEnabled
        End Get
        Set(value As Boolean)
            If value <> _emergencyOverrideEnabled Then
                _emergencyOverrideEnabled = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideExpiryMethod As Integer
        Get
            Return _emergencyOverrideExpiryMethod
        End Get
        Set(value As Integer)
            If value <> _emergencyOverrideExpiryMethod Then
                _emergencyOverrideExpiryMethod = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideUseADpassword As Boolean
        Get
            Return _emergencyOverrideUseADpassword
        End Get
        Set(value As Boolean)
            If value <> _emergencyOverrideUseADpassword Then
                _emergencyOverrideUseADpassword = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideCode As String
        Get
            Return _emergencyOverrideCode
        End Get
        Set(value As String)
            If value <> _emergencyOverrideCode Then
                _emergencyOverrideCode = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideSet As Date
        Get
            Return _emergencyOverrideSet
        End Get
        Set(value As Date)
            If Date.Compare(value, _emergencyOverrideSet) <> 0 Then
                _emergencyOverrideSet = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property EmergencyOverrideUses As Integer
        Get
            Return _emergencyOverrideUses
        End Get
        Set(value As Integer)
            If value <> _emergencyOverrideUses Then
                _emergencyOverrideUses = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RequireBiometricSeed As Boolean
        Get
            Return _requireBiometricSeed
        End Get
        Set(value As Boolean)
            If value <> _requireBiometricSeed Then
                _requireBiometricSeed = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PushLastLogins As String()
        Get
            Return _pushLastLogins
        End Get
        Set(value As String())
            If Common.IsArraySame(value, _pushLastLogins) = False Then
                _pushLastLogins = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property PushDeclinedLogins As DateTimeOffset()
        Get
            Return _pushDeclinedLogins
        End Get
        Set(value As DateTimeOffset())
            If Common.IsArraySame(value, _pushDeclinedLogins) = False Then
                _pushDeclinedLogins = value
                _Modified = True
            End If
        End Set
    End Property
    Public Property OathLastLogins As Long()
        Get
            Return _oathLastLogins
        End Get
        Set(value As Long())
            If Common.IsArraySame(value, _oathLastLogins) = False Then
                _oathLastLogins = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the object from a stored blob; keys may be Nothing or empty, in which case _key stays
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByVal keys As List(Of String))
        If keys IsNot Nothing AndAlso keys.Count > 0 Then
            _key = keys(0)
        End If
        ' An empty or missing blob means a new profile: fields keep their defaults and Modified is
        ' set so the first save writes it out.
        If String.IsNullOrEmpty(XMLdata) Then
            _Modified = True
            Return
        End If
        Dim nKeyID As Integer
        ' DecryptXML reports through nKeyID which entry of keys decrypted the blob.
        Dim XMLstring As String = XmlCommon.DecryptXML(XMLdata, keys, nKeyID)
        ConvertXMLtoProperties(XMLstring)
        ' A key index above zero means the blob was not decrypted with keys(0); setting Modified
        ' lets the next save write it again under keys(0), which GetXMLdataEncrypted uses.
        If nKeyID > 0 Then
            _Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Serialises the current fields and encrypts them with _key; the blob is rebuilt from scratch
    ''' each time.
    ''' </summary>
    Public Function GetXMLdataEncrypted() As String
        Return XmlCommon.EncryptXML(GetXmlData, _key)
    End Function

    ''' <summary>
    ''' Writes every persisted field as a child of one root element with no indentation. The reader
    ''' finds each element with a // XPath search, so element order here is free to change.
    ''' </summary>
    Public Function GetXmlData() As String
        Try
            Using sw As New StringWriter
                Using xw As New XmlTextWriter(sw)
                    xw.Formatting = System.Xml.Formatting.None
                    xw.WriteStartDocument()
                    ' The root element name is not checked when parsing, since every lookup
                    ' searches the whole document.
                    xw.WriteStartElement("FenrirexLDAP")

                    ' Dates are converted to strings one by one; ConvertXMLtoProperties reads them
                    ' back as child elements named BadLogins under a BadLogins parent.
                    Dim badLoginstrings As New List(Of String)
                    If _badLogins IsNot Nothing Then
                        For Each dateValue As Date In _badLogins
                            badLoginstrings.Add(Common.GetStringFromDate(dateValue, True))
                        Next
                    End If
                    XmlCommon.WriteXMLElement(xw, "BadLogins", badLoginstrings.ToArray)

                    XmlCommon.WriteXMLElement(xw, "MobileNumber", _mobileNumber)
                    ' Devices and the three lines after it store a JSON string as the element
                    ' text, so Nothing serialises to the JSON null literal.
                    XmlCommon.WriteXMLElement(xw, "Devices", Newtonsoft.Json.JsonConvert.SerializeObject(_devices))
                    ' This must match the TypeNameHandling used when reading Credentials.
                    XmlCommon.WriteXMLElement(xw, "Credentials", Newtonsoft.Json.JsonConvert.SerializeObject(_credentials, _jsonSerializerAddTypeNames))
                    ' KeySetupParameters and CredentialOptions use default Json.NET settings, so
                    ' no type names are written for them.
                    XmlCommon.WriteXMLElement(xw, "KeySetupParameters", Newtonsoft.Json.JsonConvert.SerializeObject(_keySetupParameters))
                    XmlCommon.WriteXMLElement(xw, "CredentialOptions", Newtonsoft.Json.JsonConvert.SerializeObject(_credentialOptions))

                    XmlCommon.WriteXMLElement(xw, "UserSeed", _userSeed)
                    XmlCommon.WriteXMLElement(xw, "UserSalt", _userSalt)
                    XmlCommon.WriteXMLElement(xw, "EncryptedADpassword", _encryptedADpassword)
                    XmlCommon.WriteXMLElement(xw, "PasswordLengthAD", _passwordLengthAD)
                    ' Both Date fields and each BadLogins entry go through
                    ' Common.GetStringFromDate with the same flag, and the reader parses them back
                    ' with Common.GetDateFromString.
                    XmlCommon.WriteXMLElement(xw, "RadiusAccessChallengeSet", Common.GetStringFromDate(_radiusAccessChallengeSet, True))
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideEnabled", _emergencyOverrideEnabled)
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideExpiryMethod", _emergencyOverrideExpiryMethod)
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideUseADpassword", _emergencyOverrideUseADpassword)
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideCode", _emergencyOverrideCode)
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideSet", Common.GetStringFromDate(_emergencyOverrideSet, True))
                    XmlCommon.WriteXMLElement(xw, "EmergencyOverrideUses", _emergencyOverrideUses)
                    XmlCommon.WriteXMLElement(xw, "RequireBiometricSeed", _requireBiometricSeed)
                    ' Push login strings are written as they are; the reader collects them from
                    ' PushLastLogins children.
                    XmlCommon.WriteXMLElement(xw, "PushLastLogins", _pushLastLogins)

                    ' Each offset is written with the UTC helper and read back with
                    ' Common.GetDateTimeOffsetUtcFromString, so values return as UTC offsets.
                    Dim pushDeclinedLogins As New List(Of String)
                    If _pushDeclinedLogins IsNot Nothing Then
                        For Each dateValue As DateTimeOffset In _pushDeclinedLogins
                            pushDeclinedLogins.Add(Common.GetUtcStringFromDateTimeOffset(dateValue, True))
                        Next
                    End If
                    XmlCommon.WriteXMLElement(xw, "PushDeclinedLogins", pushDeclinedLogins.ToArray)
                    XmlCommon.WriteXMLElement(xw, "OathLastLogins", _oathLastLogins)


                    ' The writer is flushed and closed before reading the StringWriter, so all
                    ' buffered output is in the returned string.
                    xw.WriteEndElement()
                    xw.WriteEndDocument()
                    xw.Flush()
                    xw.Close()

                    sw.Flush()
                    Return sw.ToString
                End Using
            End Using
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the original message.
            Throw New Exception(String.Format("An unexpected error occurred in GetXMLString. {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Fills the fields from decrypted XML. Only a load failure is thrown; each field is then read
    ''' in its own Try so one bad value does not stop the rest. On a read error string fields fall
    ''' back to empty, JSON fields to Nothing, and the remaining scalars keep the values they
    ''' already had.
    ''' </summary>
    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)

        Dim strReader As StringReader
        Dim xml As XmlDocument
        Try
            strReader = New StringReader(XMLString)
            xml = New XmlDocument
            xml.Load(strReader)
        Catch xmlex As Exception
            ' Malformed XML is the one parse error reported to the constructor's caller.
            Throw New ApplicationException("Error processing XML properties: " & xmlex.Message)
        End Try


        If xml IsNot Nothing Then
            Try
                ' A single unparsable date throws before the assignment, so the catch leaves
                ' _badLogins as it was and the whole list is dropped; with no matching nodes
                ' SelectNodes returns an empty list and the result is an empty array.
                Dim loginNodes As XmlNodeList = xml.SelectNodes("//BadLogins/BadLogins")
                If loginNodes IsNot Nothing Then
                    Dim badLoginsList As New List(Of Date)
                    If loginNodes.Count > 0 Then
                        For Each xNode As XmlNode In loginNodes
                            badLoginsList.Add(Common.GetDateFromString(xNode.InnerText))
                        Next
                    End If
                    _badLogins = badLoginsList.ToArray
                End If
            Catch ex As Exception
            End Try

            Try
                ' node() selects the element's first child, which for a text-only element is its
                ' text node; an empty element has no child, so the field becomes empty.
                Dim xnode As XmlNode = xml.SelectSingleNode("//MobileNumber/node()")
                If xnode IsNot Nothing Then
                    _mobileNumber = xnode.Value
                Else
                    _mobileNumber = String.Empty
                End If
            Catch ex As Exception
                _mobileNumber = String.Empty
            End Try


            Try
                'This is obselete and will no longer works, but we need to still be able to parse it so not to corrupt profiles    
                Dim tokenLoginNodes As XmlNodeList = xml.SelectNodes("//TokenIDs/TokenIDs")

                ' The same parent/child pattern as BadLogins, kept so older blobs still parse.
                If tokenLoginNodes IsNot Nothing Then
                    Dim tokenIDlist As New List(Of String)
                    If tokenLoginNodes.Count > 0 Then
                        For Each xNode As XmlNode In tokenLoginNodes
                            tokenIDlist.Add(xNode.InnerText)
                        Next
                    End If
                    _tokenIDs = tokenIDlist.ToArray
                End If
            Catch ex As Exception

            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//Devices/node()")
                If xnode IsNot Nothing Then
                    ' Unlike Credentials, no error handler is set: one unreadable device makes the
                    ' whole list Nothing, and the Devices getter then returns an empty list.
                    _devices = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Device))(xnode.Value)
                Else
                    _devices = Nothing
                End If
            Catch ex As Exception
                _devices = Nothing
            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//Credentials/node()")
                If xnode IsNot Nothing Then
                    ' This uses the same TypeNameHandling the writer used, so derived credential
                    ' types are restored. An entry that cannot be read is skipped, so the others
                    ' are kept and written back on the next save.
                    _credentials = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Models.Credential))(xnode.Value, New JsonSerializerSettings() With {.TypeNameHandling = _jsonSerializerAddTypeNames.TypeNameHandling, .Error = Sub(sender, e) e.ErrorContext.Handled = True})
                Else
                    _credentials = Nothing
                End If
            Catch ex As Exception
                _credentials = Nothing
            End Try

            ' KeySetupParameters and CredentialOptions follow the same rule: missing element or
            ' bad JSON leaves the field Nothing.
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//KeySetupParameters/node()")
                If xnode IsNot Nothing Then
                    _keySetupParameters = Newtonsoft.Json.JsonConvert.DeserializeObject(Of KeySetupParameters)(xnode.Value)
                Else
                    _keySetupParameters = Nothing
                End If
            Catch ex As Exception
                _keySetupParameters = Nothing
            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//CredentialOptions/node()")
                If xnode IsNot Nothing Then
                    _credentialOptions = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CredentialOptions)(xnode.Value)
                Else
                    _credentialOptions = Nothing
                End If
            Catch ex As Exception
                _credentialOptions = Nothing
            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//UserSeed/node()")
                If xnode IsNot Nothing Then
                    _userSeed = xnode.Value
                Else
                    _userSeed = String.Empty
                End If
            Catch ex As Exception
                _userSeed = String.Empty
            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//UserSalt/node()")
                If xnode IsNot Nothing Then
                    _userSalt = xnode.Value
                Else
                    _userSalt = String.Empty
                End If
            Catch ex As Exception
                _userSalt = String.Empty
            End Try

            Try
                ' Falls back to the EnableRemoteSeed element when RequireRemoteSeed is absent;
                ' CBool reads "True" or "False", and a value it cannot convert leaves the field
                ' False.
                Dim xnode As XmlNode = xml.SelectSingleNode("//RequireRemoteSeed/node()")
                If xnode IsNot Nothing Then
                    _requireRemoteSeed = CBool(xnode.Value)
                Else
                    xnode = xml.SelectSingleNode("//EnableRemoteSeed/node()")
                    If xnode IsNot Nothing Then
                        _requireRemoteSeed = CBool(xnode.Value)
                    End If
                End If
            Catch ex As Exception

            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EncryptedADpassword/node()")
                If xnode IsNot Nothing Then
                    _encryptedADpassword = xnode.Value
                Else
                    _encryptedADpassword = String.Empty
                End If
            Catch ex As Exception
                _encryptedADpassword = String.Empty
            End Try

            Try
                ' A missing element sets 0; the text is converted to Integer implicitly, so "12"
                ' gives 12 while non-numeric text throws and the earlier value stays.
                Dim xnode As XmlNode = xml.SelectSingleNode("//PasswordLengthAD/node()")
                If xnode Is Nothing Then
                    _passwordLengthAD = 0
                Else
                    _passwordLengthAD = xnode.Value
                End If
            Catch ex As Exception

            End Try

            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//RadiusAccessChallengeSet/node()")
                ' When the element is absent the field stays at its default Date value rather than
                ' being reset.
                If xnode Is Nothing Then
                    'nothing to get
                Else
                    _radiusAccessChallengeSet = Common.GetDateFromString(xnode.Value)
                End If
            Catch ex As Exception

            End Try

            ' This and the emergency-override reads after it change a field only when the element
            ' exists and converts; otherwise the default from construction stays.
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideEnabled/node()")
                If xnode IsNot Nothing Then
                    _emergencyOverrideEnabled = CBool(xnode.Value)
                End If
            Catch ex As Exception
            End Try
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideExpiryMethod/node()")
                If xnode IsNot Nothing Then
                    _emergencyOverrideExpiryMethod = CInt(xnode.Value)
                End If
            Catch ex As Exception
            End Try
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideUseADpassword/node()")
                If xnode IsNot Nothing Then
                    _emergencyOverrideUseADpassword = CBool(xnode.Value)
                End If
            Catch ex As Exception
            End Try
            ' The override code, unlike the other override fields, is reset to empty when missing
            ' or unreadable.
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideCode/node()")
                If xnode Is Nothing Then
                    _emergencyOverrideCode = String.Empty
                Else
                    _emergencyOverrideCode = xnode.Value
                End If
            Catch ex As Exception
                _emergencyOverrideCode = String.Empty
            End Try
            ' Parsed with the same date helper used for RadiusAccessChallengeSet.
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideSet/node()")
                If xnode IsNot Nothing Then
                    _emergencyOverrideSet = Common.GetDateFromString(xnode.Value)
                End If
            Catch ex As Exception
            End Try
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//EmergencyOverrideUses/node()")
                If xnode IsNot Nothing Then
                    _emergencyOverrideUses = CInt(xnode.Value)
                End If
            Catch ex As Exception
            End Try
            ' Falls back to the RequireBiometrics element when RequireBiometricSeed is absent,
            ' matching the RequireRemoteSeed pattern.
            Try
                Dim xnode As XmlNode = xml.SelectSingleNode("//RequireBiometricSeed/node()")
                If xnode IsNot Nothing Then
                    _requireBiometricSeed = CBool(xnode.Value)
                Else
                    xnode = xml.SelectSingleNode("//RequireBiometrics/node()")
                    If xnode IsNot Nothing Then
                        _requireBiometricSeed = CBool(xnode.Value)
                    End If
                End If
            Catch ex As Exception
                'Node does not exist in earlier versions. Ignore.
            End Try

            Try
                Dim loginNodes As XmlNodeList = xml.SelectNodes("//PushLastLogins/PushLastLogins")
                If loginNodes IsNot Nothing Then
                    Dim pushLastLoginsList As New List(Of String)
                    If loginNodes.Count > 0 Then
                        For Each xNode As XmlNode In loginNodes
                            pushLastLoginsList.Add(xNode.InnerText)
                        Next
                    End If
                    _pushLastLogins = pushLastLoginsList.ToArray

                End If
            Catch ex As Exception
            End Try

            Try
                ' As with BadLogins, one bad timestamp throws before the assignment and leaves the
                ' whole array unchanged.
                Dim loginNodes As XmlNodeList = xml.SelectNodes("//PushDeclinedLogins/PushDeclinedLogins")
                If loginNodes IsNot Nothing Then
                    Dim pushDeclinedLoginsList As New List(Of DateTimeOffset)
                    If loginNodes.Count > 0 Then
                        For Each xNode As XmlNode In loginNodes
                            pushDeclinedLoginsList.Add(Common.GetDateTimeOffsetUtcFromString(xNode.InnerText))
                        Next
                    End If
                    _pushDeclinedLogins = pushDeclinedLoginsList.ToArray

                End If
            Catch ex As Exception
            End Try
            Try
                ' Entries are parsed with TryParse and bad ones are skipped, so children "123",
                ' "abc", "456" give {123, 456} rather than losing the whole list.
                Dim loginNodes As XmlNodeList = xml.SelectNodes("//OathLastLogins/OathLastLogins")
                If loginNodes IsNot Nothing Then
                    Dim oathLastLoginsList As New List(Of Long)
                    If loginNodes.Count > 0 Then
                        For Each xNode As XmlNode In loginNodes
                            Dim longValue As Long
                            If Long.TryParse(xNode.InnerText, longValue) Then
                                oathLastLoginsList.Add(longValue)
                            End If
                        Next
                    End If
                    _oathLastLogins = oathLastLoginsList.ToArray
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
