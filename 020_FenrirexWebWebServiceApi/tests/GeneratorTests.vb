Imports System.Net
Imports System.Security.Cryptography
Imports AuthRad.wsFenrirex
Imports Fenrirex.Core
Imports Xunit

''' <summary>What the service makes and hands out on request: MIPs, and pre-sent tokens by mail.</summary>
<Collection("Site")>
Public Class GeneratorTests

    Private ReadOnly _site As RunningSite

    Public Sub New(site As RunningSite)
        _site = site
    End Sub

    ' A random MIP of the settings' length for each grid size, its cells on the grid.
    <Fact>
    Public Sub AMipIsGeneratedForEachGridSize()
        Dim length = Singleton.Instance().GetGlobalSettingsNoCache().PinGridMIPMinLength
        For Each size In {6, 8}
            Dim answer = _site.Post("PinGridGenerateMIP", _site.Administrator, "gridSize", CStr(size), "complexPattern", "false")
            Assert.True(answer.Status = HttpStatusCode.OK, answer.Text)
            Dim cells = answer.Text.Split(","c).Select(Function(cell) CInt(cell)).ToArray()
            Assert.Equal(length, cells.Length)
            Assert.All(cells, Sub(cell) Assert.InRange(cell, 1, size * size))
        Next
    End Sub

    ' A batch of PINpass tokens made for an empty buffer and mailed, through the
    ' SOAP client; a batch the mail server refuses is no batch, and the buffer is left as it was.
    <Fact>
    Public Sub PresendTokensAreMadeAndMailed()
        Dim seed(31) As Byte
        RandomNumberGenerator.Create().GetBytes(seed)
        Dim address = $"presend-{Guid.NewGuid().ToString("N").Substring(0, 6)}@fenrirex.test"
        Dim buffer As String() = {}, retries As Date() = {}
        Using service As New WSAPI() With {.Url = _site.Address & "WSAPI.asmx"}
            Dim tokens = service.SendPresendToken(AuthRad.wsFenrirex.ApplicationProviderLibraries.PinPass, buffer, {}, 3, 6, seed, retries, AuthRad.wsFenrirex.DeliveryMethods.Email, address, {})
            Assert.Equal(3, tokens.Length)
            Assert.Equal(tokens, buffer)
            Dim message = RunningSite.Received(address)
            Assert.All(tokens, Sub(token) Assert.Contains(Fenrirex.PinPass.Engine.GetTOTPToken(seed, token, 6, True), message))

            Dim earlier As String() = {"0-0"}
            Assert.Equal({"0-0"}, service.SendPresendToken(AuthRad.wsFenrirex.ApplicationProviderLibraries.PinPass, earlier, {}, 3, 6, seed, retries, AuthRad.wsFenrirex.DeliveryMethods.Email, "nobody@fenrirex.invalid", {}))
            Assert.Equal({"0-0"}, earlier)
        End Using
    End Sub

    ' A batch by mail has no SMS retry queue and no PINphrase answers, and the client may send none.
    <Fact>
    Public Sub APresendBatchByMailNeedsNoRetryQueueOrAnswers()
        Dim buffer As String() = {}, retries As Date() = Nothing
        Using service As New WSAPI() With {.Url = _site.Address & "WSAPI.asmx"}
            Assert.Equal(3, service.SendPresendToken(AuthRad.wsFenrirex.ApplicationProviderLibraries.PinPass, buffer, {}, 3, 6, New Byte(31) {}, retries,
                AuthRad.wsFenrirex.DeliveryMethods.Email, $"presend-{Guid.NewGuid().ToString("N").Substring(0, 6)}@fenrirex.test", Nothing).Length)
        End Using
    End Sub

End Class
