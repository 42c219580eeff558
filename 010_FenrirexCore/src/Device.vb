' Holds two classes: a device record that converts device types to and from their display names,
' builds a token id and compares devices by content, and a word list that loads alphabetic lines
' from a text file and hands out random words of at least a minimum length. Device data enters
' either by setting properties or through SetResult after pairing. IsPaired, ToTokenId, Equals and
' ToString then read those properties. The word list must be filled by Load before GetRandomWord
' is called, because GetRandomWord draws only from the words Load collected.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A Device entity is characterized by the type of device, like Windows, Apple iOS or Google Android. When a Device is paired with a user account, the registrationType will
''' be set to Paired and a PairingId will be created. The DeviceId is provided by the Mobile Device App and will be equal for both agents, but the PairingId will be different.
''' 
''' Communication can be established with tokens that were registered as Listed. The RemoteSeed plus counter will be used to generate a valid OTP. The OTP can be validated by Fenrirex.
''' 
''' Communication can also be established with paired tokens as long as both agents have access to the internet. Communication with paired tokens is initiated by sending a push notication 
''' message to a device.
''' </summary>
Public Class Device

    Public Property Enabled As Boolean
    Public Property DeviceType() As DeviceTypes
    Public Property DeviceId As String
    ''' <summary>
    ''' Seed text for listed tokens, usually made by CreateRemoteSeed. ToString shows only its
    ''' length, and Equals does not compare it.
    ''' </summary>
    Public Property RemoteSeed As String
    Public Property RegistrationType As TokenRegistrationType
    Public Property DeviceName As String
    Public Property PushNotificationId As String
    Public Property PairingId As String
    ''' <summary>
    ''' Holds the pairing key as Base64 text, set by SetResult from the raw key bytes.
    ''' </summary>
    Public Property SharedKey As String
    Public Property MustSync As Boolean
    Public Property LastSync As DateTime
    Public Property LastUsed As DateTime

    ''' <summary>
    ''' DeviceTypeToString and DeviceToType both use these texts, so changing one changes the name
    ''' written out and the only name read back in.
    ''' </summary>
    Private Const WindowsDesktopDescription As String = "Windows Desktop"
    Private Const WindowsStoreDescription As String = "Windows Store"
    Private Const WindowsPhoneDescription As String = "Windows Phone"
    Private Const AndroidDescription As String = "Google Android"
    Private Const AppleiOSDescription As String = "Apple iOS"
    Private Const AppleMacOSDescription As String = "Apple macOS"
    Private Const BlackBerryDescription As String = "BlackBerry"
    Private Const YubiKeyDescription As String = "Yubico YubiKey"
    Private Const OathAuthenticatorDescription As String = "Standard Authenticator"
    Private Const SecurityKeyDescription As String = "Security Key"
    Private Const SyncedPasskeyDescription As String = "Mobile Device"

    ''' <summary>
    ''' Sixteen bytes encode to 24 Base64 characters, and the last two are "=" padding. Keeping the
    ''' first 16 characters drops the padding and leaves 16 characters of 6 bits each, which is 96
    ''' random bits.
    ''' </summary>
    Public Shared Function CreateRemoteSeed() As String
        Return Convert.ToBase64String(SymmetricCrypto.GetRandomBytes(16)).Substring(0, 16)
    End Function

    Public Shared Function DeviceTypeToString(deviceType As DeviceTypes) As String
        ' Each known type maps to one description, and DeviceToType maps each description back, so
        ' the two round-trip. Unknown and any value not listed throw instead of returning text.
        Select Case deviceType
            Case DeviceTypes.Unknown
                Throw New ApplicationException("Device type was not specified.")

            Case DeviceTypes.PCDesktop
                Return WindowsDesktopDescription

            Case DeviceTypes.WindowsStore
                Return WindowsStoreDescription

            Case DeviceTypes.WindowsPhone
                Return WindowsPhoneDescription

            Case DeviceTypes.Android
                Return AndroidDescription

            Case DeviceTypes.iPhone
                Return AppleiOSDescription

            Case DeviceTypes.macOS
                Return AppleMacOSDescription

            Case DeviceTypes.BlackBerry
                Return BlackBerryDescription

            Case DeviceTypes.YubiKey
                Return YubiKeyDescription

            Case DeviceTypes.OathAuthenticator
                Return OathAuthenticatorDescription

            Case DeviceTypes.SecurityKey
                Return SecurityKeyDescription

            Case DeviceTypes.MobileDevice
                Return SyncedPasskeyDescription

            Case Else
                Throw New ApplicationException("An invalid Token type was specified.")
        End Select
    End Function

    Public Shared Function DeviceToType(tokenString As String) As DeviceTypes
        ' In Visual Basic a Nothing string compares equal to "", so a null input already matches
        ' the first case and gets Unknown.
        Select Case tokenString
            Case ""
                Return DeviceTypes.Unknown

            Case Nothing
                Return DeviceTypes.Unknown

            Case WindowsDesktopDescription
                Return DeviceTypes.PCDesktop

            Case WindowsStoreDescription
                Return DeviceTypes.WindowsStore

            Case WindowsPhoneDescription
                Return DeviceTypes.WindowsPhone

            Case AndroidDescription
                Return DeviceTypes.Android

            Case AppleiOSDescription
                Return DeviceTypes.iPhone

            Case AppleMacOSDescription
                Return DeviceTypes.macOS

            Case BlackBerryDescription
                Return DeviceTypes.BlackBerry

            Case YubiKeyDescription
                Return DeviceTypes.YubiKey

            Case OathAuthenticatorDescription
                Return DeviceTypes.OathAuthenticator

            Case SecurityKeyDescription
                Return DeviceTypes.SecurityKey

            Case SyncedPasskeyDescription
                Return DeviceTypes.MobileDevice

            ' Only the names matched above are accepted. Any other text throws.
            Case Else
                Throw New ApplicationException("An invalid device type was specified.")
        End Select
    End Function

    Public Function IsPaired() As Boolean
        ' A device counts as paired only when both its registration type is Paired and a pairing
        ' id is present. A Paired device whose PairingId is null or empty returns False.
        Return (RegistrationType = TokenRegistrationType.Paired) AndAlso (Not String.IsNullOrEmpty(PairingId))
    End Function

    ''' <summary>
    ''' Copies the identity and push fields from a pairing result and stores the key bytes as
    ''' Base64. RemoteSeed, PairingId and RegistrationType are left unchanged. A null key array
    ''' makes Convert.ToBase64String throw.
    ''' </summary>
    Public Sub SetResult(pairResult As Fenrirex.Push.PairResult)
        DeviceId = pairResult.DeviceId
        DeviceName = pairResult.DeviceName
        PushNotificationId = pairResult.PushNotificationId
        SharedKey = Convert.ToBase64String(pairResult.SharedKey)
    End Sub

    Public Function ToTokenId() As String
        ' The enum is formatted by name. For example, an enabled Android device with id "abc"
        ' gives "1:Android:abc". Because the flag is part of the id, disabling a device changes
        ' its token id.
        Return String.Format("{0}:{1}:{2}", If(Enabled, "1", "0"), DeviceType, DeviceId)
    End Function

    ''' <summary>
    ''' Overrides based on the content of the Device object properties. DeviceId is
    ''' the the property used to compare two Device objects.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        ' A non-Device argument makes CType throw InvalidCastException, which the Catch turns into
        ' False.
        Try
            Dim u As Device = CType(obj, Device)

            ' Eleven of the twelve properties are compared here, and RemoteSeed is left out.
            ' String comparison with <> treats Nothing and "" as equal, so a null name and an
            ' empty name still match.
            If u.Enabled <> Me.Enabled Then
                Return False
            End If

            If u.DeviceType <> Me.DeviceType Then
                Return False
            End If

            If u.DeviceId <> Me.DeviceId Then
                Return False
            End If

            If u.RegistrationType <> Me.RegistrationType Then
                Return False
            End If

            If u.DeviceName <> Me.DeviceName Then
                Return False
            End If

            If u.PushNotificationId <> Me.PushNotificationId Then
                Return False
            End If

            If u.PairingId <> Me.PairingId Then
                Return False
            End If

            If u.SharedKey <> Me.SharedKey Then
                Return False
            End If

            If u.LastSync <> Me.LastSync Then
                Return False
            End If

            If u.MustSync <> Me.MustSync Then
                Return False
            End If

            If u.LastUsed <> Me.LastUsed Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Overrides Function ToString() As String
        ' The seed value itself is never printed, only its length. For example, a 16-character
        ' seed shows "RemoteSeed Length:16", and a null seed shows "RemoteSeed:(null)".
        Return String.Format("Device (Id:{0}, Type:{1}, Name:{2}, Enabled:{3}, RemoteSeed{4}", Me.DeviceId, Me.DeviceType, If(Me.DeviceName, ""), Me.Enabled, If(Me.RemoteSeed Is Nothing, ":(null)", String.Format(" Length:{0}", Me.RemoteSeed.Length)))
    End Function

End Class

''' <summary>
''' Gives out random words of at least a minimum length from lines loaded from a text file.
''' </summary>
Public Class Dictionary

    Dim _minimumWordLength As Integer
    Dim _longestWord As Integer
    ''' <summary>
    ''' Every accepted line from every Load call, in file order, and never filtered by length.
    ''' </summary>
    Dim _dictionarySource As New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' A lazily built cache of the source words that meet the current minimum length. It is empty
    ''' until the first GetRandomWord call.
    ''' </summary>
    Dim _dictionary As New System.Collections.Generic.List(Of String)

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Sets the minimum before loading, so Load can check that the file holds a long enough word.
    ''' </summary>
    Public Sub New(minimumWordLength As Integer)
        Me._minimumWordLength = minimumWordLength
    End Sub

    Public Property MinimumWordLength() As Integer
        Get
            Return Me._minimumWordLength
        End Get
        Set(value As Integer)
            Me._minimumWordLength = value
            ' Clearing the cache makes the next GetRandomWord rebuild it with the new minimum.
            _dictionary.Clear()
        End Set
    End Property

    Public ReadOnly Property LongestWord() As Integer
        Get
            Return Me._longestWord
        End Get
    End Property

    ''' <summary>
    ''' Calling Load again adds to the existing source list, and the longest length is kept as a
    ''' maximum across all loads.
    ''' </summary>
    Public Sub Load(dictFilePath As String)
        Dim word As String
        Dim allWords() As String

        If System.IO.File.Exists(dictFilePath) Then
            allWords = System.IO.File.ReadAllLines(dictFilePath)
            For Each word In allWords
                ' Only lines made entirely of ASCII letters are kept. Lines with spaces, digits or
                ' accented letters are skipped, while an empty line matches and is kept.
                If System.Text.RegularExpressions.Regex.IsMatch(word, "^[a-zA-Z]*$") Then
                    _dictionarySource.Add(word)
                    If word.Length > _longestWord Then _longestWord = word.Length
                End If
            Next
            ' Throws when not one kept word reaches the minimum. For example, a minimum of 8 with
            ' a longest word of 6 fails, and the words stay in the source list.
            If _longestWord < Me._minimumWordLength Then
                Throw New ApplicationException("No dictionary entry with a minimum length of " & Me._minimumWordLength.ToString() & " could be found in the dictionary file. The longest entry found is " & _longestWord.ToString() & " characters.")
            End If
        Else
            Throw New ApplicationException(String.Format("Dictionary file not found for path {0}.", dictFilePath))
        End If
    End Sub

    Public Function GetRandomWord() As String
        ' Filters the source only when the cache is empty. For example, with a minimum of 5 and
        ' source words "cat", "horse" and "zebra", the cache becomes "horse" and "zebra".
        If _dictionary.Count = 0 Then
            For Each word As String In _dictionarySource
                If word.Length >= _minimumWordLength Then
                    _dictionary.Add(word)
                End If
            Next
        End If
        Return _dictionary.Item(SymmetricCrypto.NextRandom(0, _dictionary.Count))
    End Function

End Class
