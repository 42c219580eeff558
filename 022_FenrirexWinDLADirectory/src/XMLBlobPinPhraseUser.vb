' Loads PinPhrase settings from a plain XML string into typed fields and uses Modified to track
' whether any of them has changed since loading. The constructor parses straight into the backing
' fields, so a populated blob starts with Modified False. An empty string instead starts with
' every setting at its default and Modified True. Each property setter raises Modified only when
' the new value differs from the stored one. Callers can set or clear Modified directly.
Imports System.IO
Imports System.Xml

''' <summary>
''' Holds PinPhrase attributes that are stored in extensionAttributes that are USER based (user can view, but cannot change).
''' <para>Assuming you could make an exact clone of a user, they would be able to view, but not change the information of these attributes (either directly (ie. entered at their profile settings) or indirectly through getter/setter code that business logic can not redirect.</para>
''' </summary>
Public Class XMLBlobPinPhraseUser


#Region "Properties"

    Private _pinPhraseRequire2FA As Boolean
    Private _pinPhraseEnable2FA As Boolean
    Private _pinPhraseDelivery As Integer
    Private _pinPhraseQueueType As Integer

    Private _pinPhraseAnswersMustChange As Boolean


    ''' <summary>
    ''' Set to True by the constructor on empty input and by any setter that changes a value.
    ''' Parsing writes the fields directly and never touches it.
    ''' </summary>
    Private _modified As Boolean = False
    Public Property Modified() As Boolean
        Get
            Return _modified
        End Get
        Set(ByVal value As Boolean)
            _modified = value
        End Set
    End Property

    Public Property PinPhraseRequire2FA As Boolean
        Get
            Return _pinPhraseRequire2FA
        End Get
        Set(value As Boolean)
            ' Assigning the current value does nothing. For example, with Delivery loaded as 2,
            ' setting 2 keeps Modified False, while setting 3 makes it True.
            If value <> _pinPhraseRequire2FA Then
                _pinPhraseRequire2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseEnable2FA As Boolean
        Get
            Return _pinPhraseEnable2FA
        End Get
        Set(value As Boolean)
            If value <> _pinPhraseEnable2FA Then
                _pinPhraseEnable2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseDelivery As Integer
        Get
            Return _pinPhraseDelivery
        End Get
        Set(value As Integer)
            If value <> _pinPhraseDelivery Then
                _pinPhraseDelivery = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseQueueType As Integer
        Get
            Return _pinPhraseQueueType
        End Get
        Set(value As Integer)
            If value <> _pinPhraseQueueType Then
                _pinPhraseQueueType = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseAnswersMustChange() As Boolean
        Get
            Return _pinPhraseAnswersMustChange
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinPhraseAnswersMustChange Then
                _pinPhraseAnswersMustChange = value
                _modified = True
            End If
        End Set
    End Property


#End Region

#Region "attribute Handling"

    Public Sub New(ByVal XMLdata As String)
        'set the underlying variables to the passed in values.
        If (XMLdata.Length > 0) Then
            ConvertXMLtoProperties(XMLdata)
        Else
            ' An empty blob yields False for every flag and 0 for every number, and reports
            ' Modified True from the start.
            _modified = True
        End If
    End Sub


    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        'first need to load the string into an XMLDocument for processing.
        Dim reader As StringReader
        Dim xd As XmlDocument
        ' A single node variable is reused for every lookup; each block reassigns it before
        ' testing it, so a result from an earlier field is never read.
        Dim node As XmlNode
        Try
            reader = New StringReader(XMLString)

            xd = New XmlDocument()
            xd.Load(reader)
        Catch ex As Exception
            ' Only the original message is carried into the ApplicationException. No field has
            ' been set at this point, so all of them remain at their defaults.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xd IsNot Nothing Then
            ' --- PinPhraseRequire2FA --- '
            Try
                ' Selects the first child node of the first matching element anywhere in the
                ' document. An empty element gives Nothing, and the field keeps its default.
                node = xd.SelectSingleNode("//PinPhraseRequire2FA/node()")
                If node IsNot Nothing Then
                    ' CBool accepts "True" or "False" in any case, and also numeric text, where
                    ' "0" gives False and any other number gives True. Other text throws, and the
                    ' Catch below swallows it.
                    _pinPhraseRequire2FA = CBool(node.Value)
                End If
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseEnable2FA --- '
            Try
                node = xd.SelectSingleNode("//PinPhraseEnable2FA/node()")
                If node IsNot Nothing Then
                    _pinPhraseEnable2FA = CBool(node.Value)
                End If
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseDelivery --- '
            Try
                node = xd.SelectSingleNode("//PinPhraseDelivery/node()")
                If node IsNot Nothing Then
                    ' Numeric text such as "3" is stored as 3; non-numeric text throws and leaves
                    ' the field at 0.
                    _pinPhraseDelivery = CInt(node.Value)
                End If
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseQueueType --- '
            Try
                node = xd.SelectSingleNode("//PinPhraseQueueType/node()")
                If node IsNot Nothing Then
                    _pinPhraseQueueType = CInt(node.Value)
                End If
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPhraseAnswersMustChange --- '
            Try
                node = xd.SelectSingleNode("//PinPhraseAnswersMustChange/node()")
                ' Uses the same conversion rule as the other flags, written on one line.
                If node IsNot Nothing Then _pinPhraseAnswersMustChange = CBool(node.Value)
            Catch ex As Exception
                'Ignored
            End Try
        End If
    End Sub


#End Region

End Class
