' Builds a shared, sorted list of FIDO security keys from JSON metadata and looks keys up by
' AAGUID, given as a string, a Guid or 16 bytes. The first lookup loads the list once. It uses
' either the embedded resource or the file in the registry-configured program folder, whichever
' has the larger top-level "no" value. Entries from an optional custom file are then appended. If
' loading fails, the cache is cleared so a later call retries. SecurityKey values sort by their
' display text, which adds the GUID when a description is shared.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class MetaData
    Public Const FidoMetadataFileName As String = "FidoMetadata.json"
    Public Const CustomFidoMetadataFileName As String = "CustomFidoMetadata.json"

    ''' <summary>
    ''' Cached key list; Nothing means it has not been loaded yet or the last load threw.
    ''' </summary>
    Private Shared _keys As List(Of SecurityKey)

    Public Shared Function GetAllSecurityKeys(log As Logfile) As List(Of SecurityKey)
        If _keys Is Nothing Then
            _keys = New List(Of SecurityKey)
            Try
                Dim embedded = GetEmbeddedMetadata()
                ' floating file with specific commit
                Dim downloaded = ReadMetadataFromFile(FidoMetadataFileName, log)
                Dim custom = ReadMetadataFromFile(CustomFidoMetadataFileName, log)

                Dim json As JToken
                ' The comparison is strict, so a tie keeps the embedded data. A missing or
                ' unparsable file reports 0, so embedded data is normally used then.
                If downloaded.Item2 > embedded.Item2 Then
                    json = downloaded.Item1
                Else
                    json = embedded.Item1
                End If
                AppendToKeys(json)
                ' Custom entries are added on top of the chosen source. If a GUID appears in both,
                ' lookups return whichever comes first after sorting.
                If custom.Item1 IsNot Nothing Then
                    AppendToKeys(custom.Item1)
                End If

                ' Sorting uses SecurityKey.CompareTo, so the order is alphabetical by display
                ' text.
                _keys.Sort()
            Catch
                ' Dropping the half-filled list makes the next call rebuild it instead of
                ' returning partial data.
                _keys = Nothing
                Throw
            End Try
        End If

        Return _keys
    End Function

    Public Shared Function GetSecurityKey(value As String, log As Logfile) As SecurityKey
        Dim keys = GetAllSecurityKeys(log)
        ' A malformed string makes Guid.Parse throw FormatException before any search.
        Dim guid = System.Guid.Parse(value)
        For Each x In keys
            If x.Guid = guid Then
                Return x
            End If
        Next

        Return Nothing
    End Function

    Public Shared Function GetSecurityKey(value As Guid, log As Logfile) As SecurityKey
        Dim keys = GetAllSecurityKeys(log)
        For Each x In keys
            If x.Guid = value Then
                Return x
            End If
        Next

        Return Nothing
    End Function

    Public Shared Function GetSecurityKey(aaguid As Byte(), log As Logfile) As SecurityKey
        Dim keys = GetAllSecurityKeys(log)
        Dim guid = BytesToGuid(aaguid)
        For Each x In keys
            If x.Guid = guid Then
                Return x
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The Guid(Byte()) constructor reads the first three groups little-endian; this method does
    ''' not. It emits the bytes in array order as hex, so bytes 00 01 02 03 04 05 … become
    ''' "00010203-0405-…", matching the byte order as stored.
    ''' </summary>
    Public Shared Function BytesToGuid(aaguid As Byte()) As Guid
        If aaguid Is Nothing Then
            Throw New ArgumentNullException(NameOf(aaguid))
        End If
        If aaguid.Length <> 16 Then
            Throw New ArgumentException("Incorrect length", NameOf(aaguid))
        End If

        Dim sb As New StringBuilder
        sb.Append(aaguid(0).ToString("X2"))
        sb.Append(aaguid(1).ToString("X2"))
        sb.Append(aaguid(2).ToString("X2"))
        sb.Append(aaguid(3).ToString("X2"))
        sb.Append("-")
        sb.Append(aaguid(4).ToString("X2"))
        sb.Append(aaguid(5).ToString("X2"))
        sb.Append("-")
        sb.Append(aaguid(6).ToString("X2"))
        sb.Append(aaguid(7).ToString("X2"))
        sb.Append("-")
        sb.Append(aaguid(8).ToString("X2"))
        sb.Append(aaguid(9).ToString("X2"))
        sb.Append("-")
        sb.Append(aaguid(10).ToString("X2"))
        sb.Append(aaguid(11).ToString("X2"))
        sb.Append(aaguid(12).ToString("X2"))
        sb.Append(aaguid(13).ToString("X2"))
        sb.Append(aaguid(14).ToString("X2"))
        sb.Append(aaguid(15).ToString("X2"))
        Return Guid.Parse(sb.ToString)
    End Function

    Private Shared Function GetEmbeddedMetadata() As (JToken, Integer)
        Dim assembly = GetType(MetaData).Assembly
        Using sr = New IO.StreamReader(assembly.GetManifestResourceStream("Fenrirex.metadata.json"))
            Using jsonTextReader = New JsonTextReader(sr)
                Dim json = JToken.ReadFrom(jsonTextReader)
                ' The top-level "no" value is the sequence number used to choose between embedded
                ' and downloaded data.
                Dim id As Integer = CInt(json.SelectToken("$.no"))
                Return (json, id)
            End Using
        End Using
    End Function

    Private Shared Function ReadMetadataFromFile(fileName As String, log As Logfile) As (JToken, Integer)
        ' An empty or missing program folder skips the file entirely and yields (Nothing, 0).
        Dim programFolder = GetProgramFolder(log)
        If Not String.IsNullOrEmpty(programFolder) Then
            Dim fileNameFidoMetadata = IO.Path.Combine(programFolder, fileName)
            If IO.File.Exists(fileNameFidoMetadata) Then

                Try
                    Using sr = New IO.StreamReader(fileNameFidoMetadata)
                        Using jsonTextReader = New JsonTextReader(sr)
                            Dim json = JToken.ReadFrom(jsonTextReader)
                            Dim id As Integer = CInt(json.SelectToken("$.no"))
                            Return (json, id)
                        End Using
                    End Using
                Catch ex As Exception
                    ' Parse errors are logged rather than rethrown, so a corrupt file falls back
                    ' to the embedded metadata.
                    log.AddText($"Unable to parse {fileNameFidoMetadata}{Environment.NewLine}{ex}", True, "ReadMetadataFromFile")
                End Try
            End If
        End If

        Return (Nothing, 0)
    End Function

    Private Shared Function GetProgramFolder(log As Logfile) As String
        Dim reg As New Registry("SOFTWARE\Fenrirex\Authentication Server")
        Try
            ' Any exception while reading or converting the registry value is logged, and Nothing
            ' is returned, which makes callers skip file loading.
            Return reg.GetValue("ProgramFolder", RegistryValueKind.String, Nothing).ToString
        Catch ex As Exception
            log.AddText($"Unable to read ProgramFolder from registry: {ex}", True, "GetProgramFolder")
            Return Nothing
        End Try
    End Function

    Private Shared Sub AppendToKeys(json As JToken)
        ' Only entries that carry an aaguid property are taken. Each of them needs
        ' metadataStatement.description, or ToString on the missing token throws and aborts the
        ' whole load.
        Dim tokens = json.SelectTokens("$.entries[?(@.aaguid)]")
        Dim values = tokens.Select(Function(x) New With {.Guid = x("aaguid").ToString, .Description = x.SelectToken("$.metadataStatement.description").ToString})
        ' Uniqueness is judged within this one JSON source only. For example, two entries both
        ' described "Key X" become non-unique and display as "Key X (guid)", while a single "Key
        ' Y" stays unique.
        Dim groups = values.GroupBy(Function(x) x.Description).ToList

        ' unique descriptions
        For Each x In groups.Where(Function(g) g.Count = 1).SelectMany(Function(g) g)
            Dim value = New SecurityKey With {.Guid = Guid.Parse(x.Guid), .Description = x.Description, .IsDescriptionUnique = True}
            _keys.Add(value)
        Next

        ' duplicate descriptions
        For Each x In groups.Where(Function(g) g.Count > 1).SelectMany(Function(g) g)
            Dim value = New SecurityKey With {.Guid = Guid.Parse(x.Guid), .Description = x.Description, .IsDescriptionUnique = False}
            _keys.Add(value)
        Next
    End Sub

End Class

Public Structure SecurityKey
    Implements IComparable(Of SecurityKey)

    Public Guid As Guid
    Public Description As String
    Public IsDescriptionUnique As Boolean

    ''' <summary>
    ''' GUIDs for which SupportsBioEnrollment returns True.
    ''' </summary>
    Private Shared _supportedBioEnrollmentGuids As New List(Of Guid) From
        {
            New Guid("d8522d9f-575b-4866-88a9-ba99fa02f35b"),
            New Guid("83c47309-aabb-4108-8470-8be838b573cb"),
            New Guid("8b959fef-46ac-40c4-8531-8a2978782d61")
        }

    Public Function IsEmpty() As Boolean
        ' Comparing to Nothing tests for Guid.Empty, so a default-initialized structure counts as
        ' empty.
        Return Guid = Nothing AndAlso Description Is Nothing
    End Function

    ''' <summary>
    ''' Unique descriptions display alone. Shared ones append the GUID so that entries in a list can
    ''' be told apart.
    ''' </summary>
    Public Overrides Function ToString() As String
        If IsDescriptionUnique Then
            Return If(Description, "(No Description)")
        ElseIf IsEmpty() Then
            Return "(No Description)"
        Else
            Return $"{Description} ({Guid})"
        End If
    End Function

    Public Function CompareTo(other As SecurityKey) As Integer Implements IComparable(Of SecurityKey).CompareTo
        ' Ordering follows the culture-sensitive String.CompareTo of the display strings, so keys
        ' with equal text compare as 0.
        Return ToString().CompareTo(other.ToString())
    End Function

    Public Shared Function SupportsBioEnrollment(guid As Guid) As Boolean
        Return _supportedBioEnrollmentGuids.Contains(guid)
    End Function

End Structure
