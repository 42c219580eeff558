Imports System.IO
Imports System.Xml

''' <summary>
''' Holds PinPass attributes that are stored in extensionAttributes that are USER based (user can view, but cannot change).
''' <para>Assuming you could make an exact clone of a user, they would be able to view, but not change the information of these attributes (either directly (ie. entered at their profile settings) or indirectly through getter/setter code that business logic can not redirect.</para>
''' </summary>
Public Class XMLBlobPinPassUser


#Region "Properties"

    ''' <summary>
    ''' Fields start at False and 0; a missing or unreadable element leaves its field there.
    ''' </summary>
    Private _pinPassRequireRemoteSeed As Boolean

    Private _pinPassDelivery As Integer
    Private _pinPassQueueType As Integer
    Private _pinPassTokensPerMessage As Integer

    ''' <summary>
    ''' Set only by a setter that changes a value or by construction from an empty string.
    ''' Parsing never sets it, and nothing here clears it.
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

    ''' <summary>
    ''' Without a setter, this value comes only from the XML and cannot mark the object
    ''' modified.
    ''' </summary>
    <Obsolete("This is used for only reading legacy 3.x value. Use EnableRemoteSeed instead.")>
    Public ReadOnly Property PinPassRequireRemoteSeed() As Boolean
        Get
            Return _pinPassRequireRemoteSeed
        End Get
    End Property

    Public Property PinPassDelivery() As Integer
        Get
            Return _pinPassDelivery
        End Get
        Set(ByVal value As Integer)
            ' Assigning the same value again leaves Modified alone.
            If value <> _pinPassDelivery Then
                _pinPassDelivery = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPassQueueType() As Integer
        Get
            Return _pinPassQueueType
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPassQueueType Then
                _pinPassQueueType = value
                _modified = True
            End If
        End Set
    End Property


    Public Property PinPassTokensPerMessage() As Integer
        Get
            Return _pinPassTokensPerMessage
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPassTokensPerMessage Then
                _pinPassTokensPerMessage = value
                _modified = True
            End If
        End Set
    End Property

#End Region

#Region "attribute Handling"

    ''' <summary>
    ''' An empty string flags the defaults as unsaved. Nothing throws on Length.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        'set the underlying variables to the passed in values.
        If (XMLdata.Length > 0) Then
            ConvertXMLtoProperties(XMLdata)
        Else
            _modified = True
        End If
    End Sub


    ''' <summary>
    ''' A load failure becomes ApplicationException with only the original message. Each element
    ''' after that is read in its own Try.
    ''' </summary>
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
            ' --- PinPassRequireRemoteSeed --- '
            Try
                _pinPassRequireRemoteSeed = CBool(xd.SelectSingleNode("//PinPassRequireRemoteSeed/node()").Value)
            Catch ex As Exception
                'Ignored - (just in case a "bad" (empty) value is placed in here)
            End Try
            ' --- PinPassDelivery --- '
            Try
                ' An absent or empty element gives Nothing here; the Value call throws and the
                ' field stays 0. CInt rounds halves to even: "2.5" gives 2.
                _pinPassDelivery = CInt(xd.SelectSingleNode("//PinPassDelivery/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPassQueueType --- '
            Try
                _pinPassQueueType = CInt(xd.SelectSingleNode("//PinPassQueueType/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinPassTokensPerMessage --- '
            Try
                _pinPassTokensPerMessage = CInt(xd.SelectSingleNode("//PinPassTokensPerMessage/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
        End If
    End Sub


#End Region

End Class
