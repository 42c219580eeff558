' Decrypts a PinPhrase XML blob with a caller-supplied key list and exposes the recovered login
' list, answers, token buffer, code length and token lifespan as properties. The constructor is
' the only loader. Empty input leaves the arrays as Nothing and the integers at 0; otherwise the
' decrypted text is parsed once into the backing fields. A malformed document raises an
' ApplicationException, while individual missing or bad values are skipped one field at a time.
' Setters replace a value only when it differs, and no modified flag is kept.
Imports Fenrirex.Core
Imports System.IO
Imports System.Xml

''' <summary>
''' Holds PinPhrase attributes that are stored in extensionAttributes that are USER based (user can view, but cannot change).
''' <para>Assuming you could make an exact clone of a user, they would be able to view, but not change the information of these attributes (either directly (ie. entered at their profile settings) or indirectly through getter/setter code that business logic can not redirect.</para>
''' </summary>
Public Class XMLBlobPinPhraseUserProtected


#Region "Properties"

    Private _pinPhraseLastLogins() As String
    Private _pinPhraseAnswers() As String
    Private _pinPhraseCodeLength As Integer
    Private _pinPhraseTokenBuffer() As String
    Private _pinPhraseTokenLifespan As Integer


    ''' <summary>
    ''' The getter returns the stored array itself, so editing its elements changes this object's
    ''' state without passing through the setter.
    ''' </summary>
    Public Property PinPhraseLastLogins() As String()
        Get
            Return _pinPhraseLastLogins
        End Get
        Set(ByVal Value As String())
            ' The reference is replaced only when Core.Common.IsArraySame reports that the arrays
            ' differ.
            If Core.Common.IsArraySame(Value, _pinPhraseLastLogins) = False Then
                _pinPhraseLastLogins = Value
            End If
        End Set
    End Property

    Public Property PinPhraseAnswers() As String()
        Get
            Return _pinPhraseAnswers
        End Get
        Set(ByVal Value As String())
            If Core.Common.IsArraySame(Value, _pinPhraseAnswers) = False Then
                _pinPhraseAnswers = Value
            End If
        End Set
    End Property


    Public Property PinPhraseCodeLength() As Integer
        Get
            Return _pinPhraseCodeLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPhraseCodeLength Then
                _pinPhraseCodeLength = Value
            End If
        End Set
    End Property

    Public Property PinPhraseTokenBuffer() As String()
        Get
            Return _pinPhraseTokenBuffer
        End Get
        Set(ByVal Value As String())
            If Core.Common.IsArraySame(Value, _pinPhraseTokenBuffer) = False Then
                _pinPhraseTokenBuffer = Value
            End If
        End Set
    End Property

    Public Property PinPhraseTokenLifespan() As Integer
        Get
            Return _pinPhraseTokenLifespan
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPhraseTokenLifespan Then
                _pinPhraseTokenLifespan = Value
            End If
        End Set
    End Property

#End Region

#Region "Attributes Handling"

    ''' <summary>
    ''' Anything DecryptXML throws propagates out of the constructor, because no handler surrounds
    ''' it.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As Generic.List(Of String))
        'set the underlying variables to the passed in values.
        If (XMLdata.Length > 0) Then
            Dim updateFlag As Integer
            Dim decXMLData As String = XmlCommon.DecryptXML(XMLdata, keys, updateFlag)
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
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xd IsNot Nothing Then
            Dim node As XmlNode
            ' --- PinPhraseLastLogins --- '
            Dim loginNodes As XmlNodeList
            Try
                ' Matches same-name children nested directly inside a PinPhraseLastLogins parent
                ' and collects their text in document order.
                loginNodes = xd.SelectNodes("//PinPhraseLastLogins/PinPhraseLastLogins")
                Dim lastLogins As New List(Of String)
                If loginNodes.Count > 0 Then
                    For Each loginNode As XmlNode In loginNodes
                        lastLogins.Add(loginNode.InnerText)
                    Next
                End If
                ' Assigned even when nothing matched, so after a parse the field is an empty
                ' array, not Nothing.
                _pinPhraseLastLogins = lastLogins.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseAnswers --- '
            Dim pinPhraseAnswersNodes As XmlNodeList
            Try
                ' Answers are gathered the same way; order is kept, and repeated values are kept
                ' too, since List.Add accepts duplicates.
                pinPhraseAnswersNodes = xd.SelectNodes("//PinPhraseAnswers/PinPhraseAnswers")
                Dim answers As New List(Of String)
                If pinPhraseAnswersNodes.Count > 0 Then
                    For Each answerNode As XmlNode In pinPhraseAnswersNodes
                        answers.Add(answerNode.InnerText)
                    Next
                End If
                _pinPhraseAnswers = answers.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseCodeLength --- '
            Try
                ' PhraseCodeLength takes priority, and PinPhraseMinNumberOfCharacters is consulted
                ' only when it has no child node. A blob holding only
                ' <PinPhraseMinNumberOfCharacters>6</PinPhraseMinNumberOfCharacters> gives 6, and
                ' when both elements are present PhraseCodeLength wins. A non-numeric
                ' PhraseCodeLength throws into the Catch, so the second element is not tried and
                ' the field stays 0.
                node = xd.SelectSingleNode("//PhraseCodeLength/node()")
                If node IsNot Nothing Then
                    _pinPhraseCodeLength = CInt(node.Value)
                Else
                    node = xd.SelectSingleNode("//PinPhraseMinNumberOfCharacters/node()")
                    If node IsNot Nothing Then
                        _pinPhraseCodeLength = CInt(node.Value)
                    End If
                End If
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseTokenBuffer --- '
            Dim pinPhraseTokenBufferNodes As XmlNodeList
            Try
                pinPhraseTokenBufferNodes = xd.SelectNodes("//PinPhraseTokenBuffer/PinPhraseTokenBuffer")
                Dim tokenBuffer As New List(Of String)
                If pinPhraseTokenBufferNodes.Count > 0 Then
                    For Each bufferNode As XmlNode In pinPhraseTokenBufferNodes
                        tokenBuffer.Add(bufferNode.InnerText)
                    Next
                End If
                ' Left as an empty array when no buffer entries exist, following the same rule as
                ' the other lists.
                _pinPhraseTokenBuffer = tokenBuffer.ToArray
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseTokenLifespan --- '
            Try
                node = xd.SelectSingleNode("//PinPhraseTokenLifespan/node()")
                If node IsNot Nothing Then
                    ' Numeric text is stored. An empty element or non-numeric text leaves the
                    ' lifespan at 0.
                    _pinPhraseTokenLifespan = CInt(node.Value)
                End If
            Catch ex As Exception
                'Ignored
            End Try
        End If
    End Sub

#End Region

End Class
