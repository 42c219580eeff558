Imports System.IO
Imports System.Reflection

''' <summary>
''' The log file every part writes. A log made with New() has no file and writes nothing.
''' Lines marked debugOnly, headers and blank lines are written only while Enabled; other lines
''' are written whenever the log has a file.
''' </summary>
Public Class Logfile

    Private ReadOnly _lock As New Object

    Public Property Enabled As Boolean
    ''' <summary>When True, a failure to write the file is swallowed instead of thrown.</summary>
    Public Property SafeLog As Boolean
    Public ReadOnly Property LogFilePath As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' fileName gets ".log" when it has no extension; the folder is created when missing, and
    ''' overwrite empties an existing file.
    ''' </summary>
    Public Sub New(fileName As String, folder As String, enabled As Boolean, overwrite As Boolean)
        Me.Enabled = enabled
        If String.IsNullOrEmpty(Path.GetExtension(fileName)) Then fileName &= ".log"
        LogFilePath = Path.Combine(folder, fileName)
        Directory.CreateDirectory(folder)
        If overwrite AndAlso File.Exists(LogFilePath) Then File.Delete(LogFilePath)
    End Sub

    Public Sub AddText(text As String, Optional debugOnly As Boolean = False, Optional methodName As String = Nothing)
        If debugOnly AndAlso Not Enabled Then Return
        Write(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}]{2} {3}", DateTime.Now, Threading.Thread.CurrentThread.ManagedThreadId,
                            If(String.IsNullOrEmpty(methodName), "", " " & methodName & ":"), text))
    End Sub

    ''' <summary>The form C# callers use with a caller name, or a collection of them.</summary>
    Public Sub AddText(text As String, debugOnly As Boolean, ParamArray caller As String())
        AddText(text, debugOnly, If(caller Is Nothing, Nothing, String.Join(".", caller)))
    End Sub

    ''' <summary>
    ''' Writes format with the size of value: a string's length or a collection's count, so that
    ''' secrets are not written; any other value as it is.
    ''' </summary>
    Public Sub AddText(format As String, value As Object, debugOnly As Boolean, Optional methodName As String = Nothing)
        AddText(String.Format(format, SizeOf(value)), debugOnly, methodName)
    End Sub

    Public Sub AddTextLength(format As String, value As String, debugOnly As Boolean)
        AddText(format, CObj(If(value, String.Empty)), debugOnly)
    End Sub

    Public Sub AddHeader1(Optional title As String = "")
        If Not Enabled Then Return
        Write(New String("="c, 20) & " " & title & " " & New String("="c, 20))
    End Sub

    Public Sub AddHeader2(Optional title As String = "")
        If Not Enabled Then Return
        Write(New String("-"c, 10) & " " & title & " " & New String("-"c, 10))
    End Sub

    Public Sub AddLineBlank()
        If Enabled Then Write(String.Empty)
    End Sub

    ''' <summary>Writes text as it is, with no time or thread, to continue the line before.</summary>
    Public Sub LogLine(text As String, Optional debugOnly As Boolean = False)
        If debugOnly AndAlso Not Enabled Then Return
        Write(text)
    End Sub

    Public Sub AddVersion()
        Dim program As Assembly = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        AddText(String.Format("{0} version {1} on {2}", program.GetName().Name, program.GetName().Version, Environment.MachineName))
    End Sub

    ''' <summary>Hides a secret in a log line: a star a character, or "(empty)".</summary>
    Public Shared Function FormatPassword(value As String, Optional product As String = "") As String
        If String.IsNullOrEmpty(value) Then Return "(empty)"
        Return New String("*"c, value.Length)
    End Function

    Private Shared Function SizeOf(value As Object) As Object
        If TypeOf value Is String Then Return CStr(value).Length
        If TypeOf value Is ICollection Then Return CType(value, ICollection).Count
        Return value
    End Function

    Private Sub Write(line As String)
        If String.IsNullOrEmpty(LogFilePath) Then Return
        Try
            SyncLock _lock
                File.AppendAllText(LogFilePath, line & Environment.NewLine)
            End SyncLock
        Catch ex As Exception When SafeLog
        End Try
    End Sub

End Class
