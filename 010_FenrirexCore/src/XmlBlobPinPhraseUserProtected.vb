''' <summary>
''' Holds the protected phrase-challenge data: past answers, the answer set, outstanding codes and
''' their length and lifespan. Everything is saved as one blob encrypted with keys(0).
''' </summary>
Friend Class XmlBlobPinPhraseUserProtected
    Private _pinPhraseLastLogins() As String ' Array to hold the last answers used
    Private _pinPhraseAnswers() As String
    Private _pinPhraseCodeLength As Integer
    Private _pinPhraseTokenBuffer() As String   ' Array to hold a buffer of any outstanding Codes
    Private _pinPhraseTokenLifespan As Integer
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

    Public Property PinPhraseLastLogins As String()
        Get
            ' This returns the stored array itself. Editing its elements skips the setter and does
            ' not set Modified.
            Return _pinPhraseLastLogins
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Not Common.IsArraySame(Value, _pinPhraseLastLogins) Then
                _pinPhraseLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseAnswers As String()
        Get
            Return _pinPhraseAnswers
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Not Common.IsArraySame(Value, _pinPhraseAnswers) Then
                _pinPhraseAnswers = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseCodeLength As Integer
        Get
            Return _pinPhraseCodeLength
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseCodeLength Then
                _pinPhraseCodeLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseTokenBuffer As String()
        Get
            Return _pinPhraseTokenBuffer
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Not Common.IsArraySame(Value, _pinPhraseTokenBuffer) Then
                _pinPhraseTokenBuffer = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseTokenLifespan As Integer
        Get
            Return _pinPhraseTokenLifespan
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseTokenLifespan Then
                _pinPhraseTokenLifespan = Value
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
        ' _key is already set at this point, so a first-time instance with no blob still encrypts
        ' with keys(0) when saved.
        If String.IsNullOrEmpty(XMLdata) Then
            ' Ready for that first time import. Let the XML blob get created with new data.
            _Modified = True
            Return
        End If

        Dim errCount As Integer
        ' DecryptXML fills errCount. The decrypted text must be well-formed XML, or the
        ' constructor fails in ConvertXMLtoProperties.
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

    Public Function GetXMLdataEncrypted() As String
        ' Returns encrypted XML string formated as XMLblob value to be stored in the underlying datastore.
        ' _key  - Used to encrypt the output XML.
        '           Note: If _key is empty, then nothing will be encrypted.
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function

    Public Function GetXMLdata() As String
        ' Returns XML string formated as XMLblob value to be stored in the underlying datastore.
        Dim XMLstring As String

        Try
            Using sw As New System.IO.StringWriter()
                Using w As New System.Xml.XmlTextWriter(sw)
                    w.Formatting = System.Xml.Formatting.None
                    w.WriteStartDocument()
                    w.WriteStartElement("FenrirexLDAP")

                    ' These element names are the stored format and must match the names read in
                    ' ConvertXMLtoProperties.
                    XmlCommon.WriteXMLElement(w, "PinPhraseLastLogins", _pinPhraseLastLogins)
                    XmlCommon.WriteXMLElement(w, "PinPhraseAnswers", _pinPhraseAnswers)

                    ' Rename PinPhraseMinNumberOfCharacters (number of characters in phrase code) to PhraseCodeLength
                    XmlCommon.WriteXMLElement(w, "PhraseCodeLength", _pinPhraseCodeLength)
                    XmlCommon.WriteXMLElement(w, "PinPhraseTokenBuffer", _pinPhraseTokenBuffer)
                    XmlCommon.WriteXMLElement(w, "PinPhraseTokenLifespan", _pinPhraseTokenLifespan)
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

    End Function

    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'Converts XML into properties
        Dim xmlDOC As System.Xml.XmlDocument
        Dim xmlR As System.IO.StringReader

        Try
            xmlR = New System.IO.StringReader(XMLString)
            xmlDOC = New System.Xml.XmlDocument()
            xmlDOC.XmlResolver = Nothing
            xmlDOC.Load(xmlR)

        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDOC IsNot Nothing Then

            ' PinPhraseLastLogins values
            Try
                Dim elements As System.Xml.XmlNodeList
                ' Items are child elements with the same name as their parent. For example,
                ' <PinPhraseLastLogins><PinPhraseLastLogins>x</PinPhraseLastLogins></PinPhraseLastLogins>
                ' loads as {"x"}. An absent element gives a zero-length array.
                elements = xmlDOC.SelectNodes("//PinPhraseLastLogins/PinPhraseLastLogins")

                If elements IsNot Nothing Then
                    Dim listOfElements As New List(Of String)
                    If elements.Count > 0 Then
                        For Each node As System.Xml.XmlNode In elements
                            listOfElements.Add(node.InnerText)
                        Next
                    End If
                    _pinPhraseLastLogins = listOfElements.ToArray
                End If
            Catch ex As Exception
            End Try


            Try
                Dim elements As System.Xml.XmlNodeList
                ' An absent PinPhraseAnswers element loads as a zero-length array, not Nothing.
                elements = xmlDOC.SelectNodes("//PinPhraseAnswers/PinPhraseAnswers")

                If elements IsNot Nothing Then
                    Dim listOfElements As New List(Of String)
                    If elements.Count > 0 Then
                        For Each node As System.Xml.XmlNode In elements
                            listOfElements.Add(node.InnerText)
                        Next
                    End If
                    _pinPhraseAnswers = listOfElements.ToArray
                End If
            Catch ex As Exception
            End Try


            Try
                ' This value is stored as PhraseCodeLength, not PinPhraseCodeLength, and the read
                ' must use that exact name.
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PhraseCodeLength/node()")
                If element IsNot Nothing Then
                    _pinPhraseCodeLength = element.Value
                Else
                    ' This is a fallback for blobs that carry PinPhraseMinNumberOfCharacters
                    ' instead. Reading it does not set Modified, so that name stays stored until
                    ' another change is saved.
                    element = xmlDOC.SelectSingleNode("//PinPhraseMinNumberOfCharacters/node()")
                    If element IsNot Nothing Then _pinPhraseCodeLength = element.Value
                End If
            Catch ex As Exception
            End Try


            ' PinPhraseTokenBuffer values
            Try
                Dim elements As System.Xml.XmlNodeList
                ' An empty code buffer loads as a zero-length array.
                elements = xmlDOC.SelectNodes("//PinPhraseTokenBuffer/PinPhraseTokenBuffer")

                If elements IsNot Nothing Then
                    Dim listOfElements As New List(Of String)
                    If elements.Count > 0 Then
                        For Each node As System.Xml.XmlNode In elements
                            listOfElements.Add(node.InnerText)
                        Next
                    End If
                    _pinPhraseTokenBuffer = listOfElements.ToArray
                End If
            Catch ex As Exception
            End Try


            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseTokenLifespan/node()")
                ' Text that does not convert to Integer is skipped, and the lifespan stays 0.
                If element IsNot Nothing Then _
                    _pinPhraseTokenLifespan = element.Value
            Catch ex As Exception
            End Try

        End If
    End Sub ' ConvertXMLtoProperties

End Class
