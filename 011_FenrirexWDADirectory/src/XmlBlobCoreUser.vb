' Parses a user XML blob into typed fields and tracks whether any of them has changed since. The
' constructor either parses the XML, leaving Modified False, or, for an empty string, marks the
' object as modified because it is a new blob. Each setter raises Modified only when the new value
' differs from the stored one, so a caller can test Modified to decide whether to write the blob
' back.
Imports System.IO
Imports System.Xml
Imports Fenrirex.Core

Public Class XmlBlobCoreUser
#Region "XmlBlobCoreUser - Public"
    Private _enabled As Boolean
    Private _APL As Integer
    Private _mobilePrivate As Boolean
    Private _validFrom As DateTime
    Private _validTo As DateTime
    Private _SMSRetryQueue() As String
    Private _randomiseAdPassword As Boolean
    ''' <summary>
    ''' Set only by the property setters, the empty-string constructor and the Modified property
    ''' itself. Parsing writes the backing fields directly and so never sets it.
    ''' </summary>
    Private _modified As Boolean

    Public Property Modified As Boolean
        Get
            Return _modified
        End Get
        Set(value As Boolean)
            _modified = value
        End Set
    End Property

    Public Property APL As Integer
        Get
            Return _APL
        End Get
        Set(Value As Integer)
            If Value <> _APL Then
                _APL = Value
                _modified = True
            End If
        End Set
    End Property

    Public Property MobilePrivate As Boolean
        Get
            Return _mobilePrivate
        End Get
        Set(Value As Boolean)
            If Value <> _mobilePrivate Then
                _mobilePrivate = Value
                _modified = True
            End If
        End Set
    End Property

    Public Property ValidFrom As DateTime
        Get
            Return _validFrom
        End Get
        Set(Value As DateTime)
            If Value <> _validFrom Then
                _validFrom = Value
                _modified = True
            End If
        End Set
    End Property

    Public Property ValidTo As DateTime
        Get
            Return _validTo
        End Get
        Set(Value As DateTime)
            If Value <> _validTo Then
                _validTo = Value
                _modified = True
            End If
        End Set
    End Property

    Public Property SMSRetryQueue As String()
        Get
            Return _SMSRetryQueue
        End Get
        Set(Value As String())
            ' Core.Common.IsArraySame decides whether the arrays count as the same, and only a
            ' difference marks the object as modified.
            If Not Core.Common.IsArraySame(Value, _SMSRetryQueue) Then
                _SMSRetryQueue = Value
                _modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPassword As Boolean
        Get
            Return _randomiseAdPassword
        End Get
        Set(Value As Boolean)
            If Value <> _randomiseAdPassword Then
                _randomiseAdPassword = Value
                _modified = True
            End If
        End Set
    End Property

    Public Sub New(XMLdata As String)
        ' XMLdata must not be Nothing, since .Length is read directly.
        If XMLdata.Length > 0 Then
            ConvertXmlToProperties(XMLdata)
        Else
            _modified = True
        End If
    End Sub
#End Region

#Region "Private"
    Private Sub ConvertXmlToProperties(XMLString As String)
        Dim xmlReader As StringReader
        Dim xmlDoc As XmlDocument

        Try
            xmlReader = New StringReader(XMLString)
            xmlDoc = New XmlDocument()
            xmlDoc.Load(xmlReader)
        Catch ex As Exception
            ' Malformed XML is reported as an ApplicationException carrying the parser's message,
            ' so a bad blob fails construction instead of yielding defaults.
            Throw New ApplicationException("Error processing XML properties: " + ex.Message)
        End Try

        If xmlDoc IsNot Nothing Then
            'Get values from the XML string
            _enabled = xmlDoc.SelectSingleNodeValue("//Enabled/node()", False)
            _APL = xmlDoc.SelectSingleNodeValue("//APL/node()", 0)
            _mobilePrivate = xmlDoc.SelectSingleNodeValue("//MobilePrivate/node()", False)
            _validFrom = xmlDoc.SelectSingleNodeValue("//ValidFrom/node()", DateTime.MinValue)
            _validTo = xmlDoc.SelectSingleNodeValue("//ValidTo/node()", DateTime.MinValue)

            Try
                ' Each entry is a nested element of the same name. For example,
                ' <SMSRetryQueue><SMSRetryQueue>a</SMSRetryQueue><SMSRetryQueue>b</SMSRetryQueue></SMSRetryQueue>
                ' gives {"a", "b"}, and no entries give an empty array.
                Dim SMSRetryQueueList As XmlNodeList = xmlDoc.SelectNodes("//SMSRetryQueue/SMSRetryQueue")
                Dim SMSRetryQueue As List(Of String) = New List(Of String)
                If SMSRetryQueueList.Count > 0 Then
                    For Each SMSRetry As XmlNode In SMSRetryQueueList
                        SMSRetryQueue.Add(SMSRetry.InnerText)
                    Next

                End If
                _SMSRetryQueue = SMSRetryQueue.ToArray
            Catch ex As Exception

            End Try

            _randomiseAdPassword = xmlDoc.SelectSingleNodeValue("//RandomiseAdPassword/node()", False)
        End If
    End Sub
#End Region
End Class
