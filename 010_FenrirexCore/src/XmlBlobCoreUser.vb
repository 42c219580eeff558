Imports System.Xml
Imports System.IO

''' <summary>
''' This class represents the structure of an XML object used to store key fields of
''' a user
''' </summary>
''' <remarks></remarks>
Friend Class XmlBlobCoreUser

    'Local property variables
    Private _enabled As Boolean
    Private _APL As Integer
    Private _mobilePrivate As Boolean
    Private _validFrom As Date
    Private _validTo As Date
    Private _SMSRetryQueue() As String
    Private _randomiseAdPassword As Boolean
    Private _psmOnly As Boolean

#Region "Private flag"
    ''' <summary>
    ''' Set by the setters only when a value actually changes, and by the constructor for a new
    ''' record. Loading from XML assigns the fields directly and leaves it False.
    ''' </summary>
    Private _Modified As Boolean

    ''' <summary>
    ''' Flag: indicates that one or more properties have been changed
    ''' </summary>
    ''' <value>Read-write: Boolean</value>
    Public Property Modified() As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
        End Set
    End Property

#End Region

#Region "Property Methods"

    ''' <summary>
    ''' Only filled when a loaded record has an Enabled element. GetXMLdata does not write it, so it
    ''' is absent from the next saved record.
    ''' </summary>
    <Obsolete("Readonly for Schema v6 compatability. This is not Set here since Schems v7.")>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
    End Property

    Public Property APL() As Integer
        Get
            Return _APL
        End Get
        Set(value As Integer)
            If value <> _APL Then
                _APL = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MobilePrivate() As Boolean
        Get
            Return _mobilePrivate
        End Get
        Set(value As Boolean)
            If value <> _mobilePrivate Then
                _mobilePrivate = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property ValidFrom() As Date
        Get
            Return _validFrom
        End Get
        Set(value As Date)
            If value <> _validFrom Then
                _validFrom = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property ValidTo() As Date
        Get
            Return _validTo
        End Get
        Set(value As Date)
            If value <> _validTo Then
                _validTo = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSRetryQueue() As String()
        Get
            Return _SMSRetryQueue
        End Get
        Set(value As String())
            ' Arrays go through Common.IsArraySame because <> does not apply to arrays. The stored
            ' array is the caller's instance, not a copy.
            If Common.IsArraySame(Of String)(value, _SMSRetryQueue) = False Then
                _SMSRetryQueue = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPassword() As Boolean
        Get
            Return _randomiseAdPassword
        End Get
        Set(value As Boolean)
            If value <> _randomiseAdPassword Then
                _randomiseAdPassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PsmOnly() As Boolean
        Get
            Return _psmOnly
        End Get
        Set(value As Boolean)
            If _psmOnly <> value Then
                _psmOnly = value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region "Constructor Methods"

    ''' <summary>
    ''' Class constructor that populates all property data using the passed XML 
    ''' </summary>
    ''' <param name="XMLdata">XML representation of user data to populate the property values</param>
    ''' <remarks></remarks>
    Public Sub New(XMLdata As String)

        'Populate class properties from XML
        If String.IsNullOrEmpty(XMLdata) = True Then

            'The class has been constructed with no state data. Set the modified flag.
            _Modified = True

        Else

            'The class has been constructed with state data. Pass it to the XML parser.
            ConvertXMLtoProperties(XMLdata)

        End If

    End Sub

#End Region

#Region "XML Methods"

    ''' <summary>
    ''' Accepts no paramaters. Creates and returns XML String represented by object
    ''' property values.
    ''' </summary>
    ''' <returns>String containing XML that represents the valuse of all class properties</returns>
    ''' <remarks>Maps private variables to an XML string.</remarks>
    Public Function GetXMLdata() As String

        Try
            'Create the Xml text writer object
            Using myStringWriter As New StringWriter
                ' Over a StringWriter the declaration from WriteStartDocument names utf-16. The
                ' text stays a string and is parsed back from a StringReader, so that encoding
                ' name is never acted on.
                Using myWriter As New XmlTextWriter(myStringWriter)

                    'Set the formatting options for the generated XML output
                    myWriter.Formatting = Formatting.None

                    'Start the document
                    myWriter.WriteStartDocument()

                    'Add the root element
                    myWriter.WriteStartElement("FenrirexLDAP")

                    'Save the XML properties
                    XmlCommon.WriteXMLElement(myWriter, "APL", _APL)
                    ' Written as "True"/"False" through the string overload, not as 1/0 through
                    ' the Boolean overload. CType to Boolean accepts this text on read.
                    XmlCommon.WriteXMLElement(myWriter, "MobilePrivate", _mobilePrivate.ToString())
                    ' Read back through Common.GetDateFromString in ConvertXMLtoProperties.
                    XmlCommon.WriteXMLElement(myWriter, "ValidFrom", Common.GetStringFromDate(_validFrom, False))
                    XmlCommon.WriteXMLElement(myWriter, "ValidTo", Common.GetStringFromDate(_validTo, False))
                    ' Nothing and an empty array both write an empty element, and both load back
                    ' as an empty array.
                    XmlCommon.WriteXMLElement(myWriter, "SMSRetryQueue", _SMSRetryQueue)
                    XmlCommon.WriteXMLElement(myWriter, "RandomiseAdPassword", _randomiseAdPassword.ToString())

                    'Close the root element and document
                    myWriter.WriteEndElement()
                    myWriter.WriteEndDocument()

                    'Flush and close the document, then pass it back to the calling class
                    myWriter.Flush()
                    ' Closing the XML writer also closes myStringWriter. ToString still returns
                    ' the buffered text afterwards.
                    myWriter.Close()
                    myStringWriter.Flush()

                    Return myStringWriter.ToString()
                End Using
            End Using

        Catch ex As Exception
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Accepts an XML string as input and uses it to populate all class properties
    ''' </summary>
    ''' <param name="XMLString">String containing the XML data representing the property values of the class</param>
    ''' <remarks></remarks>
    Private Sub ConvertXMLtoProperties(XMLString As String)

        'Read an XMLdocument into a string and convert to a document object
        Dim myReader As StringReader
        Dim myXmlDocument As XmlDocument
        Dim objNodes As XmlNodeList

        Try
            myReader = New StringReader(XMLString)
            myXmlDocument = New XmlDocument()
            ' Stops the parser from fetching external DTDs or entities referenced by the record.
            myXmlDocument.XmlResolver = Nothing
            myXmlDocument.Load(myReader)
        Catch ex As Exception
            ' A parse failure aborts the whole load, whereas a bad field below does not.
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        Dim objNode As XmlNode
        Dim objEnum As IEnumerator

        'Ensure that the XML document has been loaded
        If myXmlDocument IsNot Nothing Then

            'Parse the document into properties

            'Obsolete property is no longer set by user but still returned for back-compatibility
            Try
                ' A failure here is ignored and _enabled keeps False.
                If myXmlDocument.SelectSingleNode("//Enabled/node()") IsNot Nothing Then _enabled = CType(myXmlDocument.SelectSingleNode("//Enabled/node()").Value, Boolean)
            Catch obs As Exception
            End Try

            ' Each field loads in its own Try, so a bad value leaves only that field at its
            ' default. node() is Nothing for an empty element, which also keeps the default.
            Try
                If myXmlDocument.SelectSingleNode("//APL/node()") IsNot Nothing Then _APL = CType(myXmlDocument.SelectSingleNode("//APL/node()").Value, Integer)
            Catch pr1 As Exception
            End Try

            Try
                If myXmlDocument.SelectSingleNode("//MobilePrivate/node()") IsNot Nothing Then _mobilePrivate = CType(myXmlDocument.SelectSingleNode("//MobilePrivate/node()").Value, Boolean)
            Catch pr2 As Exception
            End Try

            Try
                If myXmlDocument.SelectSingleNode("//ValidFrom/node()") IsNot Nothing Then _validFrom = Common.GetDateFromString(CType(myXmlDocument.SelectSingleNode("//ValidFrom/node()").Value, String))
            Catch pr3 As Exception
            End Try

            Try
                If myXmlDocument.SelectSingleNode("//ValidTo/node()") IsNot Nothing Then _validTo = Common.GetDateFromString(CType(myXmlDocument.SelectSingleNode("//ValidTo/node()").Value, String))
            Catch pr4 As Exception
            End Try

            Try
                ' Matches the nested container/entry shape written by the string-array
                ' WriteXMLElement.
                objNodes = myXmlDocument.SelectNodes("//SMSRetryQueue/SMSRetryQueue")
                If objNodes IsNot Nothing Then
                    Dim lstSMSRetryQueue As New List(Of String)
                    If objNodes.Count > 0 Then
                        objEnum = objNodes.GetEnumerator()
                        Do While objEnum.MoveNext
                            objNode = CType(objEnum.Current, XmlNode)
                            lstSMSRetryQueue.Add(objNode.InnerText)
                        Loop
                    End If
                    ' When no entries match, the result is an empty array rather than Nothing.
                    _SMSRetryQueue = lstSMSRetryQueue.ToArray
                End If
            Catch pr5 As Exception
            End Try

            Try
                If myXmlDocument.SelectSingleNode("//RandomiseAdPassword/node()") IsNot Nothing Then _randomiseAdPassword = CType(myXmlDocument.SelectSingleNode("//RandomiseAdPassword/node()").Value, Boolean)
            Catch pr6 As Exception
            End Try
        End If

    End Sub

#End Region

End Class
