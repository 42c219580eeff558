' Builds a licence record from licence XML and refuses to complete construction unless the
' embedded signed container passes signature verification. All three constructors keep the source
' text in LicenceXML and then call Load. Load reads fields by element name, captures the
' SignedContainer markup and hands it to LicenceManager to verify. The remaining functions work
' out expiry, time-to-live and grace-period figures from StartDate, ValidityPeriod, LastUpdate and
' Offline against the current local clock. A ValidityPeriod of 0 means the licence does not
' expire.
Imports System.Xml
Imports System.Runtime.InteropServices

Namespace Licensing
''' <summary>
''' An activated LicenceDetails object is the result of verifying its corresponding signed container and 
''' loading its information in this object.
''' </summary>
Public Class LicenceDetails
    ''' <summary>
    ''' Days allowed after LastUpdate before the usage grace period runs out, and days after
    ''' StartDate for the activation grace period; offline licences bypass both.
    ''' </summary>
    Public Const UsageGracePeriod As Integer = 60
    Public Const ActivationGracePeriod As Integer = 30

    Public Property SignedContainer As String
    Public Property LicenceKey As String
    Public Property Customer As String
    Public Property ProductName As String
    Public Property StartDate As Date
    ''' <summary>
    ''' Stays -1 when the XML has no ValidityPeriod element, while 0 is read by the date functions
    ''' as no expiry.
    ''' </summary>
    Public Property ValidityPeriod As Integer = -1
    Public Property Quantity As Integer
    Public Property Offline As Boolean
    Public Property LastUpdate As Date
    Public Property DateCreated As Date
    Public Property LicenceXML As String

    Public Sub New(ByVal settings As LicenceSettings)
        If settings Is Nothing Then
            Throw New ArgumentNullException("settings")
        End If

        LicenceXML = settings.LicenceXML

        Dim doc = New XmlDocument()
        doc.LoadXml(LicenceXML)
        Load(doc)
    End Sub

    Public Sub New(ByVal xmlString As String)
        If String.IsNullOrEmpty(xmlString) Then
            Throw New ArgumentException("xmlString may not be null or empty", "xmlString")
        End If

        LicenceXML = xmlString

        Dim doc = New XmlDocument()
        doc.LoadXml(LicenceXML)
        Load(doc)
    End Sub

    Public Sub New(ByVal doc As XmlDocument)
        If doc Is Nothing Then
            Throw New ArgumentNullException("doc")
        End If

        LicenceXML = doc.OuterXml

        Load(doc)
    End Sub

    ''' <summary>
    ''' Elements are matched by name at any depth, and a name that appears more than once keeps the
    ''' last value read. CInt, CBool and the date parser throw on text they cannot convert, which
    ''' aborts construction.
    ''' </summary>
    Private Sub Load(ByVal doc As XmlDocument)
        If doc Is Nothing Then
            Throw New ArgumentNullException("doc")
        End If

        Using reader = New XmlNodeReader(doc)
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    Select Case reader.Name
                        Case "LicenceKey"
                            LicenceKey = reader.ReadString()

                        Case "Customer"
                            Customer = reader.ReadString()

                        Case "ProductName"
                            ProductName = reader.ReadString()

                        Case "StartDate"
                            StartDate = Common.GetDateFromString(reader.ReadString())

                        Case "ValidityPeriod"
                            ValidityPeriod = CInt(reader.ReadString())

                        Case "Quantity"
                            Quantity = CInt(reader.ReadString())

                        Case "Offline"
                            Offline = CBool(reader.ReadString())

                        Case "LastUpdate"
                            LastUpdate = Common.GetDateFromString(reader.ReadString())

                        Case "DateCreated"
                            DateCreated = Common.GetDateFromString(reader.ReadString())
                    End Select
                End If
            End While
        End Using
        ' A separate reader captures the container's inner XML as markup, so the signature check
        ' sees its elements and attributes rather than flattened text.
        Using reader = New XmlNodeReader(doc)
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "SignedContainer" Then
                    SignedContainer = reader.ReadInnerXml()
                End If
            End While
        End Using

        Dim frameworkDescription = RuntimeInformation.FrameworkDescription


        ' The check runs after all fields are set, but a failure throws, so no caller receives an
        ' instance whose container did not verify.
        If Not LicenceManager.VerifyXmlDigitalSignature(SignedContainer) Then
            Throw New ApplicationException("Licence digital signature failure.")
        End If
    End Sub

    Public Function LicenceProduct() As LicenceProducts
        Return LicenceManager.GetLicenceProductFromName(ProductName)
    End Function

    Public Function HasExpired() As Boolean
        If ValidityPeriod = 0 Then
            Return False
        Else
            ' Compares StartDate plus ValidityPeriod with the local time now, so a 30-day licence
            ' starting at noon counts as expired from noon 30 days later.
            Return StartDate.AddDays(ValidityPeriod) < Date.Now
        End If
    End Function

    Public Function LastUpdateGracePeriodExpired() As Boolean
        Return LastUpdateGracePeriodDaysRemaining() = 0
    End Function

    Public Function LastUpdateGracePeriodDaysRemaining() As Integer
        If Offline Then Return Integer.MaxValue

        ' Elapsed days are rounded to the nearest whole number, with halves going to even, before
        ' subtracting. For example, 45.6 days since LastUpdate gives 60 - 46 = 14. The result is
        ' clamped at 0, which LastUpdateGracePeriodExpired treats as expired.
        Dim DaysRemaining = UsageGracePeriod - Convert.ToInt32((Date.Now - LastUpdate).TotalDays)

        If DaysRemaining < 0 Then
            Return 0
        Else
            Return DaysRemaining
        End If
    End Function

    Public Function ActivationGracePeriodExpired() As Boolean
        Return ActivationGracePeriodDaysRemaining() = 0
    End Function

    Public Function ActivationGracePeriodDaysRemaining() As Integer
        If Offline Then Return Integer.MaxValue

        ' The remaining time is rounded rather than truncated: a StartDate 20.4 days ago leaves
        ' 9.6 days, which is reported as 10.
        Dim DaysRemaining As Integer = CInt((StartDate.AddDays(ActivationGracePeriod) - Date.Now).TotalDays)

        If DaysRemaining < 0 Then
            Return 0
        Else
            Return DaysRemaining
        End If
    End Function

    Public Function LicenceTTLinDays() As Integer
        If ValidityPeriod = 0 Then Return -1

        ' .Days truncates toward zero, so 10.9 days left reports 10. The clamp turns a past expiry
        ' into 0, keeping it distinct from the -1 returned for no expiry.
        Dim DaysRemaining As Integer = (StartDate.AddDays(ValidityPeriod) - Date.Now).Days

        If DaysRemaining < 0 Then
            Return 0
        Else
            Return DaysRemaining
        End If
    End Function

    ''' <summary>
    ''' Licences of up to ActivationGracePeriod days, such as a 30-day trial, warn 7 days ahead, and
    ''' longer ones warn 21 days ahead. The default -1 also falls into the 7-day branch.
    ''' </summary>
    Public Function GetLicenceWarningDays() As Integer
        If ValidityPeriod = 0 Then
            Return Integer.MaxValue
        ElseIf ValidityPeriod <= ActivationGracePeriod Then
            Return 7
        Else
            Return 21
        End If
    End Function

    ''' <summary>
    ''' Unlike the other date functions, this does not special-case 0, so a non-expiring licence
    ''' yields StartDate itself.
    ''' </summary>
    Public Function GetExpiryDate() As Date
        Return StartDate.AddDays(ValidityPeriod)
    End Function

    Public Function InLicenceTtlWarningPeriod() As Boolean
        ' The > 0 test excludes both expired licences (0) and non-expiring ones (-1). With 15 days
        ' left on a 365-day licence, 15 < 21 gives True.
        Return LicenceTTLinDays() > 0 AndAlso LicenceTTLinDays() < GetLicenceWarningDays()
    End Function

    Public Function InActivationGraceWarningPeriod() As Boolean
        If Offline Then Return False

        ' The test includes 0, so a licence whose activation grace period has run out still
        ' reports as in the warning period.
        Return ActivationGracePeriodDaysRemaining() <= 7
    End Function
End Class
End Namespace
