''' <summary>
''' Holds three integer settings for a user, loads them from an XML string and writes them back, and
''' tracks whether they changed. The constructor parses the given XML through
''' ConvertXMLtoProperties. Given null or empty text, it instead leaves the fields at 0 and marks
''' the object modified. Setters raise Modified only on a real change, and GetXMLdata writes the
''' current fields under a FenrirexLDAP root.
''' </summary>
Friend Class XmlBlobPinPassUser
    Private _pinPassDelivery As Integer
    Private _pinPassQueueType As Integer
    Private _pinPassTokensPerMessage As Integer
    Private _Modified As Boolean

    ''' <summary>
    ''' Only this setter clears the flag; every other write to it in the class sets it to True.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set
            _Modified = Value
        End Set
    End Property

    Public Property PinPassDelivery As Integer
        Get
            Return _pinPassDelivery
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassDelivery Then
                _pinPassDelivery = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassQueueType As Integer
        Get
            Return _pinPassQueueType
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassQueueType Then
                _pinPassQueueType = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokensPerMessage As Integer
        Get
            Return _PinPassTokensPerMessage
        End Get
        Set
            ' Only set _Modified flag if value has actually changed
            If Value <> _pinPassTokensPerMessage Then
                _PinPassTokensPerMessage = Value
                _Modified = True
            End If
        End Set
    End Property


    Public Sub New(ByVal XMLdata As String)
        If String.IsNullOrEmpty(XMLdata) Then
            ' Ready for that first time import. Let the XML blob get created with new data.
            _Modified = True
            Return
        End If

        ' After a good parse Modified stays False, because the fields are assigned directly rather
        ' than through the property setters. Malformed XML throws from ConvertXMLtoProperties.
        ConvertXMLtoProperties(XMLdata)
        Return
    End Sub  ' New

    Public Function GetXMLdata() As String
        'Returns XML string formated as XMLblob value to be stored in the underlying data store.
        Dim XMLstring As String

        Try
            Using sw As New System.IO.StringWriter()
                Using w As New System.Xml.XmlTextWriter(sw)
                    w.Formatting = System.Xml.Formatting.None
                    w.WriteStartDocument()
                    ' The root name is never checked when reading, because reading searches with
                    ' // paths.
                    w.WriteStartElement("FenrirexLDAP")

                    XmlCommon.WriteXMLElement(w, "PinPassDelivery", _pinPassDelivery)
                    XmlCommon.WriteXMLElement(w, "PinPassQueueType", _pinPassQueueType)
                    XmlCommon.WriteXMLElement(w, "PinPassTokensPerMessage", _pinPassTokensPerMessage)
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
            ' Only the caught message is kept; the original exception is not attached as an inner
            ' exception.
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try

        Return XMLstring
    End Function  ' GetXMLdata

    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'Converts XML into properties
        Dim xmlDOC As System.Xml.XmlDocument
        Dim xmlR As System.IO.StringReader

        Try
            xmlR = New System.IO.StringReader(XMLString)
            xmlDOC = New System.Xml.XmlDocument()
            ' With no resolver, Load does not fetch external DTDs or entities referenced by the
            ' text.
            xmlDOC.XmlResolver = Nothing
            xmlDOC.Load(xmlR)

        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDOC IsNot Nothing Then
            Try
                ' node() selects the first child of the first PinPassDelivery element, normally
                ' its text. For <PinPassDelivery>3</PinPassDelivery> the string "3" converts
                ' implicitly to 3, while an empty element has no child and leaves the field
                ' unchanged.
                If xmlDOC.SelectSingleNode("//PinPassDelivery/node()") IsNot Nothing Then _
                    _pinPassDelivery = xmlDOC.SelectSingleNode("//PinPassDelivery/node()").Value
            Catch ex As Exception
            End Try

            ' Each field has its own Try, so text that cannot become an Integer, such as "abc",
            ' raises a cast error that is swallowed and affects only that field.
            Try
                If xmlDOC.SelectSingleNode("//PinPassQueueType/node()") IsNot Nothing Then _
                    _pinPassQueueType = xmlDOC.SelectSingleNode("//PinPassQueueType/node()").Value
            Catch ex As Exception
            End Try

            Try
                If xmlDOC.SelectSingleNode("//PinPassTokensPerMessage/node()") IsNot Nothing Then _
                    _pinPassTokensPerMessage = xmlDOC.SelectSingleNode("//PinPassTokensPerMessage/node()").Value
            Catch ex As Exception
            End Try
        End If

    End Sub 'ConvertXMLtoProperties

End Class
