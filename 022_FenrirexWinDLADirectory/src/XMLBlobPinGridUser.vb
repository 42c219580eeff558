Imports System.IO
Imports System.Xml

''' <summary>
''' Holds PinGrid attributes that are stored in extensionAttributes that are USER based (user can view, but cannot change).
''' <para>Assuming you could make an exact clone of a user, they would be able to view, but not change the information of these attributes (either directly (ie. entered at their profile settings) or indirectly through getter/setter code that business logic can not redirect.</para>
''' </summary>
Public Class XMLBlobPinGridUser


#Region "Properties"

    ''' <summary>
    ''' Fields start at False and 0; any element missing or unreadable in the XML leaves its
    ''' field at that default.
    ''' </summary>
    Private _pinGridMIPMustChange As Boolean
    Private _pinGridMIPNeverExpires As Boolean
    Private _pinGridRequireRemoteSeed As Boolean
    Private _pinGridRequire2FA As Boolean
    Private _pinGridEnable2FA As Boolean
    Private _pinGridDelivery As Integer
    Private _pinGridQueueType As Integer


    ''' <summary>
    ''' Only a setter that changes a value, or construction from an empty string, raises this
    ''' flag. Loading XML never does, so a freshly parsed object reads as unmodified.
    ''' </summary>
    Private _modified As Boolean = False
    ''' <summary>
    ''' The public setter lets a caller clear the flag; nothing in this class clears it.
    ''' </summary>
    Public Property Modified() As Boolean
        Get
            Return _modified
        End Get
        Set(ByVal value As Boolean)
            _modified = value
        End Set
    End Property


    Public Property PinGridMIPMustChange() As Boolean
        Get
            Return _pinGridMIPMustChange
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value again leaves Modified untouched, so only real
            ' changes count.
            If value <> _pinGridMIPMustChange Then
                _pinGridMIPMustChange = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPNeverExpires() As Boolean
        Get
            Return _pinGridMIPNeverExpires
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinGridMIPNeverExpires Then
                _pinGridMIPNeverExpires = value
                _modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only: this value can only come from the XML, and with no setter it can never raise
    ''' Modified.
    ''' </summary>
    <Obsolete("This is used for only reading legacy 3.x value. Use EnableRemoteSeed instead.")>
    Public ReadOnly Property PinGridRequireRemoteSeed() As Boolean
        Get
            Return _pinGridRequireRemoteSeed
        End Get
    End Property

    Public Property PinGridRequire2FA() As Boolean
        Get
            Return _pinGridRequire2FA
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinGridRequire2FA Then
                _pinGridRequire2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridEnable2FA() As Boolean
        Get
            Return _pinGridEnable2FA
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinGridEnable2FA Then
                _pinGridEnable2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridDelivery() As Integer
        Get
            Return _pinGridDelivery
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridDelivery Then
                _pinGridDelivery = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridQueueType() As Integer
        Get
            Return _pinGridQueueType
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridQueueType Then
                _pinGridQueueType = value
                _modified = True
            End If
        End Set
    End Property


#End Region

#Region "attribute Handling"

    ''' <summary>
    ''' An empty string marks the object modified so the defaults are treated as unsaved.
    ''' Passing Nothing throws on Length.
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
    ''' A document that fails to load raises ApplicationException carrying only the original
    ''' message text. After that each element is read in its own Try, so one bad value does not
    ''' stop the rest.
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
            ' --- PinGridMIPMustChange --- '
            Try
                ' node() selects the element's first child, so an absent or empty element
                ' gives Nothing; the Value call then throws and is swallowed. CBool accepts
                ' "True" or "false" in any case, and numbers ("0" is False, "2" is True);
                ' other text throws.
                _pinGridMIPMustChange = CBool(xd.SelectSingleNode("//PinGridMIPMustChange/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridMIPNeverExpires --- '
            Try
                _pinGridMIPNeverExpires = CBool(xd.SelectSingleNode("//PinGridMIPNeverExpires/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridRequireRemoteSeed --- '
            Try
                _pinGridRequireRemoteSeed = CBool(xd.SelectSingleNode("//PinGridRequireRemoteSeed/node()").Value)
            Catch ex As Exception
                'Ignored - (just in case a "bad" (empty) value is placed in here)
            End Try
            ' --- PinGridRequire2FA --- '
            Try
                _pinGridRequire2FA = CBool(xd.SelectSingleNode("//PinGridRequire2FA/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridEnable2FA --- '
            Try
                _pinGridEnable2FA = CBool(xd.SelectSingleNode("//PinGridEnable2FA/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridDelivery --- '
            Try
                ' CInt rounds halves to even: "2.5" gives 2, "3.5" gives 4. Non-numeric text
                ' throws and the field stays 0.
                _pinGridDelivery = CInt(xd.SelectSingleNode("//PinGridDelivery/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
            ' --- PinGridQueueType --- '
            Try
                _pinGridQueueType = CInt(xd.SelectSingleNode("//PinGridQueueType/node()").Value)
            Catch ex As Exception
                'Ignored
            End Try
        End If
    End Sub


#End Region

End Class
