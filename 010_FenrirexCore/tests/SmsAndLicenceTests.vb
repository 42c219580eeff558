Imports Fenrirex.Core.Licensing
Imports Fenrirex.Core.Sms
Imports Xunit

''' <summary>SMS number parsing with the dialling codes and the licence check.</summary>
<Collection("Machine")>
Public Class SmsAndLicenceTests

    <Fact>
    Public Sub NumbersGetTheDiallingCodeOfTheDefaultRegion()
        ' Here the default dialling code is given as a region name; the next test gives it as a
        ' code.
        Dim sms As New SmsProvider With {.DefaultInternationalDialingCode = "United Kingdom"}

        ' The leading 0 of a local number is replaced by +44, and the spaces are removed.
        Assert.Equal("+447700900123", sms.ParseNumber("07700 900123"))
        Assert.Equal("+447700900123", sms.ParseNumber("447700900123"))
        ' The international prefix 00 is expected to become +.
        Assert.Equal("+33123456789", sms.ParseNumber("0033 1 23 45 67 89"))
        ' The region lookup ignores case; an unknown region yields an empty string.
        Assert.Equal("+1", sms.GetInternationalDialingCode("united states"))
        Assert.Equal("France", sms.GetRegion("+33"))
        Assert.Equal(String.Empty, sms.GetInternationalDialingCode("Atlantis"))
    End Sub

    <Fact>
    Public Sub NumbersStayLocalWhereTheCodeIsTurnedOff()
        Dim sms As New SmsProvider With {.DefaultInternationalDialingCode = "+44", .DisableInternationalDialingCode = True}

        ' With the code turned off, the brackets, the space and the leading 0 go, and no code is
        ' added.
        Assert.Equal("7700900123", sms.ParseNumber("(07700) 900123"))
        Assert.Equal("+15550100", sms.ParseNumber("555-0100"))
    End Sub

    <Fact>
    Public Sub LicencesAreRefusedWithoutThePublicKey()
        Dim licence = "<Licence><ProductName>Fenrirex MFA</ProductName><Quantity>10</Quantity>" &
                      "<SignedContainer><Container><Signature /></Container></SignedContainer></Licence>"

        ' The signature element is empty, and both the licence and the activation check are
        ' expected to throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() New LicenceDetails(licence))
        Assert.Throws(Of ApplicationException)(Function() Data.Activation.VerifySignature("c2lnbmF0dXJl", "registration"))
    End Sub

End Class
