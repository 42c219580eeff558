' Decrypts a PinGrid XML blob with a caller-supplied key list and loads its values into typed
' fields that callers read and replace through properties. The constructor is the only loader. An
' empty string skips decryption and parsing, leaving strings and arrays as Nothing and the numbers
' and date at their defaults; any other string is decrypted and passed to ConvertXMLtoProperties.
' Parsing stops with an exception only when the text is not well-formed XML. Each value is then
' read in its own Try, so a missing or malformed element leaves just that field at its default.
' There is no Modified flag here, and setters only store values that differ.
Imports Fenrirex.Core
Imports System.IO
Imports System.Xml

''' <summary>
''' Holds PinGrid attributes that are stored in extensionAttributes that are USER based (user can view, but cannot change).
''' <para>Assuming you could make an exact clone of a user, they would be able to view, but not change the information of these attributes (either directly (ie. entered at their profile settings) or indirectly through getter/setter code that business logic can not redirect.</para>
''' </summary>
Public Class XMLBlobPinGridUserProtected


#Region "Properties"

    Private _pinGridMIP As String
    Private _pinGridLastLogins() As String
    Private _pinGridMIPCreationDate As Date
    Private _pinGridMatrixNumberOfSquares As Integer
    Private _pinGridMIPHistory() As String
    Private _pinGridTokenBuffer() As String
    Private _pinGridTokenLifespan As Integer


    Public Property PinGridMIP() As String
        Get
            Return _pinGridMIP
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning "" while the field
            ' is Nothing leaves it Nothing.
            If Value <> _pinGridMIP Then
                _pinGridMIP = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the stored array itself, so a caller that edits its elements changes
    ''' this object's state without going through the setter.
    ''' </summary>
    Public Property PinGridLastLogins() As String()
        Get
            Return _pinGridLastLogins
        End Get
        Set(ByVal Value As String())
            ' Equality is decided by Core.Common.IsArraySame; the stored reference is replaced
            ' only when that helper reports a difference, so passing an equal array keeps the
            ' existing instance.
            If Core.Common.IsArraySame(Value, _pinGridLastLogins) = False Then
                _pinGridLastLogins = Value
            End If
        End Set
    End Property

    Public Property PinGridMIPCreationDate() As Date
        Get
            Return _pinGridMIPCreationDate
        End Get
        Set(ByVal Value As Date)
            If Value <> _pinGridMIPCreationDate Then
                _pinGridMIPCreationDate = Value
            End If
        End Set
    End Property

    Public Property PinGridMatrixNumberOfSquares() As Integer
        Get
            Return _pinGridMatrixNumberOfSquares
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixNumberOfSquares Then
                _pinGridMatrixNumberOfSquares = Value
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory() As String()
        Get
            Return _pinGridMIPHistory
        End Get
        Set(ByVal Value As String())
            If Core.Common.IsArraySame(Value, _pinGridMIPHistory) = False Then
                _pinGridMIPHistory = Value
            End If
        End Set
    End Property

    Public Property PinGridTokenBuffer() As String()
        Get
            Return _pinGridTokenBuffer
        End Get
        Set(ByVal Value As String())
            If Core.Common.IsArraySame(Value, _pinGridTokenBuffer) = False Then
                _pinGridTokenBuffer = Value
            End If

        End Set
    End Property

    Public Property PinGridTokenLifespan() As Integer
        Get
            Return _pinGridTokenLifespan
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridTokenLifespan Then
                _pinGridTokenLifespan = Value
            End If
        End Set
    End Property

#End Region

#Region "Attribute Handling"

    ''' <summary>
    ''' Exceptions raised by DecryptXML are not caught here and propagate out of the constructor.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As Generic.List(Of String))
        'set the underlying variables to the passed in values.
        If (XMLdata.Length > 0) Then
            Dim updateFlag As Integer
            ' The plain XML text returned by the decryption helper is what gets parsed; the key
            ' list is passed straight through to it.
            Dim decXMLData As String = Fenrirex.Core.XmlCommon.DecryptXML(XMLdata, keys, updateFlag)
            ConvertXMLtoProperties(decXMLData)
        End If
    End Sub


    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'first need to load the string into an XMLDocument for processing.
        Dim reader As StringReader
        Dim xd As XmlDocument
        Try
            reader = New StringReader(XMLString)

            xd = New XmlDocument()
            xd.Load(reader)
        Catch ex As Exception
            ' Only the message of the underlying error is carried into the ApplicationException,
            ' so callers see one exception type for every XML load failure.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xd IsNot Nothing Then
            Dim node As XmlNode
            ' --- PinGridMIP --- '
            Try
                ' "//PinGridMIP/node()" selects the first child node of the first PinGridMIP
                ' element anywhere in the document; an empty element has no child, so the field is
                ' left unchanged.
                node = xd.SelectSingleNode("//PinGridMIP/node()")
                If node IsNot Nothing Then _pinGridMIP = node.Value
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridLastLogins --- '
            Dim loginNodes As XmlNodeList
            Try
                ' The path matches elements named PinGridLastLogins nested directly inside a
                ' parent of the same name, e.g.
                ' <PinGridLastLogins><PinGridLastLogins>a</PinGridLastLogins><PinGridLastLogins>b</PinGridLastLogins></PinGridLastLogins>
                ' yields {"a","b"} in document order.
                loginNodes = xd.SelectNodes("//PinGridLastLogins/PinGridLastLogins")
                Dim lastLogins As New List(Of String)
                If loginNodes.Count > 0 Then
                    For Each loginNode As XmlNode In loginNodes
                        lastLogins.Add(loginNode.InnerText)
                    Next
                End If
                ' Assigned even when nothing matched, so after a parse this array is empty rather
                ' than Nothing.
                _pinGridLastLogins = lastLogins.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridMIPCreationDate --- '
            Try
                node = xd.SelectSingleNode("//PinGridMIPCreationDate/node()")
                ' Text-to-date conversion is delegated to Core.Common.GetDateFromString; if it
                ' throws, the field keeps the default Date value.
                If node IsNot Nothing Then _pinGridMIPCreationDate = Core.Common.GetDateFromString(node.Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridMatrixNumberOfSquares --- '
            Try
                node = xd.SelectSingleNode("//PinGridMatrixNumberOfSquares/node()")
                ' CInt turns numeric text such as "25" into 25; non-numeric text throws, the Catch
                ' swallows it, and the field stays 0.
                If node IsNot Nothing Then _pinGridMatrixNumberOfSquares = CInt(node.Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridMIPHistory --- '
            Dim mipHistoryNodes As XmlNodeList
            Try
                ' Read the same way as the last-logins list: nested same-name children, in
                ' document order, ending as an empty array when none exist.
                mipHistoryNodes = xd.SelectNodes("//PinGridMIPHistory/PinGridMIPHistory")
                Dim mipHistory As New List(Of String)
                If mipHistoryNodes.Count > 0 Then
                    For Each historyNode As XmlNode In mipHistoryNodes
                        mipHistory.Add(historyNode.InnerText)
                    Next
                End If
                _pinGridMIPHistory = mipHistory.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridTokenBuffer --- '
            Dim pinGridTokenBufferNodes As XmlNodeList
            Try
                pinGridTokenBufferNodes = xd.SelectNodes("//PinGridTokenBuffer/PinGridTokenBuffer")
                Dim tokenBuffer As New List(Of String)
                If pinGridTokenBufferNodes.Count > 0 Then
                    For Each bufferNode As XmlNode In pinGridTokenBufferNodes
                        tokenBuffer.Add(bufferNode.InnerText)
                    Next
                End If
                _pinGridTokenBuffer = tokenBuffer.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridTokenLifespan --- '
            Try
                node = xd.SelectSingleNode("//PinGridTokenLifespan/node()")
                ' The same conversion rule applies as for the matrix size: numeric text is stored,
                ' and anything else leaves 0.
                If node IsNot Nothing Then _pinGridTokenLifespan = CInt(node.Value)
            Catch ex As Exception
                'Ignored
            End Try
        End If
    End Sub

#End Region

End Class
