Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Fenrirex.Core.Models.Fido2
Imports Fenrirex.Core.Models.Identity
Imports Xunit

''' <summary>The XML blobs the settings and users are stored in.</summary>
<Collection("Machine")>
Public Class BlobTests

    ''' <summary>
    ''' Wraps the key arguments as the List(Of String) the blob constructors take, with the first
    ''' argument as the encrypting key.
    ''' </summary>
    Private Shared Function Keys(ParamArray values As String()) As List(Of String)
        Return New List(Of String)(values)
    End Function

    <Fact>
    Public Sub ProtectedGlobalSettingsComeBackFromTheirEncryptedForm()
        Dim blob As New XMLBlobGlobalSettingsProtected(String.Empty, Keys("key-1"))
        blob.SMTPPassword = "smtp secret"
        blob.CmsSettings = New CmsSettings With {.CmsClientId = "cms-client"}
        blob.Applications = New List(Of ApplicationSettings) From {New ApplicationSettings("app-1") With {.ServiceSettings = New OidcSettings()}}
        blob.ExternalSettingsValues = New List(Of ExternalSettings) From {New GoogleExternalSettings("Google") With {.ClientId = "g-id"}}
        Dim stored = blob.GetXMLdataEncrypted()
        ' The encrypted form must not carry the secret as plain text.
        Assert.DoesNotContain("smtp secret", stored)

        ' Opened with the second key: marked, so that the next save uses the first.
        Dim loaded As New XMLBlobGlobalSettingsProtected(stored, Keys("key-0", "key-1"))
        ' The blob was encrypted with key-1, which is second here, so only the later key opens it
        ' and the blob is flagged.
        Assert.True(loaded.Modified)
        Assert.Equal("smtp secret", loaded.SMTPPassword)
        Assert.Equal("cms-client", loaded.CmsSettings.CmsClientId)
        Assert.IsType(Of OidcSettings)(loaded.Applications.Single().ServiceSettings)
        Dim google = Assert.IsType(Of GoogleExternalSettings)(loaded.ExternalSettingsValues.Single())
        Assert.Equal("g-id", google.ClientId)

        ' With key-1 first, decryption succeeds at once and nothing is flagged.
        Dim reread As New XMLBlobGlobalSettingsProtected(stored, Keys("key-1"))
        Assert.False(reread.Modified)
        ' Assigning a list with the same content leaves Modified False, while CmsSettings.Empty
        ' differs from the loaded settings and sets it.
        reread.Applications = loaded.Applications
        Assert.False(reread.Modified)
        reread.CmsSettings = CmsSettings.Empty
        Assert.True(reread.Modified)
    End Sub

    <Fact>
    Public Sub PinGridBlobsComeBackAndMarkOnlyRealChanges()
        ' A Nothing blob starts Modified, as an empty one does.
        Dim secret As New XmlBlobPinGridUserProtected(Nothing, Keys("key-1"))
        Assert.True(secret.Modified)
        secret.PinGridMIP = "1,2,3,4"
        secret.PinGridLastLogins = {"202401010000"}
        secret.PinGridMIPCreationDate = New Date(2024, 2, 29)
        secret.PinGridMatrixNumberOfSquares = 8
        secret.PinGridTokenBuffer = {"a", "b"}
        secret.PinGridTokenLifespan = 5

        ' Loading writes the fields directly, so a clean round trip with the same key leaves
        ' Modified False.
        Dim loaded As New XmlBlobPinGridUserProtected(secret.GetXMLdataEncrypted(), Keys("key-1"))
        Assert.False(loaded.Modified)
        Assert.Equal("1,2,3,4", loaded.PinGridMIP)
        Assert.Equal({"202401010000"}, loaded.PinGridLastLogins)
        Assert.Equal(New Date(2024, 2, 29), loaded.PinGridMIPCreationDate)
        Assert.Equal(8, loaded.PinGridMatrixNumberOfSquares)
        ' MIPHistory was never set; it is written empty and comes back as an empty array, not
        ' Nothing.
        Assert.Empty(loaded.PinGridMIPHistory)
        Assert.Equal({"a", "b"}, loaded.PinGridTokenBuffer)
        ' Assigning the value already held does not mark the blob; only 6, a different value,
        ' does.
        loaded.PinGridTokenLifespan = 5
        Assert.False(loaded.Modified)
        loaded.PinGridTokenLifespan = 6
        Assert.True(loaded.Modified)

        Dim settings As New XmlBlobPinGridUser(String.Empty)
        settings.PinGridEnable2FA = True
        ' The enum value is stored as an Integer, hence the CInt in the comparison below.
        settings.PinGridDelivery = DeliveryMethods.SMS
        Dim readBack As New XmlBlobPinGridUser(settings.GetXMLdata())
        Assert.False(readBack.Modified)
        Assert.True(readBack.PinGridEnable2FA)
        Assert.False(readBack.PinGridRequire2FA)
        Assert.Equal(CInt(DeliveryMethods.SMS), readBack.PinGridDelivery)
    End Sub

    <Fact>
    Public Sub ABlobNoKeyOpensIsRefused()
        Dim secret As New XmlBlobPinGridUserProtected(String.Empty, Keys("key-1"))
        secret.PinGridMIP = "1,2"
        Dim stored = secret.GetXMLdataEncrypted()

        ' Neither key in the list decrypts the blob, so the constructor throws instead of
        ' returning empty settings.
        Assert.Throws(Of CryptographicException)(Function() New XmlBlobPinGridUserProtected(stored, Keys("key-2")))
    End Sub

    <Fact>
    Public Sub ACredentialThatCannotBeReadLeavesTheOthersStored()
        Dim secret As New XmlBlobCoreUserProtected(String.Empty, Keys("key-1"))
        secret.Credentials = New List(Of Models.Credential) From {New FidoCredential With {.Name = "retired"}, New FidoCredential With {.Name = "kept"}}
        ' The first entry names a credential type that this version does not have.
        Dim xml = New Regex("FidoCredential,").Replace(secret.GetXmlData(), "RetiredCredential,", 1)

        ' Encrypted directly with the same key so that decryption succeeds and only the credential
        ' parsing is tested.
        Dim loaded As New XmlBlobCoreUserProtected(XmlCommon.EncryptXML(xml, "key-1"), Keys("key-1"))

        Assert.Equal("kept", Assert.IsType(Of FidoCredential)(loaded.Credentials.Single()).Name)
        ' The readable credential is still written on the next save.
        Assert.Contains("""kept""", loaded.GetXmlData())
    End Sub

End Class
