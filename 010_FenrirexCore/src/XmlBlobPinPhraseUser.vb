''' <summary>
''' Holds two Boolean 2FA flags, delivery and queue integers and an answers-must-change flag, read
''' from and written back to an XML string with change tracking. A null or empty string at
''' construction leaves every field at False or 0 and sets Modified. Otherwise
''' ConvertXMLtoProperties fills the fields directly, so Modified stays False. Setters raise
''' Modified only when a value differs, and GetXMLdata emits all five fields under a FenrirexLDAP
''' root. Reading finds each element by name anywhere in the document and tolerates missing or
''' unconvertible ones.
''' </summary>
Friend Class XmlBlobPinPhraseUser
    Private _pinPhraseRequire2FA As Boolean
    Private _pinPhraseEnable2FA As Boolean
    Private _pinPhraseDelivery As Integer
    Private _pinPhraseQueueType As Integer
    Private _pinPhraseAnswersMustChange As Boolean
    Private _Modified As Boolean

    ''' <summary>
    ''' The public setter is the only way to clear the flag; the constructor and value setters only
    ''' ever set it to True.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set
            _Modified = Value
        End Set
    End Property

    Public Property PinPhraseRequire2FA As Boolean
        Get
            Return _pinPhraseRequire2FA
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseRequire2FA Then
                ' Assigning the value already held is a no-op, so writing back freshly loaded
                ' values does not mark the object modified.
                _pinPhraseRequire2FA = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseEnable2FA As Boolean
        Get
            Return _pinPhraseEnable2FA
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseEnable2FA Then
                _pinPhraseEnable2FA = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseDelivery As Integer
        Get
            Return _pinPhraseDelivery
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseDelivery Then
                _pinPhraseDelivery = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseQueueType As Integer
        Get
            Return _pinPhraseQueueType
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseQueueType Then
                _pinPhraseQueueType = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseAnswersMustChange As Boolean
        Get
            Return _pinPhraseAnswersMustChange
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPhraseAnswersMustChange Then
                _pinPhraseAnswersMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Sub New(ByVal XMLdata As String)
        ' Parsing is skipped here because XmlDocument.Load rejects an empty string for lacking a
        ' root element.
        If String.IsNullOrEmpty(XMLdata) Then
            ' Ready for that first time import. Let the XML blob get created with new data.
            _Modified = True
            Return
        End If

        ConvertXMLtoProperties(XMLdata)
        Return
    End Sub  ' New

    Public Function GetXMLdata() As String
        ' Returns XML string formated as XMLblob value to be stored in the underlying data store.
        Dim XMLstring As String

        Try
            Using sw As New System.IO.StringWriter()
                Using w As New System.Xml.XmlTextWriter(sw)
                    w.Formatting = System.Xml.Formatting.None
                    w.WriteStartDocument()
                    w.WriteStartElement("FenrirexLDAP")

                    XmlCommon.WriteXMLElement(w, "PinPhraseRequire2FA", _pinPhraseRequire2FA)

                    XmlCommon.WriteXMLElement(w, "PinPhraseEnable2FA", _pinPhraseEnable2FA)

                    XmlCommon.WriteXMLElement(w, "PinPhraseDelivery", _pinPhraseDelivery)

                    XmlCommon.WriteXMLElement(w, "PinPhraseQueueType", _pinPhraseQueueType)

                    XmlCommon.WriteXMLElement(w, "PinPhraseAnswersMustChange", _pinPhraseAnswersMustChange)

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
            ' Any writer failure is rethrown as a plain Exception carrying only the original
            ' message.
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try

        ' XMLstring is assigned only inside the Try, and every failure rethrows, so this returns
        ' only a fully written document.
        Return XMLstring
    End Function

    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'Converts XML into properties
        Dim xmlDOC As System.Xml.XmlDocument
        Dim xmlR As System.IO.StringReader

        Try
            xmlR = New System.IO.StringReader(XMLString)
            xmlDOC = New System.Xml.XmlDocument()
            ' Clearing the resolver keeps Load from fetching external DTDs or entities named in
            ' the text.
            xmlDOC.XmlResolver = Nothing
            xmlDOC.Load(xmlR)

        Catch ex As Exception
            ' Text that is not well-formed XML, for example "abc", stops the whole load here,
            ' unlike the per-field failures below.
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDOC IsNot Nothing Then
            Try
                ' Only the first matching element's first child is read.
                ' <PinPhraseRequire2FA>True</PinPhraseRequire2FA> yields the text "True", which
                ' converts implicitly to the Boolean True, while <PinPhraseRequire2FA/> has no
                ' child and keeps the default.
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseRequire2FA/node()")
                If element IsNot Nothing Then _
                    _pinPhraseRequire2FA = element.Value
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseEnable2FA/node()")
                If element IsNot Nothing Then _
                    _pinPhraseEnable2FA = element.Value
            Catch ex As Exception
            End Try

            ' The Integer fields convert the same way: "2" becomes 2, and text like "two" throws a
            ' cast error that this Catch swallows, leaving the field unchanged.
            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseDelivery/node()")
                If element IsNot Nothing Then _
                    _pinPhraseDelivery = element.Value
            Catch ex As Exception
            End Try

            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseQueueType/node()")
                If element IsNot Nothing Then _
                    _pinPhraseQueueType = element.Value
            Catch ex As Exception
            End Try

            ' As with every field, a failure here is isolated by its own Try, so earlier fields
            ' keep the values already read.
            Try
                Dim element As System.Xml.XmlNode = xmlDOC.SelectSingleNode("//PinPhraseAnswersMustChange/node()")
                If element IsNot Nothing Then _
                    _pinPhraseAnswersMustChange = element.Value
            Catch ex As Exception
            End Try

        End If
    End Sub ' ConvertXMLtoProperties

End Class
