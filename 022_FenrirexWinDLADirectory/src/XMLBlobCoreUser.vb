' Holds one user's settings parsed from an XML string and tracks whether any of them changed since
' loading. Each setter compares the new value with the stored one and sets _modified only on a
' real change, while parsing writes the fields directly so a freshly loaded object reads as
' unmodified. An empty string skips parsing and marks the object modified from the start.
Imports System.Xml

Public Class XMLBlobCoreUser

    ''' <summary>
    ''' Only set from the XML; there is no setter.
    ''' </summary>
    Private _enabled As Boolean

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
    End Property

    Private _APL As Integer
    Public Property APL() As Integer
        Get
            Return _APL
        End Get

        Set(ByVal Value As Integer)

            If Value <> _APL Then
                _APL = Value
                _modified = True
            End If


        End Set
    End Property

    Private _mobilePrivate As Boolean
    Public Property MobilePrivate() As Boolean
        Get
            Return _mobilePrivate
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _mobilePrivate Then
                _mobilePrivate = Value
                _modified = True
            End If

        End Set
    End Property

    Private _validFrom As DateTime
    Public Property ValidFrom() As DateTime
        Get
            Return _validFrom
        End Get
        Set(ByVal Value As DateTime)
            If Value <> _validFrom Then
                _validFrom = Value
                _modified = True
            End If

        End Set
    End Property

    Private _validTo As DateTime
    Public Property ValidTo() As DateTime
        Get
            Return _validTo
        End Get
        Set(ByVal Value As DateTime)
            If Value <> _validTo Then
                _validTo = Value
                _modified = True
            End If

        End Set
    End Property


    ''' <summary>
    ''' Parsed from repeated child elements of the same name; an empty array results when none
    ''' exist.
    ''' </summary>
    Private _SMSRetryQueue() As String
    Public Property SMSRetryQueue() As String()
        Get
            Return _SMSRetryQueue
        End Get
        Set(ByVal Value() As String)
            ' The array is replaced and flagged only when Core.Common.IsArraySame reports a
            ' difference.
            If Not Core.Common.IsArraySame(Value, _SMSRetryQueue) Then
                _SMSRetryQueue = Value
                _modified = True
            End If

        End Set
    End Property

    Private _randomiseAdPassword As Boolean
    Public Property RandomiseAdPassword() As Boolean
        Get
            Return _randomiseAdPassword
        End Get

        Set(ByVal Value As Boolean)
            If Value <> _randomiseAdPassword Then

                _randomiseAdPassword = Value
                _modified = True

            End If

        End Set
    End Property

    Private _modified As Boolean
    ''' <summary>
    ''' Settable so a caller can clear the flag after saving.
    ''' </summary>
    Public Property Modified() As Boolean
        Get
            Return _modified
        End Get
        Set(ByVal Value As Boolean)
            _modified = Value
        End Set
    End Property

    Public Sub New(ByVal XMLdata As String)


        ' An empty string means there is nothing to load, so the object starts as modified with
        ' all fields at their defaults.
        If XMLdata.Length > 0 Then
            ConvertXMLtoProperties(XMLdata)
        Else
            _modified = True
        End If

    End Sub


    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)

        Dim txtr As IO.TextReader
        Dim xmlDoc As XmlDocument
        Dim SelectedNodes As XmlNodeList

        Try

            txtr = New IO.StringReader(XMLString)
            xmlDoc = New XmlDocument()
            ' A malformed string is rethrown as ApplicationException with the parser message
            ' appended.
            xmlDoc.Load(txtr)

        Catch ex As Exception
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If Not xmlDoc Is Nothing Then

            Try
                ' node() picks the element's first child, its text; the string is converted by
                ' implicit conversion, e.g. "True" becomes True.
                _enabled = xmlDoc.SelectSingleNode("//Enabled/node()").Value
            Catch ex As Exception
            End Try


            Try
                ' Text such as "5" converts to 5; non-numeric text throws and is ignored below.
                _APL = xmlDoc.SelectSingleNode("//APL/node()").Value
            Catch ex As Exception
            End Try

            Try
                _mobilePrivate = xmlDoc.SelectSingleNode("//MobilePrivate/node()").Value
            Catch ex As Exception
            End Try

            Try
                ' Dates go through Core.Common.GetDateFromString rather than implicit conversion.
                _validFrom = Core.Common.GetDateFromString(xmlDoc.SelectSingleNode("//ValidFrom/node()").Value)
            Catch ex As Exception
            End Try

            Try
                _validTo = Core.Common.GetDateFromString(xmlDoc.SelectSingleNode("//ValidTo/node()").Value)
            Catch ex As Exception
            End Try

            Try
                ' Matches SMSRetryQueue elements nested in an SMSRetryQueue element anywhere in
                ' the document; e.g. two inner elements holding a and b give {"a", "b"}.
                SelectedNodes = xmlDoc.SelectNodes("//SMSRetryQueue/SMSRetryQueue")
                Dim arL As New List(Of String)
                If SelectedNodes.Count > 0 Then
                    For Each node As XmlNode In SelectedNodes
                        arL.Add(node.InnerText)

                    Next

                End If
                ' Assigned even when nothing matched, so the queue becomes an empty array.
                _SMSRetryQueue = arL.ToArray

            Catch ex As Exception
            End Try

            Try
                _randomiseAdPassword = xmlDoc.SelectSingleNode("//RandomiseAdPassword/node()").Value
            Catch ex As Exception
            End Try

        End If

    End Sub


End Class
