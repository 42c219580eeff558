''' <summary>
''' Holds the protected one-time-code settings for a user: the PIN, recent logins, outstanding codes
''' and their limits. The whole set is written as one XML blob and encrypted with the first key
''' given to the constructor.
''' </summary>
Friend Class XmlBlobPinPassUserProtected
    Private _pinPassPIN As String
    Private _pinPassLastLogins() As String  ' Array to hold the last PINs used
    Private _pinPassPINMustChange As Boolean
    Private _pinPassOTPLength As Integer
    Private _pinPassPINisADpassword As Boolean
    Private _pinPassTokenBuffer() As String ' Array to hold a buffer of any outstanding OTPs
    Private _pinPassTokenLifespan As Integer
    Private _key As String
    Private _Modified As Boolean

    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set
            _Modified = Value
        End Set
    End Property

    Public Property PinPassPIN As String
        Get
            Return _pinPassPIN
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassPIN Then
                _pinPassPIN = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassLastLogins As String()
        Get
            ' This returns the stored array itself. Changing its elements through this reference
            ' skips the setter and does not set Modified, so assign a new array instead.
            Return _pinPassLastLogins
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Not Common.IsArraySame(Value, _pinPassLastLogins) Then
                _pinPassLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINMustChange As Boolean
        Get
            Return _pinPassPINMustChange
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassPINMustChange Then
                _pinPassPINMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassOTPLength As Integer
        Get
            Return _pinPassOTPLength
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassOTPLength Then
                _pinPassOTPLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINisADpassword As Boolean
        Get
            Return _pinPassPINisADpassword
        End Get
        Set(value As Boolean)
            ' Only set _Modified flag if value has actually changed
            If value <> _pinPassPINisADpassword Then
                _pinPassPINisADpassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokenBuffer As String()
        Get
            Return _pinPassTokenBuffer
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Not Common.IsArraySame(Value, _pinPassTokenBuffer) Then
                _pinPassTokenBuffer = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokenLifespan As Integer
        Get
            Return _pinPassTokenLifespan
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassTokenLifespan Then
                _pinPassTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Sub New(ByVal XMLdata As String, ByVal keys As List(Of String))
        ' XMLdata         - May be nothing, string.empty, or an encrypted data blob.
        '                   Populates the class instance with data stored in cypto blob for a user.
        ' keys            - Holds XML data decryption keys, which can be empty,
        '                   contain a Base64 string, or contain the path to the key file.

        ' _modified       - Gets set definitely if there is no XML data or a decryption error.
        ' _modified       - Gets set maybe depending on whether errCount is greater than 0.
        '                   During decryption the blob will attempt to be decrypted by the
        '                   ordered list of keys. Whenever the active key is not found to decrypt the
        '                   XML, then an attempt is made with another key. Whenever the decryption 
        '                   fails, errCount is incremented by 1.
        '                   If it was deduced that a key other than the active one was used to decrypt the
        '                   blob data, then the Modified flag will be set, ensuring that a re-encryption
        '                   of the XML is forced with the active key before sending back to the DB.
        '                   This should occur on every Save scenario of the user until the _modified
        '                   flag is set to false.
        ' Note on Decrypt XML:  XmlCommon.DecryptXML checks for the first key found that can decrypt the xmlData.
        '                       Any more keys to follow are ignored.

        If keys IsNot Nothing AndAlso keys.Count > 0 Then _key = keys(0)
        ' _key has already been taken from keys(0) at this point. A first-time instance with no
        ' blob can still be encrypted when it is saved.
        If String.IsNullOrEmpty(XMLdata) Then
            ' Ready for that first time import. Let the XML blob get created with new data.
            _Modified = True
            Return
        End If

        'Decrypt
        Dim errCount As Integer
        ' DecryptXML fills errCount. Whatever text it returns must be well-formed XML, or
        ' ConvertXMLtoProperties throws and the constructor fails.
        Dim decryptedXML As String = XmlCommon.DecryptXML(XMLdata, keys, errCount)
        ConvertXMLtoProperties(decryptedXML)
        ' Loading skips the setters. An empty blob and this check are the only ways a newly built
        ' instance starts with Modified True.
        If errCount > 0 Then
            ' Key used was not for the first key in the list. Therefore reencrypt the XML with the primary 
            '   active key to all future updates of the XML data will occur with the first active key.
            _Modified = True
        End If
        Return
    End Sub ' New

    ''' <summary>
    ''' Encryption runs on every call, whatever the value of Modified. Callers decide whether to
    ''' save.
    ''' </summary>
    Public Function GetXMLdataEncrypted() As String
        ' Returns XML string, encrypted using the first key passed in the ctor..
        '  _key     - Must not be empty; else XML will encrypt to an empty string
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function ' GetXMLdataEncrypted

    Public Function GetXMLdata() As String
        ' Returns XML string formated as XMLblob value to be stored in the underlying data store.
        '   Unencrypted.
        Dim XMLstring As String

        Try
            Using sw As New System.IO.StringWriter()
                Using w As New System.Xml.XmlTextWriter(sw)
                    w.Formatting = System.Xml.Formatting.None
                    w.WriteStartDocument()
                    w.WriteStartElement("FenrirexLDAP")

                    ' These element names are the stored format and must match the names read in
                    ' ConvertXMLtoProperties. Renaming only one side leaves existing blobs
                    ' unreadable for that value.
                    XmlCommon.WriteXMLElement(w, "PinPassPIN", _pinPassPIN)

                    XmlCommon.WriteXMLElement(w, "PinPassLastLogins", _pinPassLastLogins)

                    XmlCommon.WriteXMLElement(w, "PinPassPINMustChange", _pinPassPINMustChange)

                    ' Rename PinPassMinNumberOfDigits (number of digits in OTP) to PinPassOTPLength
                    ' Simplify OTP Length for a more clear description.
                    XmlCommon.WriteXMLElement(w, "PinPassOTPLength", _pinPassOTPLength)

                    XmlCommon.WriteXMLElement(w, "PinPassPINisADpassword", _pinPassPINisADpassword)

                    XmlCommon.WriteXMLElement(w, "PinPassTokenBuffer", _pinPassTokenBuffer)

                    XmlCommon.WriteXMLElement(w, "PinPassTokenLifespan", _pinPassTokenLifespan)

                    w.WriteEndElement()
                    w.WriteEndDocument()
                    w.Flush()
                    w.Close()
                    sw.Flush()
                    ' Get the string.
                    XMLstring = sw.ToString()
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try

        Return XMLstring
    End Function   ' GetXMLdata

    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'Converts XML into properties
        Dim xmlDOC As System.Xml.XmlDocument
        Dim xmlR As System.IO.StringReader

        Try
            xmlR = New System.IO.StringReader(XMLString)
            xmlDOC = New System.Xml.XmlDocument()
            xmlDOC.XmlResolver = Nothing
            ' With no resolver, loading never fetches external DTDs or entities that the blob
            ' names.
            xmlDOC.Load(xmlR)

        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDOC IsNot Nothing Then
            Try
                ' A missing or empty PinPassPIN element, or a read error, sets the PIN to
                ' String.Empty. The other fields instead keep their value in that case.
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPassPIN/node()")
                If element IsNot Nothing Then
                    _pinPassPIN = element.Value
                Else
                    _pinPassPIN = String.Empty
                End If
            Catch ex As Exception
                _pinPassPIN = String.Empty
            End Try

            ' PinPassLastLogins values
            Try
                Dim elements As System.Xml.XmlNodeList
                ' Array items are read as child elements that have the same name as their parent.
                ' For example,
                ' <PinPassLastLogins><PinPassLastLogins>a</PinPassLastLogins></PinPassLastLogins>
                ' loads as {"a"}. An absent element gives a zero-length array, not Nothing.
                elements = xmlDOC.SelectNodes("//PinPassLastLogins/PinPassLastLogins")

                If elements IsNot Nothing Then
                    Dim listOfElements As New List(Of String)
                    If elements.Count > 0 Then
                        For Each node As System.Xml.XmlNode In elements
                            listOfElements.Add(node.InnerText)
                        Next
                    End If
                    _pinPassLastLogins = listOfElements.ToArray
                End If
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPassPINMustChange/node()")
                ' The text is converted to Boolean implicitly. Text such as "yes" throws, the
                ' Catch swallows it, and the field keeps its previous value.
                If element IsNot Nothing Then _
                    _pinPassPINMustChange = element.Value
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPassOTPLength/node()")
                If element IsNot Nothing Then
                    _pinPassOTPLength = element.Value
                Else
                    ' This is a fallback for blobs that carry PinPassMinNumberOfDigits instead.
                    ' Reading that name does not set Modified, so the blob keeps that name until
                    ' some other change is saved.
                    element = xmlDOC.SelectSingleNode("//PinPassMinNumberOfDigits/node()")
                    If element IsNot Nothing Then _pinPassOTPLength = element.Value
                End If
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPassPINisADpassword/node()")
                If element IsNot Nothing Then _pinPassPINisADpassword = element.Value
            Catch ex As Exception
            End Try

            Try
                Dim elements As System.Xml.XmlNodeList
                ' This uses the same layout as PinPassLastLogins. A blob with no outstanding codes
                ' loads as a zero-length array.
                elements = xmlDOC.SelectNodes("//PinPassTokenBuffer/PinPassTokenBuffer")

                If elements IsNot Nothing Then
                    Dim listOfElements As New List(Of String)
                    If elements.Count > 0 Then
                        For Each node As System.Xml.XmlNode In elements
                            listOfElements.Add(node.InnerText)
                        Next
                    End If
                    _pinPassTokenBuffer = listOfElements.ToArray
                End If
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPassTokenLifespan/node()")
                If element IsNot Nothing Then _pinPassTokenLifespan = element.Value
            Catch ex As Exception
            End Try

        End If

    End Sub 'ConvertXMLtoProperties

End Class
