' Builds a set of per-user PIN and one-time-password settings from an encrypted XML string. The
' constructor decrypts the string with XmlCommon.DecryptXML and hands the plain XML to
' ConvertXMLtoProperties, which fills the private fields through XPath lookups. Each field is read
' in its own Try block, so one unreadable value does not stop the others from loading. Afterwards
' the public properties expose the fields, and their setters store a value only when it differs
' from the current one.
Imports System.IO
Imports System.Xml
Imports Fenrirex.Core

Public Class XMLBlobPinPassUserProtected
#Region " Private Fields "

    ' PinPass PIN
    Private _pinPassPIN As String
    ' PinPass LastLogins
    Private _pinPassLastLogins() As String
    ' PinPass PIN has to be changed
    Private _pinPassPINMustChange As Boolean
    ' PinPass OTPLength
    Private _pinPassOTPLength As Integer
    ' PinPass PIN is AD password
    Private _pinPassPINisADpassword As Boolean
    ' PinPass buffer
    Private _pinPassTokenBuffer() As String
    ' PinPass Buffer content Lifespan
    Private _pinPassTokenLifespan As Integer

#End Region

#Region " Properties "

    ''' <summary>
    ''' PinPass PIN
    ''' </summary>
    Public Property PinPassPIN() As String
        Get
            Return Me._pinPassPIN
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and String.Empty as equal, so assigning "" while
            ' the field is Nothing leaves it Nothing.
            If value <> Me._pinPassPIN Then
                Me._pinPassPIN = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass LastLogins
    ''' </summary>
    Public Property PinPassLastLogins() As String()
        Get
            Return Me._pinPassLastLogins
        End Get
        Set(ByVal value As String())
            ' Arrays are stored by reference, not copied, so later changes to the caller's array
            ' also show up here. The getter likewise hands out the internal array itself.
            If Not Core.Common.IsArraySame(value, Me._pinPassLastLogins) Then
                Me._pinPassLastLogins = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass PIN has to be changed
    ''' </summary>
    Public Property PinPassPINMustChange() As Boolean
        Get
            Return Me._pinPassPINMustChange
        End Get
        Set(ByVal value As Boolean)
            If value <> Me._pinPassPINMustChange Then
                Me._pinPassPINMustChange = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass OTPLength
    ''' </summary>
    Public Property PinPassOTPLength() As Integer
        Get
            Return Me._pinPassOTPLength
        End Get
        Set(ByVal value As Integer)
            If value <> Me._pinPassOTPLength Then
                Me._pinPassOTPLength = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass PIN is AD password
    ''' </summary>
    Public Property PinPassPINisADpassword() As Boolean
        Get
            Return Me._pinPassPINisADpassword
        End Get
        Set(ByVal value As Boolean)
            If value <> Me._pinPassPINisADpassword Then
                Me._pinPassPINisADpassword = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass buffer
    ''' </summary>
    Public Property PinPassTokenBuffer() As String()
        Get
            Return Me._pinPassTokenBuffer
        End Get
        Set(ByVal value As String())
            If Not Core.Common.IsArraySame(value, Me._pinPassTokenBuffer) Then
                Me._pinPassTokenBuffer = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPass Buffer content Lifespan
    ''' </summary>
    Public Property PinPassTokenLifespan() As Integer
        Get
            Return Me._pinPassTokenLifespan
        End Get
        Set(ByVal value As Integer)
            If value <> Me._pinPassTokenLifespan Then
                Me._pinPassTokenLifespan = value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Public constructor to put XMLdata into the class and create a fully initialized data object
    ''' </summary>
    ''' <param name="XMLdata">String containing XMLdata.</param>
    ''' <param name="keys">A List of AES Keys for decryption.</param>
    Public Sub New(XMLdata As String, ByRef keys As List(Of String))
        Dim keysused As Integer
        ' XMLdata must not be Nothing, because its Length is read. An empty string skips
        ' decryption, which leaves the PIN and both arrays as Nothing, the flags False and the
        ' integers 0.
        If XMLdata.Length > 0 Then
            ' The decrypted result must be well-formed XML, or ConvertXMLtoProperties raises an
            ' ApplicationException out of this constructor.
            Dim decryptedXML As String = XmlCommon.DecryptXML(XMLdata, keys, keysused)
            ConvertXMLtoProperties(decryptedXML)
        End If
    End Sub

#Region " ConvertToProperties "

    ''' <summary>
    ''' Convert XMLstream to XMLProperties
    ''' </summary>
    ''' <param name="XMLString">String containing XMLdata.</param>
    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        Dim objStrReader As StringReader
        Dim objNodeReader As XmlDocument
        Dim objNode As XmlNode
        Dim objNodes As XmlNodeList
        Dim xmlTextList As List(Of String)

        Try
            objStrReader = New StringReader(XMLString)
            objNodeReader = New XmlDocument
            objNodeReader.Load(objStrReader)
        Catch ex As Exception
            ' Only the original message text is carried into the new exception, so a load failure
            ' always aborts construction.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If objNodeReader IsNot Nothing Then
            'PinPass PIN
            Try
                ' node() returns the first child of the first PinPassPIN element anywhere in the
                ' document. For text content, Value is that text. An empty element has no child,
                ' so the PIN becomes String.Empty.
                objNode = objNodeReader.SelectSingleNode("//PinPassPIN/node()")
                If objNode IsNot Nothing Then
                    _pinPassPIN = objNode.Value
                Else
                    _pinPassPIN = String.Empty
                End If
            Catch ex As Exception
                ' The PIN is the only field that is explicitly reset when its lookup fails. The
                ' other fields keep whatever they held before.
                _pinPassPIN = String.Empty
            End Try

            'PinPass LastLogins
            Try
                ' The selector expects a container with repeated same-named children. For example,
                ' two inner PinPassLastLogins elements holding a and b give {"a", "b"}. When none
                ' are found, the field becomes an empty array rather than Nothing.
                objNodes = objNodeReader.SelectNodes("//PinPassLastLogins/PinPassLastLogins")
                xmlTextList = New List(Of String)
                If objNodes.Count > 0 Then
                    For Each objXnode As XmlNode In objNodes
                        ' InnerText joins all descendant text, so nested markup inside an entry is
                        ' flattened into one string.
                        xmlTextList.Add(objXnode.InnerText)
                    Next
                End If
                _pinPassLastLogins = xmlTextList.ToArray
            Catch ex As Exception
            End Try

            'PinPass PIN has to be changed
            Try
                objNode = objNodeReader.SelectSingleNode("//PinPassPINMustChange/node()")
                If objNode IsNot Nothing Then
                    ' CBool accepts "True" or "False" in any case, or numeric text such as "1",
                    ' which becomes True. Any other text throws, the exception is swallowed, and
                    ' the flag stays False.
                    _pinPassPINMustChange = CBool(objNode.Value)
                End If
            Catch ex As Exception
            End Try

            'PinPass OTPLength
            Try
                ' For example, "6" gives 6. When the element is absent, the older
                ' PinPassMinNumberOfDigits element is read instead. When both exist,
                ' PinPassOTPLength wins.
                objNode = objNodeReader.SelectSingleNode("//PinPassOTPLength/node()")
                If objNode IsNot Nothing Then
                    _pinPassOTPLength = CInt(objNode.Value)
                Else
                    'Backwards compatibility (PinPass OTPLength)
                    objNode = objNodeReader.SelectSingleNode("//PinPassMinNumberOfDigits/node()")
                    If objNode IsNot Nothing Then
                        _pinPassOTPLength = CInt(objNode.Value)
                    End If
                End If
            Catch ex As Exception
            End Try

            'PinPass PIN is AD password
            Try
                objNode = objNodeReader.SelectSingleNode("//PinPassPINisADpassword/node()")
                If objNode IsNot Nothing Then
                    _pinPassPINisADpassword = CBool(objNode.Value)
                End If
            Catch ex As Exception
            End Try

            'PinPass buffer
            Try
                ' Parsed the same way as the last-logins list: one array entry per inner element,
                ' in document order.
                objNodes = objNodeReader.SelectNodes("//PinPassTokenBuffer/PinPassTokenBuffer")
                xmlTextList = New List(Of String)
                If objNodes.Count > 0 Then
                    For Each objXnode As XmlNode In objNodes
                        xmlTextList.Add(objXnode.InnerText)
                    Next
                End If
                _pinPassTokenBuffer = xmlTextList.ToArray
            Catch ex As Exception
            End Try

            'PinPass buffer Lifespan
            Try
                objNode = objNodeReader.SelectSingleNode("//PinPassTokenLifespan/node()")
                If objNode IsNot Nothing Then
                    ' CInt rounds fractional text to the nearest even integer, so "2.5" gives 2.
                    ' Non-numeric text throws and leaves the lifespan at its prior value.
                    _pinPassTokenLifespan = CInt(objNode.Value)
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

#End Region

End Class
