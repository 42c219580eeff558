Imports Xunit
Public Class SmokeTests
    <Fact>
    Public Sub LuhnDigit()
        Assert.Equal("79927398713", CheckDigitExtension.AppendCheckDigit("7992739871"))
    End Sub
End Class
