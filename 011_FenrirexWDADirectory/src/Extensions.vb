' Reads typed values out of an XmlDocument through overloads of one extension method, picked by
' the type of the default value, and tests an exception for a file sharing or lock error. Each
' reader runs the XPath, in some overloads retries with a fallback path, and converts the selected
' node's Value. It returns the default instead of throwing when the node is missing or the
' conversion fails.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Xml

Friend Module Extensions
    ''' <summary>
    ''' Win32 error codes that IsFileLocked compares with the low 16 bits of an exception's HRESULT.
    ''' </summary>
    Private Const ERROR_SHARING_VIOLATION As Integer = 32
    Private Const ERROR_LOCK_VIOLATION As Integer = 33

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, defaultValue As Int32) As Int32
        Try
            ' Paths ending in /node() select the text child, so Value is the element's text. Text
            ' that is not numeric, such as "abc", makes CInt throw, and the default is returned.
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            If theNode IsNot Nothing Then
                Return CInt(theNode.Value)
            End If

            Return defaultValue
        Catch e As Exception
            Return defaultValue
        End Try
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, alternatePath As String, defaultValue As Int32) As Int32
        Try
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            ' The alternate path is tried only when the first path selects nothing, not when the
            ' first path's text fails to convert.
            If theNode Is Nothing Then
                theNode = xmlDoc.SelectSingleNode(alternatePath)
            End If

            If theNode IsNot Nothing Then
                Return CInt(theNode.Value)
            End If
        Catch e As Exception
        End Try

        Return defaultValue
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, defaultValue As Boolean) As Boolean
        Try
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            If theNode IsNot Nothing Then
                Return CBool(theNode.Value)
            End If

            Return defaultValue
        Catch e As Exception
            Return defaultValue
        End Try
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, alternatePath As String, defaultValue As Boolean) As Boolean
        Try
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            If theNode Is Nothing Then
                theNode = xmlDoc.SelectSingleNode(alternatePath)
            End If

            If theNode IsNot Nothing Then
                Return CBool(theNode.Value)
            End If
        Catch e As Exception
        End Try

        Return defaultValue
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, defaultValue As DateTime) As DateTime
        Try
            ' A missing node makes .Value throw a NullReferenceException, which falls through to
            ' the default just like any exception from GetDateFromString.
            Return Core.Common.GetDateFromString(xmlDoc.SelectSingleNode(xpath).Value)
        Catch e As Exception
        End Try

        Return defaultValue
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, defaultValue As String) As String
        Try
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            ' An empty element such as <MobileNumber/> has no text child, so a /node() path finds
            ' nothing and the default is returned. A path that selects the element itself returns
            ' Nothing, because an element's Value is Nothing.
            If theNode IsNot Nothing Then
                Return theNode.Value
            End If
        Catch e As Exception
        End Try

        Return defaultValue
    End Function

    <Extension>
    Public Function SelectSingleNodeValue(xmlDoc As XmlDocument, xpath As String, alternatePath As String, defaultValue As String) As String
        Try
            Dim theNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            If theNode Is Nothing Then
                theNode = xmlDoc.SelectSingleNode(alternatePath)
            End If

            If theNode IsNot Nothing Then
                Return theNode.Value
            End If
        Catch e As Exception
        End Try

        Return defaultValue
    End Function

    <Extension>
    Public Function IsFileLocked(exception As Exception) As Boolean
        ' Masking keeps the low word of the HRESULT, which holds the Win32 code. For example, a
        ' sharing violation surfaces as 0x80070020, which masks to 0x20 = 32.
        Dim errorCode As Integer = Marshal.GetHRForException(exception) And ((1 << 16) - 1)
        Return errorCode = ERROR_SHARING_VIOLATION OrElse errorCode = ERROR_LOCK_VIOLATION
    End Function
End Module
