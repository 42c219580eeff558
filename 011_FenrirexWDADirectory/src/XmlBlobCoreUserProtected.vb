' Decrypts a protected user XML blob with a list of keys and parses it into typed fields covering
' bad logins, tokens, seeds and emergency override state. The constructor passes the encrypted
' text to XmlCommon.DecryptXML. It then parses the result the same way as the unprotected blob,
' using the SelectSingleNodeValue extensions with fixed defaults. The setters store a value only
' when it differs, but unlike the unprotected blob, nothing records that a change happened.
Imports System.Collections.Generic
Imports System.Xml
Imports Fenrirex.Core

Public Class XmlBlobCoreUserProtected
#Region "Variables"
    ''' <summary>
    ''' Nothing until set or parsed; after a successful parse it holds an array, which may be empty.
    ''' </summary>
    Private _badLogins() As DateTime
    Private _mobileNumber As String
    Private _tokenIDs() As String
    Private _userSeed As String
    Private _enableRemoteSeed As Boolean
    Private _encryptedADpassword As String
    Private _emergencyOverrideEnabled As Boolean
    Private _emergencyOverrideExpiryMethod As Integer
    Private _emergencyOverrideUseADpassword As Boolean
    Private _emergencyOverrideCode As String
    Private _emergencyOverrideSet As DateTime
    Private _emergencyOverrideUses As Integer
#End Region

#Region "Properties"
    Public Property BadLogins As DateTime()
        Get
            Return _badLogins
        End Get
        Set(ByVal Value As DateTime())
            If Not Core.Common.IsArraySame(Value, _badLogins) Then
                ' Nothing is stored unless IsArraySame reports a difference. A Nothing value is
                ' then stored as a zero-length array, so readers can iterate without a null check.
                If Value Is Nothing Then
                    Dim empty As List(Of DateTime) = New List(Of DateTime)
                    _badLogins = empty.ToArray
                Else
                    _badLogins = Value
                End If
            End If
        End Set
    End Property

    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so assigning "" to
            ' a field that is Nothing leaves it Nothing.
            If Value <> _mobileNumber Then
                _mobileNumber = Value
            End If
        End Set
    End Property

    Public Property TokenIDs As String()
        Get
            Return _tokenIDs
        End Get
        Set(ByVal Value As String())
            If Not Core.Common.IsArraySame(Value, _tokenIDs) Then
                _tokenIDs = Value
            End If
        End Set
    End Property

    Public Property UserSeed As String
        Get
            Return _userSeed
        End Get
        Set(ByVal Value As String)
            If Value <> _userSeed Then
                _userSeed = Value
            End If
        End Set
    End Property

    Public Property EnableRemoteSeed As Boolean
        Get
            Return _enableRemoteSeed
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _enableRemoteSeed Then
                _enableRemoteSeed = Value
            End If
        End Set
    End Property

    Public Property OnlineVaultAdPassword As String
        Get
            Return _encryptedADpassword
        End Get
        Set(ByVal Value As String)
            If Value <> _encryptedADpassword Then
                _encryptedADpassword = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideEnabled As Boolean
        Get
            Return _emergencyOverrideEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _emergencyOverrideEnabled Then
                _emergencyOverrideEnabled = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideExpiryMethod As Integer
        Get
            Return _emergencyOverrideExpiryMethod
        End Get
        Set(ByVal Value As Integer)
            If Value <> _emergencyOverrideExpiryMethod Then
                _emergencyOverrideExpiryMethod = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideUseADpassword As Boolean
        Get
            Return _emergencyOverrideUseADpassword
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _emergencyOverrideUseADpassword Then
                _emergencyOverrideUseADpassword = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideCode As String
        Get
            Return _emergencyOverrideCode
        End Get
        Set(ByVal Value As String)
            If Value <> _emergencyOverrideCode Then
                _emergencyOverrideCode = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideSet As DateTime
        Get
            Return _emergencyOverrideSet
        End Get
        Set(ByVal Value As DateTime)
            If Value <> _emergencyOverrideSet Then
                _emergencyOverrideSet = Value
            End If
        End Set
    End Property

    Public Property EmergencyOverrideUses As Integer
        Get
            Return _emergencyOverrideUses
        End Get
        Set(ByVal Value As Integer)
            If Value <> _emergencyOverrideUses Then
                _emergencyOverrideUses = Value
            End If
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New(XMLdata As String, ByRef keys As List(Of String))
        Dim keynumber As Integer
        ' An empty XMLdata skips decryption and leaves every field at its type default: Nothing
        ' for strings and arrays, False, 0 and DateTime.MinValue.
        If XMLdata.Length > 0 Then
            ' The decrypted text must be well-formed XML, or ConvertXmlToProperties throws an
            ' ApplicationException.
            Dim decryptedXMLdata As String = XmlCommon.DecryptXML(XMLdata, keys, keynumber)

            ConvertXmlToProperties(decryptedXMLdata)
        End If
    End Sub
#End Region

#Region "Private"
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)
        Dim xmlReader As System.IO.StringReader
        Dim xmlDoc As XmlDocument

        Try
            xmlReader = New System.IO.StringReader(XMLString)
            xmlDoc = New XmlDocument()
            xmlDoc.Load(xmlReader)
        Catch ex As Exception
            ' Wrapping keeps the parser's message, and the exception ends construction, so no
            ' partly parsed object is returned.
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDoc IsNot Nothing Then
            'Get values from the XML string
            Try
                ' Entries are nested elements of the same name, and each InnerText is converted
                ' with Core.Common.GetDateFromString. For example,
                ' <BadLogins><BadLogins>x</BadLogins><BadLogins>y</BadLogins></BadLogins> gives
                ' two dates.
                Dim xmlList As XmlNodeList = xmlDoc.SelectNodes("//BadLogins/BadLogins")
                Dim items As List(Of DateTime) = New List(Of DateTime)

                If xmlList.Count > 0 Then

                    For Each node As XmlNode In xmlList
                        items.Add(Core.Common.GetDateFromString(node.InnerText))
                    Next

                End If

                ' The array is assigned only after every entry converts. An exception from any
                ' entry is swallowed and leaves _badLogins as it was, which is Nothing on a new
                ' object.
                _badLogins = items.ToArray
            Catch ex As Exception

            End Try

            ' Absent strings become String.Empty here, unlike the Nothing left by an empty
            ' constructor input.
            _mobileNumber = xmlDoc.SelectSingleNodeValue("//MobileNumber/node()", String.Empty)
            Try
                Dim xmlList As XmlNodeList = xmlDoc.SelectNodes("//TokenIDs/TokenIDs")
                Dim items As List(Of String) = New List(Of String)

                If xmlList.Count > 0 Then

                    For Each node As XmlNode In xmlList
                        items.Add(node.InnerText)
                    Next

                End If

                ' As with bad logins, any exception leaves _tokenIDs unchanged, and no entries
                ' give an empty array.
                _tokenIDs = items.ToArray
            Catch ex As Exception

            End Try

            _userSeed = xmlDoc.SelectSingleNodeValue("//UserSeed/node()", String.Empty)
            _enableRemoteSeed = xmlDoc.SelectSingleNodeValue("//EnableRemoteSeed/node()", False)
            ' The EncryptedADpassword element feeds the OnlineVaultAdPassword property.
            _encryptedADpassword = xmlDoc.SelectSingleNodeValue("//EncryptedADpassword/node()", String.Empty)
            _emergencyOverrideEnabled = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideEnabled/node()", False)
            _emergencyOverrideExpiryMethod = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideExpiryMethod/node()", 0)
            _emergencyOverrideUseADpassword = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideUseADpassword/node()", False)
            _emergencyOverrideCode = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideCode/node()", String.Empty)
            ' Parsed through the DateTime overload, so a missing or unreadable value becomes
            ' DateTime.MinValue.
            _emergencyOverrideSet = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideSet/node()", DateTime.MinValue)
            ' Integer values go through CInt, so text that does not convert, such as "abc", yields
            ' 0.
            _emergencyOverrideUses = xmlDoc.SelectSingleNodeValue("//EmergencyOverrideUses/node()", 0)
        End If
    End Sub
#End Region
End Class
