Imports System.IO
Imports System.Xml

''' <summary>
''' Holds the unencrypted PinGrid settings of one user and tracks whether any of them changed.
''' Loading sets the fields directly, so only a change made through a setter marks it Modified.
''' </summary>
Friend Class XmlBlobPinGridUser
    Private _pinGridMIPMustChange As Boolean
    Private _pinGridMIPNeverExpires As Boolean
    Private _pinGridRequire2FA As Boolean
    Private _pinGridEnable2FA As Boolean
    Private _pinGridDelivery As Integer
    Private _pinGridQueueType As Integer

    Public Property Modified As Boolean

    Public Property PinGridMIPMustChange As Boolean
        Get
            Return _pinGridMIPMustChange
        End Get
        Set
            If Value <> _pinGridMIPMustChange Then
                _pinGridMIPMustChange = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPNeverExpires As Boolean
        Get
            Return _pinGridMIPNeverExpires
        End Get
        Set
            If Value <> _pinGridMIPNeverExpires Then
                _pinGridMIPNeverExpires = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridRequire2FA As Boolean
        Get
            Return _pinGridRequire2FA
        End Get
        Set
            If Value <> _pinGridRequire2FA Then
                _pinGridRequire2FA = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridEnable2FA As Boolean
        Get
            Return _pinGridEnable2FA
        End Get
        Set
            If Value <> _pinGridEnable2FA Then
                _pinGridEnable2FA = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridDelivery As Integer
        Get
            Return _pinGridDelivery
        End Get
        Set
            If Value <> _pinGridDelivery Then
                _pinGridDelivery = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridQueueType As Integer
        Get
            Return _pinGridQueueType
        End Get
        Set
            If Value <> _pinGridQueueType Then
                _pinGridQueueType = Value
                Modified = True
            End If
        End Set
    End Property

    Public Sub New(ByVal XMLdata As String)
        ' No blob yet: Modified, so that the first save writes the defaults.
        If String.IsNullOrEmpty(XMLdata) Then
            Modified = True
            Return
        End If

        Dim xmlDOC As XmlDocument = LoadXml(XMLdata)
        _pinGridMIPMustChange = ReadValue(xmlDOC, "PinGridMIPMustChange", False)
        _pinGridMIPNeverExpires = ReadValue(xmlDOC, "PinGridMIPNeverExpires", False)
        _pinGridRequire2FA = ReadValue(xmlDOC, "PinGridRequire2FA", False)
        _pinGridEnable2FA = ReadValue(xmlDOC, "PinGridEnable2FA", False)
        _pinGridDelivery = ReadValue(xmlDOC, "PinGridDelivery", 0)
        _pinGridQueueType = ReadValue(xmlDOC, "PinGridQueueType", 0)
    End Sub

    Public Function GetXMLdata() As String
        Return WriteXml(Sub(w)
                            WriteXMLElement(w, "PinGridMIPMustChange", _pinGridMIPMustChange)
                            WriteXMLElement(w, "PinGridMIPNeverExpires", _pinGridMIPNeverExpires)
                            WriteXMLElement(w, "PinGridRequire2FA", _pinGridRequire2FA)
                            WriteXMLElement(w, "PinGridEnable2FA", _pinGridEnable2FA)
                            WriteXMLElement(w, "PinGridDelivery", _pinGridDelivery)
                            WriteXMLElement(w, "PinGridQueueType", _pinGridQueueType)
                        End Sub)
    End Function

    ''' <summary>Parses a blob; text that is not XML throws ApplicationException.</summary>
    Friend Shared Function LoadXml(ByVal XMLString As String) As XmlDocument
        ' With no resolver, loading never fetches external DTDs or entities that the blob names.
        Dim xmlDOC As New XmlDocument With {.XmlResolver = Nothing}
        Try
            xmlDOC.LoadXml(XMLString)
        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try
        Return xmlDOC
    End Function

    ''' <summary>As in the other blobs, a missing element, or one that does not convert, gives the default.</summary>
    Friend Shared Function ReadValue(Of T)(xmlDOC As XmlDocument, tagName As String, defaultValue As T) As T
        Try
            Dim node As XmlNode = xmlDOC.SelectSingleNode($"//{tagName}/node()")
            If node IsNot Nothing Then Return CTypeDynamic(Of T)(node.Value)
        Catch ex As Exception
        End Try
        Return defaultValue
    End Function

    ''' <summary>The entries WriteXMLElement writes as child elements named like their container.</summary>
    Friend Shared Function ReadList(xmlDOC As XmlDocument, tagName As String) As String()
        Return (From node As XmlNode In xmlDOC.SelectNodes($"//{tagName}/{tagName}") Select node.InnerText).ToArray
    End Function

    ''' <summary>The blob as stored: the elements written under the FenrirexLDAP root.</summary>
    Friend Shared Function WriteXml(writeElements As Action(Of XmlTextWriter)) As String
        Using sw As New StringWriter(), w As New XmlTextWriter(sw)
            w.Formatting = Formatting.None
            w.WriteStartDocument()
            w.WriteStartElement("FenrirexLDAP")
            writeElements(w)
            w.WriteEndElement()
            w.WriteEndDocument()
            w.Flush()
            Return sw.ToString()
        End Using
    End Function

End Class
