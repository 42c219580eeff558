Imports System.Xml

''' <summary>
''' Holds the protected PinGrid data of one user: the pattern, its history, recent logins and
''' outstanding codes. The whole set is one XML blob, encrypted with the first key given to the
''' constructor.
''' </summary>
Friend Class XmlBlobPinGridUserProtected
    Private _pinGridMIP As String
    ''' <summary>
    ''' Filled by ReadList on load, so a blob without entries yields an empty array rather than
    ''' Nothing; it stays Nothing only when the constructor got no blob.
    ''' </summary>
    Private _pinGridLastLogins() As String
    Private _pinGridMIPCreationDate As Date
    Private _pinGridMatrixNumberOfSquares As Integer
    Private _pinGridMIPHistory() As String
    Private _pinGridTokenBuffer() As String
    Private _pinGridTokenLifespan As Integer
    ''' <summary>
    ''' Only the first key of the list is kept for encrypting; it stays Nothing when the list is
    ''' Nothing or empty.
    ''' </summary>
    Private _key As String

    ''' <summary>
    ''' Nothing in this class ever sets Modified back to False, so the flag accumulates until the
    ''' caller replaces or resets the object.
    ''' </summary>
    Public Property Modified As Boolean

    Public Property PinGridMIP As String
        Get
            Return _pinGridMIP
        End Get
        Set
            ' VB string comparison treats Nothing and the empty string as equal, so assigning ""
            ' to a pattern that was never loaded does not set Modified.
            If Value <> _pinGridMIP Then
                _pinGridMIP = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridLastLogins As String()
        Get
            Return _pinGridLastLogins
        End Get
        Set
            ' Arrays are compared with Common.IsArraySame instead of <>; when they differ, the
            ' setter keeps the caller's array itself, so later edits to its elements do not reach
            ' Modified.
            If Not Common.IsArraySame(Value, _pinGridLastLogins) Then
                _pinGridLastLogins = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPCreationDate As Date
        Get
            Return _pinGridMIPCreationDate
        End Get
        Set
            ' Date equality compares the exact moment, so assigning the same date with another
            ' time of day counts as a change.
            If Value <> _pinGridMIPCreationDate Then
                _pinGridMIPCreationDate = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixNumberOfSquares As Integer
        Get
            Return _pinGridMatrixNumberOfSquares
        End Get
        Set
            If Value <> _pinGridMatrixNumberOfSquares Then
                _pinGridMatrixNumberOfSquares = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory As String()
        Get
            Return _pinGridMIPHistory
        End Get
        Set
            If Not Common.IsArraySame(Value, _pinGridMIPHistory) Then
                _pinGridMIPHistory = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridTokenBuffer As String()
        Get
            Return _pinGridTokenBuffer
        End Get
        Set
            If Not Common.IsArraySame(Value, _pinGridTokenBuffer) Then
                _pinGridTokenBuffer = Value
                Modified = True
            End If
        End Set
    End Property

    Public Property PinGridTokenLifespan As Integer
        Get
            Return _pinGridTokenLifespan
        End Get
        Set
            If Value <> _pinGridTokenLifespan Then
                _pinGridTokenLifespan = Value
                Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' XMLdata may be Nothing, empty or an encrypted blob. A blob that only a later key decrypts
    ''' is marked Modified, so that the next save encrypts it again with the first key.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByVal keys As List(Of String))
        If keys IsNot Nothing AndAlso keys.Count > 0 Then _key = keys(0)
        ' With no blob the fields keep their type defaults (Nothing arrays, zero counts), and
        ' Modified makes the first save write them.
        If String.IsNullOrEmpty(XMLdata) Then
            Modified = True
            Return
        End If

        ' DecryptXML fills errCount; a value above zero means an earlier key in the list failed
        ' before a later one opened the blob.
        Dim errCount As Integer
        ' Decryption runs before parsing; if no key opens the blob, the exception leaves the
        ' constructor and no object is built.
        Dim xmlDOC As XmlDocument = XmlBlobPinGridUser.LoadXml(XmlCommon.DecryptXML(XMLdata, keys, errCount))
        _pinGridMIP = XmlBlobPinGridUser.ReadValue(Of String)(xmlDOC, "PinGridMIP", Nothing)
        _pinGridLastLogins = XmlBlobPinGridUser.ReadList(xmlDOC, "PinGridLastLogins")
        ' The date is read as raw text and converted by Common.GetDateFromString, not by
        ' ReadValue, so the stored text format is parsed in one place.
        Dim creationDate As String = XmlBlobPinGridUser.ReadValue(Of String)(xmlDOC, "PinGridMIPCreationDate", Nothing)
        _pinGridMIPCreationDate = Common.GetDateFromString(creationDate)
        _pinGridMatrixNumberOfSquares = XmlBlobPinGridUser.ReadValue(xmlDOC, "PinGridMatrixNumberOfSquares", 0)
        _pinGridMIPHistory = XmlBlobPinGridUser.ReadList(xmlDOC, "PinGridMIPHistory")
        _pinGridTokenBuffer = XmlBlobPinGridUser.ReadList(xmlDOC, "PinGridTokenBuffer")
        _pinGridTokenLifespan = XmlBlobPinGridUser.ReadValue(xmlDOC, "PinGridTokenLifespan", 0)
        ' Checked after all fields are read, so a blob opened by a later key still loads
        ' completely and is then flagged for re-encryption.
        If errCount > 0 Then Modified = True
    End Sub

    ''' <summary>Encrypts on every call, whatever Modified says; an empty key encrypts with the default secret.</summary>
    Public Function GetXMLdataEncrypted() As String
        Return XmlCommon.EncryptXML(GetXMLdata(), _key)
    End Function

    Public Function GetXMLdata() As String
        ' Lists go through WriteXMLElement as a container with same-named children, which is the
        ' shape ReadList selects when the blob is loaded again.
        Return XmlBlobPinGridUser.WriteXml(Sub(w)
                                               WriteXMLElement(w, "PinGridMIP", _pinGridMIP)
                                               WriteXMLElement(w, "PinGridLastLogins", _pinGridLastLogins)
                                               WriteXMLElement(w, "PinGridMIPCreationDate", _pinGridMIPCreationDate)
                                               WriteXMLElement(w, "PinGridMatrixNumberOfSquares", _pinGridMatrixNumberOfSquares)
                                               WriteXMLElement(w, "PinGridMIPHistory", _pinGridMIPHistory)
                                               WriteXMLElement(w, "PinGridTokenBuffer", _pinGridTokenBuffer)
                                               WriteXMLElement(w, "PinGridTokenLifespan", _pinGridTokenLifespan)
                                           End Sub)
    End Function

End Class
