' Holds one user's protected account data and converts it to and from XML, which is stored
' encrypted. The constructor decrypts the XML with the supplied keys and fills the backing fields
' through ConvertXMLtoProperties. GetXMLdata writes the fields back out under a FenrirexLDAP root,
' and GetXMLdataEncrypted encrypts that text with the first key. Every property setter sets the
' shared Modified flag only when the new value differs from the stored one, so callers can check
' Modified to decide whether to save. The legacy token IDs and remote-seed flag are read in but
' never written, so saving a loaded record drops them.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports Fenrirex
Imports Fenrirex.Push
Imports Newtonsoft.Json

Public Class XMLBlobCoreUserProtected
    ''' <summary>
    ''' Held as dates in memory. GetXMLdata writes each one through Common.GetStringFromDate with
    ''' True, and ConvertXMLtoProperties parses them back with Common.GetDateFromString.
    ''' </summary>
    Private _badLogins As DateTime()
    Private _mobileNumber As String
    <Obsolete("The tokenIDs property is deprecated from schema v9 and higher. Use Devices property.")>
    Private _tokenIDs As String()
    ''' <summary>
    ''' Can be Nothing after loading, when the Devices element is missing or its JSON fails to
    ''' parse. The Devices getter hides this from callers.
    ''' </summary>
    Private _devices As List(Of Device)
    Private _keySetupParameters As KeySetupParameters
    Private _userSeed As String
    Private _userSalt As String

    <Obsolete("This method is deprecated. Exists for upradeds from 4.1 only")>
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
    ''' First entry of the constructor's key list, or Nothing if no keys were given.
    ''' GetXMLdataEncrypted always encrypts with this key, whichever key actually decrypted the
    ''' input.
    ''' </summary>
    Private _key As String
    Private _requireBiometricSeed As Boolean
    Private _pushLastLogins As String()
    Private _pushDeclinedLogins As DateTimeOffset()

    ''' <summary>
    ''' Set by each setter on a real change, and by the constructor for a new, empty record or when
    ''' DecryptXML reports a positive count. No code in this class ever clears it.
    ''' </summary>
    Public Property Modified As Boolean

    Public Property BadLogins As DateTime()
        Get
            Return _badLogins
        End Get
        Set(value As DateTime())
            ' The comparison is made before Nothing is converted, so whether assigning Nothing to
            ' an empty array counts as a change is decided by Common.IsDateArraySame. When a
            ' change is stored, Nothing becomes an empty array rather than a null field.
            If (Not Common.IsDateArraySame(value, _badLogins)) Then
                If value Is Nothing Then
                    Dim l As New List(Of Date)()
                    _badLogins = l.ToArray()
                Else
                    _badLogins = value
                End If
                Modified = True
            End If
        End Set
    End Property

    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal. Assigning Nothing when the
            ' field holds "" therefore neither stores Nothing nor sets Modified. The same holds
            ' for the other String properties.
            If value <> _mobileNumber Then
                _mobileNumber = value
                Modified = True
            End If
        End Set
    End Property

    <Obsolete("The TokenIDs property is deprecated from schema v9 and higher. Use Devices property.")>
    Public ReadOnly Property TokenIDs As String()
        Get
            Return _tokenIDs
        End Get
    End Property

    ''' <summary>Devices registered (schema v9 and higher)</summary>
    Public Property Devices As List(Of Device)
        Get
            ' When the field is Nothing, a fresh empty list is returned but not stored. Items
            ' added to that returned list are lost, so assign the list back through the setter.
            Return If(_devices, New List(Of Device))
        End Get
        Set(value As List(Of Device))
            ' Assigning Nothing always replaces the field with a new empty list and sets Modified,
            ' even if the field was already empty.
            If value Is Nothing Then
                _devices = New List(Of Device)
                Modified = True
            ElseIf (Not Common.IsArraySame(value, _devices)) Then
                _devices = value
                Modified = True
            End If
        End Set
    End Property

    ''' <summary>Account push key setup parameters</summary>
    Public Property KeySetupParameters As KeySetupParameters
        Get
            Return _keySetupParameters
        End Get
        Set(value As KeySetupParameters)
            ' Object.Equals treats two Nothing values as equal, so no change is recorded. Whether
            ' two separate instances with the same contents count as equal depends on
            ' KeySetupParameters' own Equals.
            If (Not Object.Equals(value, _keySetupParameters)) Then
                _keySetupParameters = value
                Modified = True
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
                Modified = True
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
                Modified = True
            End If
        End Set
    End Property

    <Obsolete("This method is deprecated. Exists for upradeds from 4.1 only")>
    Public ReadOnly Property RequireRemoteSeed As Boolean
        Get
            Return _requireRemoteSeed
        End Get
    End Property

    Public Property OnlineVaultAdPassword As String
        Get
            Return _encryptedADpassword
        End Get
        Set(value As String)
            ' The public name differs from the field, which is persisted under the XML element
            ' EncryptedADpassword.
            If value <> _encryptedADpassword Then
                _encryptedADpassword = value
                Modified = True
            End If
        End Set
    End Property

    Public Property RadiusAccessChallengeSet As DateTime
        Get
            Return _radiusAccessChallengeSet
        End Get
        Set(value As DateTime)
            ' DateTime equality compares ticks only, so assigning the same instant with a
            ' different Kind does not set Modified.
            If (value = _radiusAccessChallengeSet) Then Return
            _radiusAccessChallengeSet = value
            Modified = True
        End Set
    End Property

    Public Property PasswordLengthAD As Integer
        Get
            Return _passwordLengthAD
        End Get
        Set(value As Integer)
            If _passwordLengthAD = value Then Return
            _passwordLengthAD = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideEnabled As Boolean
        Get
            Return _emergencyOverrideEnabled
        End Get
        Set(value As Boolean)
            If value = _emergencyOverrideEnabled Then Return
            _emergencyOverrideEnabled = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideExpiryMethod As Integer
        Get
            Return _emergencyOverrideExpiryMethod
        End Get
        Set(value As Integer)
            If value = _emergencyOverrideExpiryMethod Then Return
            _emergencyOverrideExpiryMethod = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideUseADpassword As Boolean
        Get
            Return _emergencyOverrideUseADpassword
        End Get
        Set(value As Boolean)
            If value = _emergencyOverrideUseADpassword Then Return
            _emergencyOverrideUseADpassword = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideCode As String
        Get
            Return _emergencyOverrideCode
        End Get
        Set(value As String)
            ' Uses VB string equality, so Nothing and "" are the same value here, as in the other
            ' String setters.
            If value = _emergencyOverrideCode Then Return
            _emergencyOverrideCode = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideSet As DateTime
        Get
            Return _emergencyOverrideSet
        End Get
        Set(value As DateTime)
            If value = _emergencyOverrideSet Then Return
            _emergencyOverrideSet = value
            Modified = True
        End Set
    End Property

    Public Property EmergencyOverrideUses As Integer
        Get
            Return _emergencyOverrideUses
        End Get
        Set(value As Integer)
            If value = _emergencyOverrideUses Then Return
            _emergencyOverrideUses = value
            Modified = True
        End Set
    End Property

    Public Property RequireBiometricSeed As Boolean
        Get
            Return _requireBiometricSeed
        End Get
        Set(value As Boolean)
            If value = _requireBiometricSeed Then Return
            _requireBiometricSeed = value
            Modified = True
        End Set
    End Property
    Public Property PushLastLogins As String()
        Get
            Return _pushLastLogins
        End Get
        Set(value As String())
            ' Equality is decided by Common.IsStringArraySame. Unlike BadLogins, a stored Nothing
            ' stays Nothing, and GetXMLdata then passes Nothing to WriteXMLElement.
            If (Not Common.IsStringArraySame(value, _pushLastLogins)) Then
                _pushLastLogins = value
                Modified = True
            End If
        End Set
    End Property

    Public Property PushDeclinedLogins As DateTimeOffset()
        Get
            Return _pushDeclinedLogins
        End Get
        Set(value As DateTimeOffset())
            ' Stored as given, including Nothing. GetXMLdata writes a Nothing array as an empty
            ' element list, and reading that back gives an empty array.
            If (Not Common.IsDateTimeOffsetArraySame(value, _pushDeclinedLogins)) Then
                _pushDeclinedLogins = value
                Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first key is kept for re-encryption before any parsing happens. An empty or Nothing
    ''' XMLdata creates a blank record and marks it Modified so it gets saved. Otherwise the
    ''' decrypted text is parsed, and a positive decrypted count from DecryptXML also forces a save.
    ''' </summary>
    Public Sub New(XMLdata As String, keys As List(Of String))
        If (keys IsNot Nothing AndAlso keys.Count > 0) Then _key = keys(0)
        If String.IsNullOrEmpty(XMLdata) Then
            Modified = True
        Else
            Dim decrypted As Integer
            Dim s = XmlCommon.DecryptXML(XMLdata, keys, decrypted)
            ConvertXMLtoProperties(s)
            ' Tested after parsing, because ConvertXMLtoProperties writes fields directly and
            ' never touches Modified itself.
            If decrypted > 0 Then Modified = True
        End If
    End Sub

    Public Function GetXMLdataEncrypted() As String
        ' Produces the plain XML first, then encrypts it with _key. If no keys were passed to the
        ' constructor, _key is Nothing at this point.
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function

    ''' <summary>
    ''' Writes one element per persisted field in a fixed order. Dates go through Common formatting
    ''' helpers, and Devices and KeySetupParameters are embedded as JSON text. A Nothing object
    ''' serializes to the JSON text null, which deserializes back to Nothing on reload, so the round
    ''' trip keeps it Nothing.
    ''' </summary>
    Public Function GetXMLdata() As String
        Dim result As String
        Try
            Using stringwriter As StringWriter = New StringWriter()
                Using writer As XmlTextWriter = New XmlTextWriter(stringwriter)
                    ' Produces compact output with no indentation or line breaks.
                    writer.Formatting = Formatting.None

                    writer.WriteStartDocument()
                    'Root Element 
                    writer.WriteStartElement("FenrirexLDAP")
                    'Badlogins array
                    Dim l As New List(Of String)()
                    ' A Nothing array is written the same way as an empty one.
                    If _badLogins IsNot Nothing Then
                        For Each d As Date In _badLogins
                            l.Add(Common.GetStringFromDate(d, True))
                        Next
                    End If
                    XmlCommon.WriteXMLElement(writer, "BadLogins", l.ToArray())
                    XmlCommon.WriteXMLElement(writer, "MobileNumber", _mobileNumber)
                    XmlCommon.WriteXMLElement(writer, "Devices", JsonConvert.SerializeObject(_devices))
                    XmlCommon.WriteXMLElement(writer, "KeySetupParameters", JsonConvert.SerializeObject(_keySetupParameters))
                    XmlCommon.WriteXMLElement(writer, "UserSeed", _userSeed)
                    XmlCommon.WriteXMLElement(writer, "UserSalt", _userSalt)
                    XmlCommon.WriteXMLElement(writer, "EncryptedADpassword", _encryptedADpassword)
                    XmlCommon.WriteXMLElement(writer, "PasswordLengthAD", _passwordLengthAD)
                    ' A date that was never set is written as DateTime's default value and parsed
                    ' back from that text on reload.
                    XmlCommon.WriteXMLElement(writer, "RadiusAccessChallengeSet", Common.GetStringFromDate(_radiusAccessChallengeSet, True))
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideEnabled", _emergencyOverrideEnabled)
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideExpiryMethod", _emergencyOverrideExpiryMethod)
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideUseADpassword", _emergencyOverrideUseADpassword)
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideCode", _emergencyOverrideCode)
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideSet", Common.GetStringFromDate(_emergencyOverrideSet, True))
                    XmlCommon.WriteXMLElement(writer, "EmergencyOverrideUses", _emergencyOverrideUses)
                    XmlCommon.WriteXMLElement(writer, "RequireBiometricSeed", _requireBiometricSeed)
                    XmlCommon.WriteXMLElement(writer, "PushLastLogins", _pushLastLogins)
                    'Push Declined Logins
                    Dim pd As New List(Of String)()
                    If _pushDeclinedLogins IsNot Nothing Then
                        For Each d As DateTimeOffset In _pushDeclinedLogins
                            ' Declined push times are written as UTC strings and are read back
                            ' with the matching UTC parser in ConvertXMLtoProperties.
                            pd.Add(Common.GetUtcStringFromDateTimeOffset(d, True))
                        Next
                    End If
                    XmlCommon.WriteXMLElement(writer, "PushDeclinedLogins", pd.ToArray())

                    writer.WriteEndElement()
                    'End FenrirexLDAP 
                    writer.WriteEndDocument()
                    ' The XML writer is flushed and closed before the string is read, so that all
                    ' buffered output has reached the StringWriter.
                    writer.Flush()
                    writer.Close()
                    stringwriter.Flush()

                    result = stringwriter.ToString()
                End Using
            End Using
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the inner message, so
            ' the original exception type is lost.
            Throw New Exception("An unexpected error occurred in GetXMLString. " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Each field is parsed in its own Try block, so a bad element affects only that field. Missing
    ''' or invalid values fall back differently by field: most strings become String.Empty, Devices
    ''' and KeySetupParameters become Nothing, and numbers, booleans and dates keep their current
    ''' values. On a new object those current values are 0, False and DateTime's default.
    ''' </summary>
    Private Sub ConvertXMLtoProperties(XMLString As String)
        Dim reader As StringReader
        Dim doc As XmlDocument
        Dim n As XmlNode

        Try
            reader = New StringReader(XMLString)
            'Create an XML document object
            doc = New XmlDocument()
            doc.Load(reader)
        Catch ex As Exception
            ' Unreadable or malformed XML is the one failure that escapes this method, so the
            ' constructor fails as well.
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If doc Is Nothing Then Return

        Try
            ' Array entries are child elements that share their container's name, for example
            ' BadLogins inside BadLogins. When nothing matches, the field becomes an empty array.
            Dim badLoginNodes As XmlNodeList = doc.SelectNodes("//BadLogins/BadLogins")
            If badLoginNodes IsNot Nothing Then
                Dim l As New List(Of DateTime)()
                If badLoginNodes.Count > 0 Then
                    For Each badLoginNode As XmlNode In badLoginNodes
                        ' A single unparsable date aborts this whole block. The field then keeps
                        ' its earlier value, which is Nothing on a new object.
                        l.Add(Common.GetDateFromString(badLoginNode.InnerText))
                    Next
                End If
                _badLogins = l.ToArray()
            End If
        Catch ex As Exception
            'silently ignore
        End Try
        Try
            ' node() selects the element's first child, which here is its text. An empty element
            ' such as <MobileNumber/> has no child, so it yields String.Empty.
            n = doc.SelectSingleNode("//MobileNumber/node()")
            If n IsNot Nothing Then
                _mobileNumber = n.Value
            Else
                _mobileNumber = String.Empty
            End If
        Catch ex As Exception
            'silently ignore 
            _mobileNumber = String.Empty
        End Try
        Try
            Dim tokenIDNodes As XmlNodeList = doc.SelectNodes("//TokenIDs/TokenIDs")
            If tokenIDNodes IsNot Nothing Then
                Dim l As New List(Of String)()
                If tokenIDNodes.Count > 0 Then
                    For Each tokenNode As XmlNode In tokenIDNodes
                        l.Add(tokenNode.InnerText)
                    Next
                End If
                _tokenIDs = l.ToArray()
            End If
        Catch ex As Exception
        End Try
        Try
            n = doc.SelectSingleNode("//Devices/node()")
            If n IsNot Nothing Then
                ' Failing JSON falls through to the Catch and leaves Nothing rather than a partial
                ' list.
                _devices = JsonConvert.DeserializeObject(Of List(Of Device))(n.Value)
            Else
                _devices = Nothing
            End If

        Catch ex As Exception
            _devices = Nothing
        End Try
        Try
            n = doc.SelectSingleNode("//KeySetupParameters/node()")
            If n IsNot Nothing Then
                _keySetupParameters = JsonConvert.DeserializeObject(Of KeySetupParameters)(n.Value)
            Else
                _keySetupParameters = Nothing
            End If
        Catch ex As Exception
            _keySetupParameters = Nothing
        End Try

        Try
            n = doc.SelectSingleNode("//UserSeed/node()")
            If n IsNot Nothing Then
                _userSeed = n.Value
            Else
                _userSeed = String.Empty
            End If
        Catch ex As Exception
            _userSeed = String.Empty
        End Try

        Try
            n = doc.SelectSingleNode("//UserSalt/node()")
            If n IsNot Nothing Then
                _userSalt = n.Value
            Else
                _userSalt = String.Empty
            End If
        Catch ex As Exception
            _userSalt = String.Empty
        End Try

        Try
            n = doc.SelectSingleNode("//RequireRemoteSeed/node()")
            If n IsNot Nothing Then
                ' CBool accepts text such as True or False. Any other text throws, and the flag
                ' stays False.
                _requireRemoteSeed = CBool(n.Value)
            Else
                ' Fallback for records that use the older EnableRemoteSeed name.
                n = doc.SelectSingleNode("//EnableRemoteSeed/node()")
                If n IsNot Nothing Then _requireRemoteSeed = CBool(n.Value)
            End If
        Catch ex As Exception
            'silently ignore - used only for upgrades (from 4.1 schema)
        End Try

        Try
            n = doc.SelectSingleNode("//EncryptedADpassword/node()")
            If n IsNot Nothing Then
                _encryptedADpassword = n.Value
            Else
                _encryptedADpassword = String.Empty
            End If
        Catch ex As Exception
            _encryptedADpassword = String.Empty
        End Try

        Try
            n = doc.SelectSingleNode("//PasswordLengthAD/node()")
            If n Is Nothing Then
                _passwordLengthAD = 0
            Else
                ' Non-numeric text throws in CInt, leaving the previous value. That value is 0 on
                ' a new object.
                _passwordLengthAD = CInt(n.Value)
            End If
        Catch
        End Try

        Try
            n = doc.SelectSingleNode("//RadiusAccessChallengeSet/node()")
            If n IsNot Nothing Then
                ' A missing element leaves the date at its current value rather than resetting it.
                _radiusAccessChallengeSet = Common.GetDateFromString(n.Value)
            End If
        Catch
        End Try

        Try
            n = doc.SelectSingleNode("//EmergencyOverrideEnabled/node()")
            If n IsNot Nothing Then
                ' A missing element or invalid text leaves the flag unchanged. It is not reset to
                ' False.
                _emergencyOverrideEnabled = CBool(n.Value)
            End If
        Catch ex As Exception
            'silently ignore
        End Try
        Try
            n = doc.SelectSingleNode("//EmergencyOverrideExpiryMethod/node()")
            If n IsNot Nothing Then
                _emergencyOverrideExpiryMethod = CInt(n.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            n = doc.SelectSingleNode("//EmergencyOverrideUseADpassword/node()")
            If n IsNot Nothing Then
                _emergencyOverrideUseADpassword = CBool(n.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            n = doc.SelectSingleNode("//EmergencyOverrideCode/node()")
            If n Is Nothing Then
                _emergencyOverrideCode = String.Empty
            Else
                _emergencyOverrideCode = n.Value
            End If
        Catch ex As Exception
            _emergencyOverrideCode = String.Empty
        End Try
        Try
            n = doc.SelectSingleNode("//EmergencyOverrideSet/node()")
            If n IsNot Nothing Then
                _emergencyOverrideSet = Common.GetDateFromString(n.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            n = doc.SelectSingleNode("//EmergencyOverrideUses/node()")
            If n IsNot Nothing Then
                _emergencyOverrideUses = CInt(n.Value)
            End If
        Catch ex As Exception
        End Try

        Try
            n = doc.SelectSingleNode("//RequireBiometricSeed/node()")
            If n IsNot Nothing Then
                _requireBiometricSeed = CBool(n.Value)
            Else
                ' Fallback to the older RequireBiometrics element when RequireBiometricSeed is
                ' absent.
                n = doc.SelectSingleNode("//RequireBiometrics/node()")
                If n IsNot Nothing Then _requireBiometricSeed = CBool(n.Value)
            End If
        Catch ex As Exception
            'remains false
        End Try

        Try
            Dim nodes As XmlNodeList = doc.SelectNodes("//PushLastLogins/PushLastLogins")
            If nodes IsNot Nothing Then
                Dim l As New List(Of String)()
                If nodes.Count > 0 Then
                    For Each xmlNode As XmlNode In nodes
                        ' InnerText takes all text inside each entry, so an entry with no text is
                        ' kept as an empty string and not skipped.
                        l.Add(xmlNode.InnerText)
                    Next
                End If
                _pushLastLogins = l.ToArray()
            End If
        Catch
            'remains null
        End Try

        Try
            Dim nodes As XmlNodeList = doc.SelectNodes("//PushDeclinedLogins/PushDeclinedLogins")
            If nodes IsNot Nothing Then
                Dim l As New List(Of DateTimeOffset)()
                If nodes.Count > 0 Then
                    For Each xmlNode As XmlNode In nodes
                        ' Each entry is parsed as UTC. One bad value aborts the whole block,
                        ' leaving the field as it was.
                        l.Add(Common.GetDateTimeOffsetUtcFromString(xmlNode.InnerText))
                    Next
                End If
                _pushDeclinedLogins = l.ToArray()
            End If
        Catch ex As Exception
            'remains null
        End Try
    End Sub

End Class
