Imports System.IO
Imports Fenrirex.Yubikey.Offline
Imports Xunit

Partial Public Class YubikeyTests

    ''' <summary>
    ''' The online check through the validation client against the Yubico stand-in
    ''' (tools/servers.sh), which is given this key's AES key in its keys file and checks the OTP itself.
    ''' </summary>
    <Fact>
    Public Sub OnlineOtpIsAcceptedOnceAndRefusedWhenReplayed()
        Dim keys = Environment.GetEnvironmentVariable("FENRIREX_YUBICO_KEYS")
        File.AppendAllText(keys, $"{PublicId} {PrivateId} {AesKey}{vbLf}")
        ' The stand-in remembers the counters it saw; the keys file only grows, so its length is a fresh one.
        Dim otp = MakeOtp(File.ReadAllLines(keys).Length, 1)
        Dim result As YubiKeyStorage = Nothing

        Assert.True(Yubikey.Engine.ValidateOtp(otp, New List(Of String) From {PublicId}, Nothing, result, Log))
        Assert.Equal(PublicId, result.PublicId)
        Assert.False(Yubikey.Engine.ValidateOtp(otp, New List(Of String) From {PublicId}, Nothing, result, Log))
    End Sub

End Class
