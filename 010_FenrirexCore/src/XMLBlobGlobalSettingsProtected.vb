' Holds the protected global settings (SMTP credentials, SMS providers, activation codes, and CMS,
' application and external sign-in settings as JSON) and converts them to and from an encrypted
' XML blob. The constructor decrypts the blob with the given keys and loads each field through
' ConvertXMLtoProperties. Every setter sets Modified only when the value actually changes.
' GetXMLdataEncrypted writes the fields back through GetXMLdata and encrypts them with the first
' key.
Imports System.Xml
Imports Fenrirex.Core.Models.Identity

Public Class XMLBlobGlobalSettingsProtected
    Private _SMTPUsername As String
    Private _SMTPPassword As String
    Private _key As String
    Private _Modified As Boolean
    ''' <summary>
    ''' Set by the constructor, the setters and SetJson. It is never cleared here, so callers reset
    ''' it once they have saved the blob.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
        End Set
    End Property

    Private _smsProviders() As String

    Public Property SMTPUsername() As String
        Get
            Return _SMTPUsername
        End Get
        Set(Value As String)
            ' VB string comparison treats Nothing and "" as equal, so setting "" on an unset field
            ' does not mark the blob Modified.
            If Value <> _SMTPUsername Then
                _SMTPUsername = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPassword() As String
        Get
            Return _SMTPPassword
        End Get
        Set(Value As String)
            If Value <> _SMTPPassword Then
                _SMTPPassword = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSProviders() As String()
        Get
            Return _smsProviders
        End Get
        Set(Value As String())
            ' Compares contents rather than references, so assigning an equal new array leaves
            ' Modified unchanged.
            If Not Common.IsNestedArraySame(Value, _smsProviders) Then
                _smsProviders = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MfaActivationCode As String
        Get
            Return _mfaActivationCode
        End Get
        Set(value As String)
            If value <> _mfaActivationCode Then
                _mfaActivationCode = value
                _Modified = True
            End If
        End Set
    End Property
    Private _mfaActivationCode As String

    Public Property PsmActivationCode As String
        Get
            Return _psmActivationCode
        End Get
        Set(value As String)
            If value <> _psmActivationCode Then
                _psmActivationCode = value
                _Modified = True
            End If
        End Set
    End Property
    Private _psmActivationCode As String

    ' The CMS, application and external sign-in settings are kept as the JSON the blob stores, with
    ' type names for the derived settings classes; a setter marks the blob Modified only when the
    ' JSON differs.
    Private Shared ReadOnly _jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}
    Private _cmsSettings As String
    Private _applications As String
    Private _externalSettingsValues As String

    Public Property CmsSettings As CmsSettings
        Get
            ' Each get deserializes a new object, so changes to the returned instance are kept
            ' only once it is assigned back. Only a Nothing field yields CmsSettings.Empty; an
            ' empty string yields Nothing through FromJson.
            Return If(_cmsSettings Is Nothing, CmsSettings.Empty, FromJson(Of CmsSettings)(_cmsSettings))
        End Get
        Set(value As CmsSettings)
            SetJson(_cmsSettings, value)
        End Set
    End Property

    ''' <summary>An empty list where the blob holds none, as GlobalSettings adds to the list it gets.</summary>
    Public Property Applications As List(Of ApplicationSettings)
        Get
            ' Setting Nothing stores the JSON text "null", which deserializes to Nothing, so the
            ' getter again returns a new empty list.
            Return If(FromJson(Of List(Of ApplicationSettings))(_applications), New List(Of ApplicationSettings))
        End Get
        Set(value As List(Of ApplicationSettings))
            SetJson(_applications, value)
        End Set
    End Property

    Public Property ExternalSettingsValues As List(Of ExternalSettings)
        Get
            Return If(FromJson(Of List(Of ExternalSettings))(_externalSettingsValues), New List(Of ExternalSettings))
        End Get
        Set(value As List(Of ExternalSettings))
            SetJson(_externalSettingsValues, value)
        End Set
    End Property

    Private Shared Function FromJson(Of T)(json As String) As T
        ' Returns Nothing for a field that was never loaded or set, which the list getters replace
        ' with an empty list.
        If String.IsNullOrEmpty(json) Then Return Nothing
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(json, _jsonSettings)
    End Function

    ''' <summary>
    ''' Takes the field ByRef so one helper can update whichever backing string is passed. The first
    ''' set on an unloaded field always marks Modified, because serialized JSON is never Nothing.
    ''' </summary>
    Private Sub SetJson(ByRef field As String, value As Object)
        Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(value, _jsonSettings)
        If json <> field Then
            field = json
            _Modified = True
        End If
    End Sub

    Public Sub New(ByVal XMLdata As String, keys As List(Of String))
        ' Only the first key is kept, and it is used for encryption. The whole list goes to
        ' DecryptXML, so data under any listed key can still be read.
        If Not keys Is Nothing Then
            If keys.Count > 0 Then
                _key = keys(0)
            End If
        End If

        ' With no stored blob there is nothing to decrypt, so the fields stay unset and the blob
        ' is flagged Modified.
        If String.IsNullOrEmpty(XMLdata) Then
            _Modified = True
            Exit Sub
        End If

        Dim wrongKey As Integer
        ' load XML into the properties
        ConvertXMLtoProperties(XmlCommon.DecryptXML(XMLdata, keys, wrongKey))
        ' A positive wrongKey from DecryptXML marks the blob Modified, while GetXMLdataEncrypted
        ' always encrypts with _key.
        If wrongKey > 0 Then
            _Modified = True
        End If
    End Sub

    Public Function GetXMLdataEncrypted() As String
        ' Depends on GetXMLdata producing the plain XML that the constructor's DecryptXML and
        ' ConvertXMLtoProperties read back.
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function

    Public Function GetXMLdata() As String
        Try
            Using strwriter As New System.IO.StringWriter()
                Using xwriter As New XmlTextWriter(strwriter)
                    xwriter.Formatting = Formatting.None
                    xwriter.WriteStartDocument()
                    ' The root name is not checked on load, because ConvertXMLtoProperties finds
                    ' every element with a descendant (//) path.
                    xwriter.WriteStartElement("FenrirexLDAP")

                    XmlCommon.WriteXMLElement(xwriter, "SMTPUsername", _SMTPUsername)
                    XmlCommon.WriteXMLElement(xwriter, "SMTPPassword", _SMTPPassword)
                    XmlCommon.WriteXMLElement(xwriter, "SMSProviders", _smsProviders)

                    XmlCommon.WriteXMLElement(xwriter, "MfaActivationCode", _mfaActivationCode)
                    XmlCommon.WriteXMLElement(xwriter, "PsmActivationCode", _psmActivationCode)
                    XmlCommon.WriteXMLElement(xwriter, "CmsSettings", _cmsSettings)
                    XmlCommon.WriteXMLElement(xwriter, "Applications", _applications)
                    XmlCommon.WriteXMLElement(xwriter, "ExternalSettingsValues", _externalSettingsValues)

                    xwriter.WriteEndElement()

                    xwriter.WriteEndDocument()
                    xwriter.Flush()
                    xwriter.Close()
                    strwriter.Flush()

                    Return strwriter.ToString

                End Using
            End Using
        Catch ex As Exception
            ' Rewraps any failure as a plain Exception carrying only the original message, so the
            ' inner exception and stack are dropped.
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try
    End Function

    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)

        Dim sr As System.IO.StringReader
        Dim xmlLoaded As Xml.XmlDocument
        Dim root As Xml.XmlNode
        Try
            ' Load errors are rethrown as ApplicationException, which makes the constructor fail.
            sr = New System.IO.StringReader(XMLString)
            xmlLoaded = New Xml.XmlDocument()
            xmlLoaded.Load(sr)
        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xmlLoaded Is Nothing = False Then
            ' extract the individual values from the XML file
            Try
                ' node() selects the element's first child, which is its text node. An empty
                ' element has no child, so the field keeps its previous value.
                root = xmlLoaded.SelectSingleNode("//SMTPUsername/node()")
                If Not root Is Nothing Then
                    ' Each field is read in its own Try with an empty Catch, so a failure on one
                    ' element leaves only that field unset.
                    _SMTPUsername = root.Value
                End If
            Catch ex As Exception
            End Try

            Try
                root = xmlLoaded.SelectSingleNode("//SMTPPassword/node()")
                If Not root Is Nothing Then
                    _SMTPPassword = root.Value
                End If
            Catch ex As Exception
            End Try

            Try
                ' Expects each provider as a child element also named SMSProviders. When none are
                ' found, _smsProviders stays as it was rather than becoming an empty array.
                Dim providers As XmlNodeList = xmlLoaded.SelectNodes("//SMSProviders/SMSProviders")
                If Not providers Is Nothing Then
                    Dim list As New List(Of String)
                    If providers.Count > 0 Then
                        For Each prov As Xml.XmlNode In providers
                            list.Add(prov.InnerText)
                        Next
                        _smsProviders = list.ToArray
                    End If
                End If
            Catch ex As Exception
            End Try

            Try
                root = xmlLoaded.SelectSingleNode("//MfaActivationCode/node()")
                If root Is Nothing Then
                    ' Falls back to the ActivationCode element when no MfaActivationCode element
                    ' is present.
                    root = xmlLoaded.SelectSingleNode("//ActivationCode/node()")
                    If Not root Is Nothing Then
                        _mfaActivationCode = root.Value
                    End If
                Else
                    _mfaActivationCode = root.Value
                End If
            Catch ex As Exception
            End Try

            Try
                root = xmlLoaded.SelectSingleNode("//PsmActivationCode/node()")
                If root Is Nothing Then
                    ' Falls back to the PPAActivationCode element when no PsmActivationCode
                    ' element is present.
                    root = xmlLoaded.SelectSingleNode("//PPAActivationCode/node()")
                    If Not root Is Nothing Then
                        _psmActivationCode = root.Value
                    End If
                Else
                    _psmActivationCode = root.Value
                End If
            Catch ex As Exception
            End Try

            ' These are kept as raw JSON text and only deserialized when the matching property is
            ' read. A missing element leaves the field Nothing through the ?. operator.
            _cmsSettings = xmlLoaded.SelectSingleNode("//CmsSettings/node()")?.Value
            _applications = xmlLoaded.SelectSingleNode("//Applications/node()")?.Value
            _externalSettingsValues = xmlLoaded.SelectSingleNode("//ExternalSettingsValues/node()")?.Value

        End If
    End Sub

End Class
