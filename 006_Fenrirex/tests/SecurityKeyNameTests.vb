Imports Xunit

Partial Public Class PlatformTests

    ' As the key settings dialog (007) names a user's key: from the list the library
    ' carries. The list is read once a process, and the test of the lists in files gives it files
    ' of its own (in this class, so not at the same time): this one reads it in a domain of its own.
    <Fact>
    Public Sub AKnownSecurityKeyIsNamedFromTheEmbeddedList()
        Dim domain = AppDomain.CreateDomain("metadata", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf NameAYubiKey)
            Assert.Equal("YubiKey 5 Series with NFC", domain.GetData("name"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub NameAYubiKey()
        AppDomain.CurrentDomain.SetData("name", MetaData.GetSecurityKey("2fc0579f-8113-47ea-b116-bb5a8db9202a", New Logfile()).Description)
    End Sub

End Class
