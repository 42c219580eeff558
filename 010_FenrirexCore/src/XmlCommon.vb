' Shared helpers that encrypt and decrypt the serialised XML blobs and write typed values as XML
' elements through an XmlTextWriter. The write overloads are called in sequence between a caller's
' WriteStartElement and WriteEndElement of a root element, as XmlBlobCoreUser.GetXMLdata does with
' its "FenrirexLDAP" root. DecryptXML recognises a correct key by looking for that same root tag
' in the output, so changing the root name breaks decryption of the blobs it writes. Each writer
' wraps failures in an ApplicationException that carries the tag name and the original message but
' not the inner exception.
Imports System.Xml

Public Class XmlCommon

#Region "Shared Methods"

    Public Shared Function EncryptXML(xmlData As String, key As String) As String
        Try

            'Ensure that there is an encryption key
            If String.IsNullOrEmpty(key) Then key = "FenrirexSecret"

            'Encrypt the XML text using the shared key 
            Return SymmetricCrypto.EncryptCompressed(xmlData, key)
        Catch ex As Exception
            ' The original exception and its message are dropped here, so callers see only this
            ' fixed text.
            Throw New ApplicationException("Failed to encrypt XML information.")
        End Try
    End Function

    ''' <summary>
    ''' Tries each key in order and reports through keyIndex the position of the one that worked.
    ''' For example, with keys {A, B} the default is appended to give {A, B, default}; if only B
    ''' decrypts, keyIndex ends as 1.
    ''' </summary>
    Public Shared Function DecryptXML(encryptedXmlData As String,
                                      keys As List(Of String),
                                      ByRef keyIndex As Integer) As String

        'Decrypt XML text using the shared key
        keyIndex = 0
        Dim decryptedXmlData As String = String.Empty
        Dim containsValidXML As Boolean

        'Ensure the default secret is included
        If keys.Contains("FenrirexSecret") = False Then keys.Add("FenrirexSecret")

        ' Null or empty input skips decryption and returns an empty string with keyIndex 0,
        ' without throwing.
        If String.IsNullOrEmpty(encryptedXmlData) = False Then
            For Each key As String In keys
                Try
                    decryptedXmlData = SymmetricCrypto.DecryptCompressed(encryptedXmlData, key)
                Catch ex As Exception
                    ' A failed attempt leaves an empty string, which fails the root-tag check
                    ' below and moves on to the next key.
                    decryptedXmlData = String.Empty
                End Try

                'Check that the decrypted string is XML
                If decryptedXmlData.Contains("<FenrirexLDAP") Then
                    containsValidXML = True
                    Exit For
                Else
                    keyIndex += 1
                End If
            Next key

            'Check that the key produces valid XML
            If containsValidXML = False Then
                ' When no key produces the root tag, keyIndex has been advanced once per key and
                ' so equals the list's count.
                Throw New System.Security.Cryptography.CryptographicException("Valid encryption key not found.")
            End If
        End If

        Return decryptedXmlData

    End Function

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue() As Byte)
        Try
            If elementValue Is Nothing Then
                myWriter.WriteElementString(tagName, String.Empty)
            Else
                ' Bytes are stored as Base64 text; a null array gives an empty element.
                myWriter.WriteElementString(tagName, Convert.ToBase64String(elementValue))
            End If
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving byte array to property {0}: {1}", tagName, ex.Message))
        End Try
    End Sub

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue As String)
        Try
            If elementValue Is Nothing Then
                myWriter.WriteElementString(tagName, String.Empty)
            Else
                myWriter.WriteElementString(tagName, elementValue)
            End If
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving ""{0}"" to property {1}: {2}", elementValue, tagName, ex.Message))
        End Try
    End Sub

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue As Boolean)
        Try
            ' In Visual Basic CInt(True) is -1, so Math.Abs makes True "1" and False "0". The
            ' Boolean fields in XmlBlobCoreUser pass ToString() output instead, which goes to the
            ' String overload and writes "True" or "False".
            myWriter.WriteElementString(tagName, Math.Abs(CInt(elementValue)).ToString())
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving ""{0}"" to property {1}: {2}", elementValue, tagName, ex.Message))
        End Try
    End Sub

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue As Integer)
        Try
            myWriter.WriteElementString(tagName, elementValue.ToString())
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving ""{0}"" to property {1}: {2}", elementValue, tagName, ex.Message))
        End Try
    End Sub

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue As Double)
        Try
            ' Uses the current culture's format, so the decimal separator depends on the machine
            ' that writes it.
            myWriter.WriteElementString(tagName, elementValue.ToString())
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving ""{0}"" to property {1}: {2}", elementValue, tagName, ex.Message))
        End Try
    End Sub

    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue As Date)
        Try
            If IsDate(elementValue) = True Then
                ' The time of day is dropped, and "/" in a custom format is replaced by the
                ' culture's date separator.
                myWriter.WriteElementString(tagName, elementValue.ToString("dd/MM/yyyy"))
            Else
                myWriter.WriteElementString(tagName, String.Empty)
            End If
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error saving ""{0}"" to property {1}: {2}", elementValue, tagName, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a wrapper element and one child per entry, both named tagName, e.g.
    ''' &lt;SMSRetryQueue&gt;&lt;SMSRetryQueue&gt;a&lt;/SMSRetryQueue&gt;&lt;/SMSRetryQueue&gt;.
    ''' This matches the "//SMSRetryQueue/SMSRetryQueue" XPath used when the blob is read back. A
    ''' null or empty array gives an empty wrapper, which reads back as an empty array rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue() As String)
        If elementValue Is Nothing OrElse elementValue.Count = 0 Then

            myWriter.WriteStartElement(tagName)
            myWriter.WriteEndElement()

        Else

            Try
                myWriter.WriteStartElement(tagName)

                For Each s As String In elementValue
                    myWriter.WriteElementString(tagName, s)
                Next s

                myWriter.WriteEndElement()
            Catch ex As Exception
                Throw New ApplicationException(String.Format("Error saving string array entry to property {0}: {1}", tagName, ex.Message))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the same nested layout as the string-array overload, with each value written by
    ''' Long.ToString.
    ''' </summary>
    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue() As Long)
        If elementValue Is Nothing OrElse elementValue.Count = 0 Then

            myWriter.WriteStartElement(tagName)
            myWriter.WriteEndElement()

        Else

            Try
                myWriter.WriteStartElement(tagName)

                For Each l As Long In elementValue
                    myWriter.WriteElementString(tagName, l.ToString)
                Next l

                myWriter.WriteEndElement()
            Catch ex As Exception
                Throw New ApplicationException(String.Format("Error saving string array entry to property {0}: {1}", tagName, ex.Message))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' An empty array runs the loop zero times and yields the same empty wrapper as Nothing.
    ''' </summary>
    Public Shared Sub WriteXMLElement(myWriter As XmlTextWriter, tagName As String, elementValue() As DateTime, Optional includeTime As Boolean = False)
        If elementValue Is Nothing Then

            myWriter.WriteStartElement(tagName)
            myWriter.WriteEndElement()

        Else

            Try
                myWriter.WriteStartElement(tagName)

                For Each value As Date In elementValue
                    If includeTime = True Then
                        ' includeTime adds a 24-hour time to each entry; otherwise only the day,
                        ' month and year are kept.
                        myWriter.WriteElementString(tagName, value.ToString("dd/MM/yyyy HH:mm:ss"))
                    Else
                        myWriter.WriteElementString(tagName, value.ToString("dd/MM/yyyy"))
                    End If
                Next value

                myWriter.WriteEndElement()
            Catch ex As Exception
                Throw New ApplicationException(String.Format("Error saving date array entry to property {0}: {1}", tagName, ex.Message))
            End Try
        End If
    End Sub

#End Region

End Class
