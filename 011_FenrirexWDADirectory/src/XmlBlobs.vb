' Turns the XML blobs that hold per-user settings for the PinGrid, PinPass and PinPhrase sign-in
' methods into typed objects, with one plain class and one protected class for each method. A
' plain class parses its XML string as given. A protected class first passes its string and key
' list to XmlCommon.DecryptXML and then parses the plaintext it gets back. Parsing loads an
' XmlDocument, reads single values through the SelectSingleNodeValue extension, and rebuilds
' string arrays from repeated child elements. The plain classes keep a Modified flag that their
' setters raise only on a real change, so a caller can tell whether the blob needs writing back;
' the protected classes keep no such flag.
Imports System.IO
Imports System.Xml
Imports Fenrirex.Core

#Region "Enums"

''' <summary>
''' Kinds of stored data. Each method's plain kind is followed at once by its protected kind, so a
''' protected value is always one more than its plain partner (CoreUser 3, CoreUserProtected 4).
''' FenrirexEnabled, at 11, has no partner.
''' </summary>
Public Enum LDAPdataType
    GlobalSettings = 1
    GlobalSettingsProtected = 2
    CoreUser = 3
    CoreUserProtected = 4
    PinGridUser = 5
    PinGridUserProtected = 6
    PinPhraseUser = 7
    PinPhraseUserProtected = 8
    PinPassUser = 9
    PinPassUserProtected = 10
    FenrirexEnabled = 11
End Enum

''' <summary>
''' Device-free one-time-password providers. Off and None share the value 0, so a stored 0 reads
''' back as either name.
''' </summary>
Public Enum DevicelessOtpAuthProviders
    Off = 0
    ''' <summary>
    ''' None is an alias rather than a separate value, so a Select Case cannot have branches for
    ''' both Off and None.
    ''' </summary>
    None = Off
    PinGrid = 1
    PinPhrase = 2
    Push = 3
    Oidc = 4
End Enum

#End Region

#Region "PinGrid"

''' <summary>
''' Clear-text PinGrid settings for one user. Every setter below compares before assigning, so
''' Modified turns True only when a value really changes and stays False when the same value is
''' written again.
''' </summary>
Public Class XmlBlobPinGridUser

    Private _pinGridMIPMustChange As Boolean
    Private _pinGridMIPNeverExpires As Boolean
    Private _pinGridRequireRemoteSeed As Boolean
    Private _pinGridRequire2FA As Boolean
    Private _pinGridEnable2FA As Boolean
    Private _pinGridDelivery As Integer
    Private _pinGridQueueType As Integer
    ''' <summary>
    ''' Dirty flag set by the constructor on empty input and by any setter that changes a value; it
    ''' is never cleared inside this class.
    ''' </summary>
    Private _modified As Boolean

    ''' <summary>
    ''' Public setter so a caller can clear the flag, for example after saving, or force it on;
    ''' unlike the other setters it assigns without comparing.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _modified
        End Get
        Set(value As Boolean)
            _modified = value
        End Set
    End Property

    ''' <summary>
    ''' This setter and the ones after it follow one pattern: a value equal to the current one is
    ''' ignored, and a different one is stored and marks the object Modified.
    ''' </summary>
    Public Property PinGridMIPMustChange As Boolean
        Get
            Return _pinGridMIPMustChange
        End Get
        Set(value As Boolean)
            If value <> _pinGridMIPMustChange Then
                _pinGridMIPMustChange = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPNeverExpires As Boolean
        Get
            Return _pinGridMIPNeverExpires
        End Get
        Set(value As Boolean)
            If value <> _pinGridMIPNeverExpires Then
                _pinGridMIPNeverExpires = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridRequire2FA As Boolean
        Get
            Return _pinGridRequire2FA
        End Get
        Set(value As Boolean)
            If value <> _pinGridRequire2FA Then
                _pinGridRequire2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridEnable2FA As Boolean
        Get
            Return _pinGridEnable2FA
        End Get
        Set(value As Boolean)
            If value <> _pinGridEnable2FA Then
                _pinGridEnable2FA = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridDelivery As Integer
        Get
            Return _pinGridDelivery
        End Get
        Set(value As Integer)
            If value <> _pinGridDelivery Then
                _pinGridDelivery = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinGridQueueType As Integer
        Get
            Return _pinGridQueueType
        End Get
        Set(value As Integer)
            If value <> _pinGridQueueType Then
                _pinGridQueueType = value
                _modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' XMLdata must not be Nothing, because its Length is read directly. An empty string leaves
    ''' every field at its language default (False or 0) and marks the object Modified, so a new
    ''' record counts as needing to be written.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        If XMLdata.Length > 0 Then
            Me.ConvertXmlToProperties(XMLdata)
        Else
            Me._modified = True
        End If
    End Sub

    ''' <summary>
    ''' Fills the backing fields directly instead of going through the properties, so loading from
    ''' XML never sets Modified.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            ' Any load or parse failure is rethrown as an ApplicationException that carries only
            ' the original message, so the original exception type and stack are not passed on.
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then

            ' Each XPath reads the first child node under the named element, wherever that element
            ' sits in the document, and is paired with a fallback value of the field's type (False
            ' for flags, 0 for integers).
            _pinGridMIPMustChange = xmlDoc.SelectSingleNodeValue("//PinGridMIPMustChange/node()", False)
            _pinGridMIPNeverExpires = xmlDoc.SelectSingleNodeValue("//PinGridMIPNeverExpires/node()", False)
            ' This value is read into its field here, but no property below exposes it.
            _pinGridRequireRemoteSeed = xmlDoc.SelectSingleNodeValue("//PinGridRequireRemoteSeed/node()", False)
            _pinGridRequire2FA = xmlDoc.SelectSingleNodeValue("//PinGridRequire2FA/node()", False)
            _pinGridEnable2FA = xmlDoc.SelectSingleNodeValue("//PinGridEnable2FA/node()", False)
            _pinGridDelivery = xmlDoc.SelectSingleNodeValue("//PinGridDelivery/node()", 0)
            _pinGridQueueType = xmlDoc.SelectSingleNodeValue("//PinGridQueueType/node()", 0)

        End If

    End Sub

End Class

''' <summary>
''' Encrypted PinGrid data for one user. Unlike the plain class it has no Modified flag, so its
''' setters only skip unchanged values.
''' </summary>
Public Class XmlBlobPinGridUserProtected
    'this class is the protected XMLBLOB

    Private _pinGridMIP As String
    ''' <summary>
    ''' Array fields stay Nothing until ConvertXmlToProperties succeeds for them; after a successful
    ''' parse they hold an array, which is empty when no matching elements exist.
    ''' </summary>
    Private _pinGridLastLogins() As String
    Private _pinGridMIPCreationDate As Date
    Private _pinGridMatrixNumberOfSquares As Integer
    Private _pinGridMIPHistory() As String
    Private _pinGridTokenBuffer() As String
    Private _pinGridTokenLifespan As Integer

    ''' <summary>
    ''' VB string comparison treats Nothing and "" as equal, so when the field is Nothing, assigning
    ''' "" leaves it as Nothing.
    ''' </summary>
    Public Property PinGridMIP As String
        Get
            Return _pinGridMIP
        End Get
        Set(value As String)
            If value <> _pinGridMIP Then
                _pinGridMIP = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Array setters use Core.Common.IsArraySame to decide whether to replace the stored reference;
    ''' when a new array is stored, it is the caller's array reference itself.
    ''' </summary>
    Public Property PinGridLastLogins As String()
        Get
            Return _pinGridLastLogins
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinGridLastLogins) = False Then
                _pinGridLastLogins = value
            End If
        End Set
    End Property

    Public Property PinGridMIPCreationDate As Date
        Get
            Return _pinGridMIPCreationDate
        End Get
        Set(value As Date)
            If value <> _pinGridMIPCreationDate Then
                _pinGridMIPCreationDate = value
            End If
        End Set
    End Property

    Public Property PinGridMatrixNumberOfSquares As Integer
        Get
            Return _pinGridMatrixNumberOfSquares
        End Get
        Set(value As Integer)
            If value <> _pinGridMatrixNumberOfSquares Then
                _pinGridMatrixNumberOfSquares = value
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory As String()
        Get
            Return _pinGridMIPHistory
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinGridMIPHistory) = False Then
                _pinGridMIPHistory = value
            End If
        End Set
    End Property

    Public Property PinGridTokenBuffer As String()
        Get
            Return _pinGridTokenBuffer
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinGridTokenBuffer) = False Then
                _pinGridTokenBuffer = value
            End If
        End Set
    End Property

    Public Property PinGridTokenLifespan As Integer
        Get
            Return _pinGridTokenLifespan
        End Get
        Set(value As Integer)
            If value <> _pinGridTokenLifespan Then
                _pinGridTokenLifespan = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' keys is passed on to DecryptXML together with the encrypted text. An empty string skips
    ''' decryption and leaves every field at its language default; XMLdata must not be Nothing,
    ''' because Length is read directly.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As List(Of String))
        If XMLdata.Length > 0 Then
            Dim cypherVersion As Integer
            ' cypherVersion receives an output from DecryptXML but is not read afterwards in this
            ' constructor.
            Dim plainXML = XmlCommon.DecryptXML(XMLdata, keys, cypherVersion)
            Me.ConvertXmlToProperties(plainXML)
        End If
    End Sub

    ''' <summary>
    ''' Same loading steps as the plain class, with one difference: each array is built inside its
    ''' own Try, so a failure there is ignored and leaves that field unchanged while the remaining
    ''' fields are still read.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then

            Dim defaultObject As String

            defaultObject = Nothing
            ' A missing MIP falls back to Nothing here, whereas the PinPass class uses
            ' String.Empty as its fallback.
            _pinGridMIP = xmlDoc.SelectSingleNodeValue("//PinGridMIP/node()", defaultObject)

            Dim PinGridLastLoginsNodes As XmlNodeList
            Try
                ' Arrays are stored as a wrapper element with same-named children. For example,
                ' <PinGridLastLogins><PinGridLastLogins>a</PinGridLastLogins><PinGridLastLogins>b</PinGridLastLogins></PinGridLastLogins>
                ' gives {"a","b"}; any depth matches, and the items keep document order.
                PinGridLastLoginsNodes = xmlDoc.SelectNodes("//PinGridLastLogins/PinGridLastLogins")
                Dim PinGridLastLoginslst As New List(Of String)
                If PinGridLastLoginsNodes.Count > 0 Then
                    For Each PinGridLastLogin As XmlNode In PinGridLastLoginsNodes
                        PinGridLastLoginslst.Add(PinGridLastLogin.InnerText)
                    Next
                End If
                ' When there are no matches, the empty list becomes a zero-length array rather
                ' than Nothing, so callers can read Length safely after a successful parse.
                _pinGridLastLogins = PinGridLastLoginslst.ToArray
            Catch ex As Exception
            End Try

            ' DateTime.MinValue is the fallback date, so a blob without a creation date yields
            ' MinValue rather than an error.
            _pinGridMIPCreationDate = xmlDoc.SelectSingleNodeValue("//PinGridMIPCreationDate/node()", DateTime.MinValue)
            _pinGridMatrixNumberOfSquares = xmlDoc.SelectSingleNodeValue("//PinGridMatrixNumberOfSquares/node()", 0)

            Dim PinGridMIPHistoryNodes As XmlNodeList
            Try
                PinGridMIPHistoryNodes = xmlDoc.SelectNodes("//PinGridMIPHistory/PinGridMIPHistory")
                Dim PinGridMIPHistorylst As New List(Of String)
                If PinGridMIPHistoryNodes.Count > 0 Then
                    For Each PinGridMIPHistory As XmlNode In PinGridMIPHistoryNodes
                        PinGridMIPHistorylst.Add(PinGridMIPHistory.InnerText)
                    Next
                End If
                _pinGridMIPHistory = PinGridMIPHistorylst.ToArray
            Catch ex As Exception
            End Try

            Dim PinGridTokenBufferNodes As XmlNodeList
            Try
                ' Each buffered item is taken as the element's InnerText, which concatenates all
                ' text beneath it, so nested markup inside an item is flattened.
                PinGridTokenBufferNodes = xmlDoc.SelectNodes("//PinGridTokenBuffer/PinGridTokenBuffer")
                Dim PinGridTokenBufferlst As New List(Of String)
                If PinGridTokenBufferNodes.Count > 0 Then
                    For Each keytoken As XmlNode In PinGridTokenBufferNodes
                        PinGridTokenBufferlst.Add(keytoken.InnerText)
                    Next
                End If
                _pinGridTokenBuffer = PinGridTokenBufferlst.ToArray
            Catch ex As Exception
            End Try

            _pinGridTokenLifespan = xmlDoc.SelectSingleNodeValue("//PinGridTokenLifespan/node()", 0)

        End If

    End Sub

End Class

#End Region

#Region "PinPass"

''' <summary>
''' Clear-text PinPass settings for one user, built and tracked the same way as XmlBlobPinGridUser:
''' the constructor parses or marks a new record Modified, and setters flag real changes.
''' </summary>
Public Class XmlBlobPinPassUser

    ''' <summary>
    ''' This field is read from XML but no property below exposes it.
    ''' </summary>
    Private _pinPassRequireRemoteSeed As Boolean
    Private _pinPassDelivery As Integer
    Private _pinPassQueueType As Integer
    Private _pinPassTokensPerMessage As Integer
    Private _modified As Boolean

    Public Property Modified As Boolean
        Get
            Return _modified
        End Get
        Set(value As Boolean)
            _modified = value
        End Set
    End Property

    Public Property PinPassDelivery As Integer
        Get
            Return _pinPassDelivery
        End Get
        Set(value As Integer)
            If value <> _pinPassDelivery Then
                _pinPassDelivery = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPassQueueType As Integer
        Get
            Return _pinPassQueueType
        End Get
        Set(value As Integer)
            If value <> _pinPassQueueType Then
                _pinPassQueueType = value
                _modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokensPerMessage As Integer
        Get
            Return _pinPassTokensPerMessage
        End Get
        Set(value As Integer)
            If value <> _pinPassTokensPerMessage Then
                _pinPassTokensPerMessage = value
                _modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty string marks the object Modified with all fields at their defaults; a Nothing
    ''' argument fails on the Length read.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        If XMLdata.Length > 0 Then
            Me.ConvertXmlToProperties(XMLdata)
        Else
            Me._modified = True
        End If
    End Sub

    ''' <summary>
    ''' Writes fields directly, so parsing does not raise Modified; a document that cannot be loaded
    ''' surfaces as an ApplicationException.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then

            _pinPassRequireRemoteSeed = xmlDoc.SelectSingleNodeValue("//PinPassRequireRemoteSeed/node()", False)
            _pinPassDelivery = xmlDoc.SelectSingleNodeValue("//PinPassDelivery/node()", 0)
            _pinPassQueueType = xmlDoc.SelectSingleNodeValue("//PinPassQueueType/node()", 0)
            _pinPassTokensPerMessage = xmlDoc.SelectSingleNodeValue("//PinPassTokensPerMessage/node()", 0)

        End If

    End Sub

End Class

''' <summary>
''' Encrypted PinPass data for one user; it is decrypted in the constructor and has no dirty
''' tracking.
''' </summary>
Public Class XmlBlobPinPassUserProtected
    'this class is the protected XMLBLOB

    Private _pinPassPIN As String
    Private _pinPassLastLogins() As String
    Private _pinPassPINMustChange As Boolean
    Private _pinPassOTPLength As Integer   ' formaly known as pinPassMinNumberOfDigits
    Private _pinPassPINisADpassword As Boolean
    Private _pinPassTokenBuffer() As String
    Private _pinPassTokenLifespan As Integer

    ''' <summary>
    ''' Because of VB string comparison, replacing an empty PIN with Nothing, or Nothing with an
    ''' empty PIN, is treated as no change.
    ''' </summary>
    Public Property PinPassPIN As String
        Get
            Return _pinPassPIN
        End Get
        Set(value As String)
            If value <> _pinPassPIN Then
                _pinPassPIN = value
            End If
        End Set
    End Property

    Public Property PinPassLastLogins As String()
        Get
            Return _pinPassLastLogins
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinPassLastLogins) = False Then
                _pinPassLastLogins = value
            End If
        End Set
    End Property

    Public Property PinPassPINMustChange As Boolean
        Get
            Return _pinPassPINMustChange
        End Get
        Set(value As Boolean)
            If value <> _pinPassPINMustChange Then
                _pinPassPINMustChange = value
            End If
        End Set
    End Property

    Public Property PinPassOTPLength As Integer
        Get
            Return _pinPassOTPLength
        End Get
        Set(value As Integer)
            If value <> _pinPassOTPLength Then
                _pinPassOTPLength = value
            End If
        End Set
    End Property

    Public Property PinPassPINisADpassword As Boolean
        Get
            Return _pinPassPINisADpassword
        End Get
        Set(value As Boolean)
            If value <> _pinPassPINisADpassword Then
                _pinPassPINisADpassword = value
            End If
        End Set
    End Property

    Public Property PinPassTokenBuffer As String()
        Get
            Return _pinPassTokenBuffer
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinPassTokenBuffer) = False Then
                _pinPassTokenBuffer = value
            End If
        End Set
    End Property

    Public Property PinPassTokenLifespan As Integer
        Get
            Return _pinPassTokenLifespan
        End Get
        Set(value As Integer)
            If value <> _pinPassTokenLifespan Then
                _pinPassTokenLifespan = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decrypts with the supplied keys only when XMLdata is non-empty; otherwise the arrays stay
    ''' Nothing and the other fields keep their language defaults.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As List(Of String))
        If XMLdata.Length > 0 Then
            Dim cypherVersion As Integer
            Dim plainXML = XmlCommon.DecryptXML(XMLdata, keys, cypherVersion)
            Me.ConvertXmlToProperties(plainXML)
        End If
    End Sub

    ''' <summary>
    ''' Scalar values come from SelectSingleNodeValue, and each array from its own guarded block, so
    ''' a failure in one array does not stop the fields after it.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then

            ' String.Empty is the fallback, so a blob without a PIN yields "" here, while the
            ' PinGrid MIP yields Nothing.
            _pinPassPIN = xmlDoc.SelectSingleNodeValue("//PinPassPIN/node()", String.Empty)

            Dim PinPassLastLoginsNodes As XmlNodeList
            Try
                PinPassLastLoginsNodes = xmlDoc.SelectNodes("//PinPassLastLogins/PinPassLastLogins")
                Dim PinPassLastLoginslst As New List(Of String)
                If PinPassLastLoginsNodes.Count > 0 Then
                    For Each PinPassLastLogin As XmlNode In PinPassLastLoginsNodes
                        PinPassLastLoginslst.Add(PinPassLastLogin.InnerText)
                    Next
                End If
                _pinPassLastLogins = PinPassLastLoginslst.ToArray
            Catch ex As Exception
            End Try

            _pinPassPINMustChange = xmlDoc.SelectSingleNodeValue("//PinPassPINMustChange/node()", False)
            ' Both the current element name and the older PinPassMinNumberOfDigits name are
            ' supplied, so blobs written under either name still fill this field; 0 is used when
            ' neither is found.
            _pinPassOTPLength = xmlDoc.SelectSingleNodeValue("//PinPassOTPLength/node()", "//PinPassMinNumberOfDigits/node()", 0)
            _pinPassPINisADpassword = xmlDoc.SelectSingleNodeValue("//PinPassPINisADpassword/node()", False)

            Dim PinPassTokenBufferNodes As XmlNodeList
            Try
                ' Token buffer items are repeated PinPassTokenBuffer children inside a
                ' PinPassTokenBuffer wrapper, read in document order.
                PinPassTokenBufferNodes = xmlDoc.SelectNodes("//PinPassTokenBuffer/PinPassTokenBuffer")
                Dim PinPassTokenBufferlst As New List(Of String)
                If PinPassTokenBufferNodes.Count > 0 Then
                    For Each PinPassTokenBuffer As XmlNode In PinPassTokenBufferNodes
                        PinPassTokenBufferlst.Add(PinPassTokenBuffer.InnerText)
                    Next
                End If
                _pinPassTokenBuffer = PinPassTokenBufferlst.ToArray
            Catch ex As Exception
            End Try

            _pinPassTokenLifespan = xmlDoc.SelectSingleNodeValue("//PinPassTokenLifespan/node()", 0)

        End If

    End Sub

End Class

#End Region

#Region "PinPhrase"

''' <summary>
''' Clear-text PinPhrase settings for one user, with the same change tracking as the other plain
''' classes: only setters that store a different value mark the object Modified.
''' </summary>
Public Class XmlBlobPinPhraseUser

    Private _pinPhraseRequire2FA As Boolean
    Private _pinPhraseEnable2FA As Boolean
    Private _pinPhraseDelivery As Integer
    Private _pinPhraseQueueType As Integer
    Private _pinPhraseAnswersMustChange As Boolean
    Private _modified As Boolean

    Public Property Modified As Boolean
        Get
            Return _modified
        End Get
        Set(value As Boolean)
            _modified = value
        End Set
    End Property

    Public Property PinPhraseRequire2FA As Boolean
        Get
            Return _pinPhraseRequire2FA
        End Get
        Set(value As Boolean)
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

    Public Property PinPhraseAnswersMustChange As Boolean
        Get
            Return _pinPhraseAnswersMustChange
        End Get
        Set(value As Boolean)
            If value <> _pinPhraseAnswersMustChange Then
                _pinPhraseAnswersMustChange = value
                _modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-empty string is parsed without raising Modified; an empty one produces a default
    ''' object flagged Modified so that it gets written.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        If XMLdata.Length > 0 Then
            Me.ConvertXmlToProperties(XMLdata)
        Else
            Me._modified = True
        End If
    End Sub

    ''' <summary>
    ''' Loading errors are rethrown as ApplicationException; once the document loads, every field is
    ''' filled from its element or from its fallback.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then
            _pinPhraseRequire2FA = xmlDoc.SelectSingleNodeValue("//PinPhraseRequire2FA/node()", False)
            _pinPhraseEnable2FA = xmlDoc.SelectSingleNodeValue("//PinPhraseEnable2FA/node()", False)
            _pinPhraseDelivery = xmlDoc.SelectSingleNodeValue("//PinPhraseDelivery/node()", 0)
            _pinPhraseQueueType = xmlDoc.SelectSingleNodeValue("//PinPhraseQueueType/node()", 0)
            _pinPhraseAnswersMustChange = xmlDoc.SelectSingleNodeValue("//PinPhraseAnswersMustChange/node()", False)

        End If

    End Sub

End Class

''' <summary>
''' Encrypted PinPhrase data for one user: answers, recent logins, code length and token buffer,
''' decrypted with the caller's keys and not change-tracked.
''' </summary>
Public Class XmlBlobPinPhraseUserProtected
    'this class is the protected XMLBLOB

    Private _pinPhraseLastLogins() As String
    Private _pinPhraseAnswers() As String
    Private _pinPhraseCodeLength As Integer
    Private _pinPhraseTokenBuffer() As String
    Private _pinPhraseTokenLifespan As Integer

    Public Property PinPhraseLastLogins As String()
        Get
            Return _pinPhraseLastLogins
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinPhraseLastLogins) = False Then
                _pinPhraseLastLogins = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Answers are kept as an ordered array; their positions come from the document order of the
    ''' stored elements.
    ''' </summary>
    Public Property PinPhraseAnswers As String()
        Get
            Return _pinPhraseAnswers
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinPhraseAnswers) = False Then
                _pinPhraseAnswers = value
            End If
        End Set
    End Property

    Public Property PinPhraseCodeLength As Integer
        Get
            Return _pinPhraseCodeLength
        End Get
        Set(value As Integer)
            If value <> _pinPhraseCodeLength Then
                _pinPhraseCodeLength = value
            End If
        End Set
    End Property

    Public Property PinPhraseTokenBuffer As String()
        Get
            Return _pinPhraseTokenBuffer
        End Get
        Set(value As String())
            If Core.Common.IsArraySame(value, _pinPhraseTokenBuffer) = False Then
                _pinPhraseTokenBuffer = value
            End If
        End Set
    End Property

    Public Property PinPhraseTokenLifespan As Integer
        Get
            Return _pinPhraseTokenLifespan
        End Get
        Set(value As Integer)
            If value <> _pinPhraseTokenLifespan Then
                _pinPhraseTokenLifespan = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same decryption path as the other protected classes: DecryptXML receives the encrypted text
    ''' and key list, and its plaintext is parsed at once.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As List(Of String))
        If XMLdata.Length > 0 Then
            Dim cypherVersion As Integer
            Dim plainXML = XmlCommon.DecryptXML(XMLdata, keys, cypherVersion)
            Me.ConvertXmlToProperties(plainXML)
        End If
    End Sub

    ''' <summary>
    ''' Reads arrays in guarded blocks. The code length is read from PhraseCodeLength together with
    ''' the older PinPhraseMinNumberOfCharacters name, defaulting to 0, so older blobs still fill
    ''' it.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)

        Dim xmlDoc As XmlDocument

        Try
            Dim StringRdr As StringReader
            StringRdr = New StringReader(XMLString)

            xmlDoc = New XmlDocument
            xmlDoc.Load(StringRdr)
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

        If Not xmlDoc Is Nothing Then
            Dim PinPhraseLastLoginsNodes As XmlNodeList
            Try
                PinPhraseLastLoginsNodes = xmlDoc.SelectNodes("//PinPhraseLastLogins/PinPhraseLastLogins")
                Dim PinPhraseLastLoginslst As New List(Of String)
                If PinPhraseLastLoginsNodes.Count > 0 Then
                    For Each PinPhraseLastLogin As XmlNode In PinPhraseLastLoginsNodes
                        PinPhraseLastLoginslst.Add(PinPhraseLastLogin.InnerText)
                    Next
                End If
                _pinPhraseLastLogins = PinPhraseLastLoginslst.ToArray
            Catch ex As Exception
            End Try

            Dim PinPhraseAnswersNodes As XmlNodeList
            Try
                ' Each answer is the InnerText of a PinPhraseAnswers child inside a
                ' PinPhraseAnswers wrapper; for example, three children give a three-item array.
                PinPhraseAnswersNodes = xmlDoc.SelectNodes("//PinPhraseAnswers/PinPhraseAnswers")
                Dim PinPhraseAnswerslst As New List(Of String)
                If PinPhraseAnswersNodes.Count > 0 Then
                    For Each PinPhraseAnswer As XmlNode In PinPhraseAnswersNodes
                        PinPhraseAnswerslst.Add(PinPhraseAnswer.InnerText)
                    Next
                End If
                _pinPhraseAnswers = PinPhraseAnswerslst.ToArray
            Catch ex As Exception
            End Try
            'changed value name
            _pinPhraseCodeLength = xmlDoc.SelectSingleNodeValue("//PhraseCodeLength/node()", "//PinPhraseMinNumberOfCharacters/node()", 0)

            Dim PinPhraseTokenBufferNodes As XmlNodeList
            Try
                ' An exception here leaves _pinPhraseTokenBuffer as it was, which is Nothing for a
                ' newly built object, while the lifespan below is still read.
                PinPhraseTokenBufferNodes = xmlDoc.SelectNodes("//PinPhraseTokenBuffer/PinPhraseTokenBuffer")
                Dim PinPhraseTokenBufferlst As New List(Of String)
                If PinPhraseTokenBufferNodes.Count > 0 Then
                    For Each PinPhraseTokenBuffer As XmlNode In PinPhraseTokenBufferNodes
                        PinPhraseTokenBufferlst.Add(PinPhraseTokenBuffer.InnerText)
                    Next
                End If
                _pinPhraseTokenBuffer = PinPhraseTokenBufferlst.ToArray
            Catch ex As Exception
            End Try

            ' A lifespan of 0 is returned when the element is absent, so callers cannot tell a
            ' stored 0 from a missing value.
            _pinPhraseTokenLifespan = xmlDoc.SelectSingleNodeValue("//PinPhraseTokenLifespan/node()", 0)

        End If

    End Sub

End Class

#End Region
