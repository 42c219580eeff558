' Holds a user's YubiKey OTP settings (PIN, three flags and a list of last logins) that are kept
' as an encrypted XML blob, and tracks whether any of them changed. The constructor decrypts the
' blob with XmlCommon.DecryptXML and parses the plain XML into the private fields through
' ConvertXMLtoProperties. Each setter updates its field and raises Modified only when the new
' value differs. GetXMLdata writes the fields back as a FenrirexLDAP XML document, and
' GetXMLdataEncrypted encrypts that text with the first key given to the constructor.
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports System

Friend Class XmlBlobYubiKeyOtpUserProtected
    Private _yubiKeyOtpPin As String
    Private _yubiKeyOtpPinIsAdPassword As Boolean
    Private _yubiKeyOtpLastLogins As String()
    Private _yubiKeyOtpPinMustChange As Boolean
    Private _yubiKeyOtpProvisioned As Boolean
    ''' <summary>
    ''' First entry of the constructor's key list, used for all re-encryption; it stays Nothing when
    ''' the list is null or empty.
    ''' </summary>
    Private _key As String
    ''' <summary>
    ''' Set by the constructor on empty input or when decryption reports unknown keys, and by any
    ''' setter that changes a value.
    ''' </summary>
    Private _Modified As Boolean

    ''' <summary>
    ''' Returns true if this object is modified
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
        End Set
    End Property

    Public Property YubiKeyOtpPin As String
        Get
            Return _yubiKeyOtpPin
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning "" to an unset PIN
            ' leaves Modified False.
            If value <> _yubiKeyOtpPin Then
                _yubiKeyOtpPin = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinIsAdPassword As Boolean
        Get
            Return _yubiKeyOtpPinIsAdPassword
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpPinIsAdPassword Then
                _yubiKeyOtpPinIsAdPassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpLastLogins As String()
        Get
            Return _yubiKeyOtpLastLogins
        End Get
        Set(value As String())
            ' Change detection is left to Common.IsArraySame; the caller's array reference is
            ' stored as given, so later edits to its elements do not set Modified.
            If Common.IsArraySame(Of String)(value, _yubiKeyOtpLastLogins) = False Then
                _yubiKeyOtpLastLogins = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinMustChange As Boolean
        Get
            Return _yubiKeyOtpPinMustChange
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpPinMustChange Then
                _yubiKeyOtpPinMustChange = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpProvisioned As Boolean
        Get
            Return _yubiKeyOtpProvisioned
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpProvisioned Then
                _yubiKeyOtpProvisioned = value
                _Modified = True
            End If
        End Set
    End Property

    Public Sub New(XMLdata As String, keys As List(Of String))
        ' Only the first key is kept for writing, but the whole list is passed to DecryptXML.
        If keys IsNot Nothing AndAlso keys.Count > 0 Then _key = keys(0)
        ' With no stored data the fields keep their defaults and the object is flagged Modified.
        If String.IsNullOrEmpty(XMLdata) Then
            _Modified = True
            Exit Sub
        End If

        Dim xml As String
        Dim encountedUnknownKey As Integer
        xml = XmlCommon.DecryptXML(XMLdata, keys, encountedUnknownKey)
        ConvertXMLtoProperties(xml)

        ' DecryptXML fills encountedUnknownKey by reference; a positive count flags Modified even
        ' though no property changed.
        If encountedUnknownKey > 0 Then
            _Modified = True
        End If
    End Sub

    Public Function GetXMLdataEncrypted() As String
        ' If no key was supplied, _key is Nothing and its handling is up to EncryptXML.
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function

    Public Function GetXMLdata() As String
        Try
            Using stringWriter As New StringWriter()
                Using xmlTextWriter As New XmlTextWriter(stringWriter)
                    ' Formatting.None writes no indentation or line breaks.
                    xmlTextWriter.Formatting = Formatting.None
                    xmlTextWriter.WriteStartDocument()
                    xmlTextWriter.WriteStartElement("FenrirexLDAP")

                    ' Element names must match the XPath queries in ConvertXMLtoProperties; their
                    ' order does not matter there, because the reader searches with "//".
                    XmlCommon.WriteXMLElement(xmlTextWriter, "YubiKeyOtpPin", _yubiKeyOtpPin)
                    XmlCommon.WriteXMLElement(xmlTextWriter, "YubiKeyOtpPinIsAdPassword", _yubiKeyOtpPinIsAdPassword)
                    XmlCommon.WriteXMLElement(xmlTextWriter, "YubiKeyOtpPinMustChange", _yubiKeyOtpPinMustChange)
                    XmlCommon.WriteXMLElement(xmlTextWriter, "YubiKeyOtpLastLogins", _yubiKeyOtpLastLogins)
                    XmlCommon.WriteXMLElement(xmlTextWriter, "YubiKeyOtpProvisioned", _yubiKeyOtpProvisioned)

                    xmlTextWriter.WriteEndElement()
                    xmlTextWriter.WriteEndDocument()
                    xmlTextWriter.Flush()
                    xmlTextWriter.Close()
                    stringWriter.Flush()
                    Return stringWriter.ToString()
                End Using
            End Using
        Catch ex As Exception
            ' Any write failure becomes a plain Exception carrying only the inner message.
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try
    End Function

    Private Sub ConvertXMLtoProperties(XMLString As String)
        Dim stringReader As StringReader
        Dim xmlDoc As XmlDocument
        Dim xmlNode As XmlNode
        Try
            stringReader = New StringReader(XMLString)
            xmlDoc = New XmlDocument()
            ' With no resolver, Load does not fetch external DTDs or entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(stringReader)
        Catch ex As Exception
            ' A parse failure leaves the constructor as an ApplicationException.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xmlDoc IsNot Nothing Then
            Try
                ' node() picks the element's first child, its text; an empty element
                ' <YubiKeyOtpPin/> has none, so the PIN becomes String.Empty.
                xmlNode = xmlDoc.SelectSingleNode("//YubiKeyOtpPin/node()")
                If xmlNode IsNot Nothing Then
                    _yubiKeyOtpPin = xmlNode.Value
                Else
                    _yubiKeyOtpPin = String.Empty
                End If
            Catch ex As Exception
                _yubiKeyOtpPin = String.Empty
            End Try

            Try
                xmlNode = xmlDoc.SelectSingleNode("//YubiKeyOtpPinIsAdPassword/node()")
                If xmlNode IsNot Nothing Then
                    ' CBool accepts "True"/"False" and numeric text ("0" gives False, "1" gives
                    ' True); other text throws, is swallowed, and the field keeps its prior value.
                    _yubiKeyOtpPinIsAdPassword = CBool(xmlNode.Value)
                End If
            Catch ex As Exception
            End Try

            Try
                xmlNode = xmlDoc.SelectSingleNode("//YubiKeyOtpPinMustChange/node()")
                If xmlNode IsNot Nothing Then
                    _yubiKeyOtpPinMustChange = CBool(xmlNode.Value)
                End If
            Catch ex As Exception
            End Try

            Try
                xmlNode = xmlDoc.SelectSingleNode("//YubiKeyOtpProvisioned/node()")
                If xmlNode IsNot Nothing Then
                    _yubiKeyOtpProvisioned = CBool(xmlNode.Value)
                End If
            Catch ex As Exception
            End Try

            Try
                ' Entries are child elements of the same name inside the parent; for children "a"
                ' and "b" the result is {"a", "b"}. When none match, SelectNodes gives an empty
                ' list, so the field becomes an empty array, not Nothing.
                Dim xmlNodes As XmlNodeList = xmlDoc.SelectNodes("//YubiKeyOtpLastLogins/YubiKeyOtpLastLogins")
                If xmlNodes IsNot Nothing Then
                    Dim l As New List(Of String)
                    If xmlNodes.Count > 0 Then
                        For Each x As XmlNode In xmlNodes
                            l.Add(x.InnerText)
                        Next
                    End If
                    _yubiKeyOtpLastLogins = l.ToArray
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
