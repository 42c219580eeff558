Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Fenrirex.Windows

Namespace Sms

''' <summary>
''' Holds the settings for one SMS gateway and sends single messages through it. ID selects the
''' provider, and the Supports and Requires functions use it to decide which other settings are
''' kept. Load and Save convert those settings to and from one delimited string. SendSMS checks its
''' input, normalises the number, maps characters and sends one HTTP request. Failures are reported
''' through ErrorCode and ErrorMessage rather than by throwing. The Omantel provider has two
''' variants, chosen by a flag read from the registry.
''' </summary>
Public Class SmsProvider

    ' The maximum that any provider can receive is 160.
    Private Const MAXSIZE As Integer = 160

#Region "Properties"
    ''' <summary>
    ''' Every Supports, Requires, URL, query, method and response branch switches on this value.
    ''' Assign it only through ID, so that ProviderName is refreshed at the same time.
    ''' </summary>
    Private _id As ProviderIDs
    ''' <summary>
    ''' These are written through their property setters, which store an empty string when the
    ''' current provider does not accept the value. Infobip sending can also shorten _fromInfo in
    ''' place.
    ''' </summary>
    Private _password, _fromInfo, _defaultInternationalDialingCode As String
    ''' <summary>
    ''' The raw stored flags. The public getters mask them, so callers see False, or True for
    ''' required SSL, whatever was stored for a provider that cannot honour them.
    ''' </summary>
    Private _useSSL, _overwriteMessage, _enableFlash As Boolean

    ''' <summary>
    ''' What this holds depends on the provider: a login name, an API key, a "name,key" pair for
    ''' ClickATellLegacy and MobileSasa, or the server host name for the Omantel MoF variant.
    ''' SendSMS refuses to send when it is empty.
    ''' </summary>
    Public Property Username As String
    ''' <summary>
    ''' When True, ParseNumber keeps numbers without a country prefix as local numbers and only
    ''' strips separator characters.
    ''' </summary>
    Public Property DisableInternationalDialingCode As Boolean
    ''' <summary>
    ''' Outcome of the last SendSMS call. 0 means success. 300 to 304 are local validation failures,
    ''' 999 is a transport or parsing failure, and other values come from the provider's reply. It
    ''' is not cleared when a send starts, so some unmatched replies leave the previous value in
    ''' place.
    ''' </summary>
    Public ReadOnly Property ErrorCode As Integer
    Public ReadOnly Property ErrorMessage As String
    ''' <summary>
    ''' Set only by the ID setter, through IdToName. Save turns it back into a number with NameToID,
    ''' so this name decides the saved provider number.
    ''' </summary>
    Public ReadOnly Property ProviderName As String

    ''' <summary>
    ''' Registry helper, used here only to read the OmantelMof value in the constructor.
    ''' </summary>
    Private _reg As New Fenrirex.Registry
    ''' <summary>
    ''' When True, the Omantel provider uses its MoF variant instead of the hosted one. This changes
    ''' its display name, URL, HTTP method, flash support, username tip, query fields and the ApiKey
    ''' header. Error messages also become more detailed.
    ''' </summary>
    Private _flgOmantelMof As Boolean
    ''' <summary>
    ''' Reads the OmantelMof DWord once, with False as the default. The flag is fixed for the
    ''' lifetime of the object.
    ''' </summary>
    Public Sub New()
        Try
            ' v2.x to v3.x patch
            _flgOmantelMof = _reg.GetValue("OmantelMof", Microsoft.Win32.RegistryValueKind.DWord, False)
        Catch ex As Exception
            ' A missing key, an access error or a conversion failure all leave the standard
            ' Omantel behaviour in place.
            _flgOmantelMof = False
        End Try
    End Sub

    ''' <summary>
    ''' Setting ID also recomputes ProviderName. Setting it does not re-check Password, FromInfo or
    ''' the flags already stored, so assign ID before them; Load does this.
    ''' </summary>
    Public Property ID As ProviderIDs
        Get
            Return _id
        End Get
        Set(value As ProviderIDs)
            _id = value
            ' IdToName throws ApplicationException for a number outside the enum, so an unknown ID
            ' fails here, before _id is used anywhere else.
            _ProviderName = IdToName(value)
        End Set
    End Property

    ''' <summary>
    ''' The setter reads SupportsPassword for the current _id. A password assigned before ID, or for
    ''' a provider such as ClickATell, is stored as an empty string.
    ''' </summary>
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            ' Mediaburst, ClickATell and both Unifonic variants authenticate with Username alone,
            ' so their password is discarded. Disabled also discards it.
            If SupportsPassword() Then
                _password = value
            Else
                _password = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter both follow the provider tables. Required SSL always reads True, and
    ''' an unsupported provider always stores False. GetProviderBaseURL picks its scheme from this
    ''' getter.
    ''' </summary>
    Public Property UseSSL As Boolean
        Get
            ' A provider in RequiresSSL reports True even if False was stored earlier under
            ' another ID.
            If RequiresSSL() Then Return True Else Return _useSSL
        End Get
        Set(value As Boolean)
            If SupportsSSL() Then
                ' For example, with ID = Yamamah, setting UseSSL to False still stores True.
                If RequiresSSL() Then _useSSL = True Else _useSSL = value
            Else
                _useSSL = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only AQL and the four BulkSMS variants accept this option. For other providers both get and
    ''' set collapse to False.
    ''' </summary>
    Public Property OverwriteMessage As Boolean
        Get
            ' Masking in the getter matters because Save writes this getter, not the field. A
            ' stale True from an earlier provider is therefore never saved.
            If SupportsOverwriteMessage() Then Return _overwriteMessage Else Return False
        End Get
        Set(value As Boolean)
            ' GetProviderQueryString reads the field, not this property, so clearing it here is
            ' what stops an unsupported provider from receiving the option.
            If SupportsOverwriteMessage() Then _overwriteMessage = value Else _overwriteMessage = False
        End Set
    End Property

    ''' <summary>
    ''' Flash support depends on the provider and, for Omantel, on the MoF flag. As with the other
    ''' option flags, the getter masks the value for providers that do not support it.
    ''' </summary>
    Public Property EnableFlash As Boolean
        Get
            ' For Omantel this answer changes with _flgOmantelMof, so the same saved flag can read
            ' True or False depending on the registry setting.
            If SupportsFlash() Then Return _enableFlash Else Return False
        End Get
        Set(value As Boolean)
            ' The query builder reads _enableFlash directly, so this reset is what keeps flash
            ' parameters off unsupported providers.
            If SupportsFlash() Then _enableFlash = value Else _enableFlash = False
        End Set
    End Property

    ''' <summary>
    ''' The sender ID or originator. It is blanked for Disabled, Inforelics and Omantel, where the
    ''' sender cannot be chosen by the client.
    ''' </summary>
    Public Property FromInfo As String
        Get
            Return _fromInfo
        End Get
        Set(value As String)
            ' The check uses the current _id, so FromInfo must be set after ID for the value to be
            ' kept.
            If SupportsFromInfo() Then
                _fromInfo = value
            Else
                _fromInfo = String.Empty
            End If
        End Set
    End Property

    ''' <summary> Get the Default International Dialing Code.
    ''' If the value returned is not expected ensure that the code includes the + prefix.
    ''' This code is used to override the GetLocalDialingRegion in GetInternationalDialingCode </summary>
    ''' <remarks>Used as the default international dialing code for numbers not containing a dialing prefix</remarks>
    Public Property DefaultInternationalDialingCode As String
        Get
            ' Empty until it is set or until ParseNumber fills it once from the machine's region.
            ' After that, every later number reuses the cached code.
            Return _defaultInternationalDialingCode
        End Get
        Set(value As String)
            ' A value starting with "+" is taken as a dialing code and kept as-is. For example,
            ' "+44" is stored unchanged.
            If Left(value, 1) = "+" Then
                _defaultInternationalDialingCode = value
            Else
                ' Anything else is treated as a region name and looked up in the embedded
                ' dialing-code CSV. "None" (any case) and unknown names both give an empty string.
                _defaultInternationalDialingCode = GetInternationalDialingCode(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' These numbers are what Save writes and Load reads back, so existing values must not be
    ''' renumbered. GetProviderNames also loops over 0 to Count-1, so the values are expected to
    ''' stay contiguous from 0.
    ''' </summary>
    Public Enum ProviderIDs
        Disabled = 0
        AQL = 1
        BulkSMSInt = 2
        ClickATellLegacy = 3
        BulkSMSUK = 4
        BulkSMSUSA = 5
        BulkSMSSouthAfrica = 6
        Mediaburst = 7
        EE_UK = 8
        Infobip = 9
        MobiWeb = 10
        MobileSasa = 11
        JawalbSMS = 12
        ClickATell = 13
        UnifonicNextGen = 14
        Yamamah = 15
        UnifonicLegacy = 16
        Inforelics = 17
        Omantel = 18
    End Enum

    ''' <summary>
    ''' Case Else returns True, so any new enum member supports SSL unless it is added here. Every
    ''' provider listed in RequiresSSL falls through to True here.
    ''' </summary>
    Public Function SupportsSSL() As Boolean
        Select Case _id
            Case ProviderIDs.Disabled
                Return False
            Case ProviderIDs.BulkSMSInt
                Return False
            Case ProviderIDs.BulkSMSUK
                Return False
            Case ProviderIDs.BulkSMSUSA
                Return False
            Case ProviderIDs.BulkSMSSouthAfrica
                Return False
            Case ProviderIDs.MobiWeb
                Return False
            Case ProviderIDs.MobileSasa
                Return False
            Case ProviderIDs.Inforelics
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' These providers are always contacted over https. The UseSSL getter and setter both defer to
    ''' this list.
    ''' </summary>
    Public Function RequiresSSL() As Boolean
        Select Case _id
            Case ProviderIDs.Mediaburst
                Return True
            Case ProviderIDs.ClickATell
                Return True
            Case ProviderIDs.Yamamah
                Return True
            Case ProviderIDs.Omantel
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only these five providers receive a replace parameter in the query string: replace_sms for
    ''' AQL and replace_msg_id for the BulkSMS group.
    ''' </summary>
    Public Function SupportsOverwriteMessage() As Boolean
        Select Case _id
            Case ProviderIDs.AQL
                Return True
            Case ProviderIDs.BulkSMSInt
                Return True
            Case ProviderIDs.BulkSMSUK
                Return True
            Case ProviderIDs.BulkSMSUSA
                Return True
            Case ProviderIDs.BulkSMSSouthAfrica
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Feeds the EnableFlash property. Each listed provider has a matching flash parameter in
    ''' GetProviderQueryString, and Omantel's depends on the MoF flag.
    ''' </summary>
    Public Function SupportsFlash() As Boolean
        Select Case _id
            Case ProviderIDs.AQL
                Return True
            Case ProviderIDs.BulkSMSInt
                Return True
            Case ProviderIDs.ClickATellLegacy
                Return True
            Case ProviderIDs.BulkSMSUK
                Return True
            Case ProviderIDs.BulkSMSUSA
                Return True
            Case ProviderIDs.BulkSMSSouthAfrica
                Return True
            Case ProviderIDs.EE_UK
                Return True
            Case ProviderIDs.Infobip
                Return True
            Case ProviderIDs.MobiWeb
                Return True
            Case ProviderIDs.Omantel
                ' In the MoF variant the query string has no flash field, so reporting False keeps
                ' the UI and the saved value consistent with what is sent.
                If _flgOmantelMof Then
                    Return False    ' Not Supported by MoF
                Else
                    Return True     ' Mobile Services is supported by Omantel
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Case Else returns True, so a new provider accepts a sender ID by default unless it is listed
    ''' here.
    ''' </summary>
    Public Function SupportsFromInfo() As Boolean
        Select Case _id
            Case ProviderIDs.Disabled
                Return False
            Case ProviderIDs.Inforelics
                Return False
            Case ProviderIDs.Omantel
                Return False    ' Sender Id is owned by the Service so cannot be optioned from the client.
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' These providers pass their credential in Username. Returning False makes the Password setter
    ''' discard any value.
    ''' </summary>
    Public Function SupportsPassword() As Boolean
        Select Case _id
            Case ProviderIDs.Disabled
                Return False
            Case ProviderIDs.Mediaburst
                Return False
            Case ProviderIDs.ClickATell
                Return False
            Case ProviderIDs.UnifonicNextGen
                Return False
            Case ProviderIDs.UnifonicLegacy
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Help text for the UI field that sets DefaultInternationalDialingCode. It describes the
    ''' fallback that ParseNumber applies to numbers without a prefix.
    ''' </summary>
    Public Function TipDefaultCountryCode() As String
        Return "Select the default country dialing code to use when a" & vbCrLf &
        "phone number does not contain an international dialing code." & vbCrLf &
        "This setting is ignored when a phone number does contain a country dialing code."
    End Function
    ''' <summary>
    ''' Help text for the sender field, specific to each provider. Providers without specific
    ''' guidance get an empty string, which callers can use to show no tip.
    ''' </summary>
    Public Function TipFromInfo() As String
        Select Case _id
            Case ProviderIDs.AQL
                Return "The originator sets who the message appears to be from." & vbCrLf &
                        "This can be any MSISDN (upto 16 digits) or any alphanumeric string (upto 11 characters)."
            Case ProviderIDs.BulkSMSInt
                Return "Sender id / origin address (if alphanumeric, max 11 characters)." & vbCrLf &
                       "To request a sender id, log into your Bulk SMS account, go to User Account and click Change Sender ID."
            Case ProviderIDs.ClickATellLegacy
                Return "The source/sender address that the message will appear to come from also known as 'Sender ID'." & vbCrLf &
                        "These must be registered within your online account and approved by Click A Tell before they may be used."
            Case ProviderIDs.Mediaburst
                Return "The source/sender address that the message will appear to come from also known as 'Sender ID'." & vbCrLf &
                        "This can be either a 12 digit number or 11 characters long. NB: May not work as expected on all international networks."
            Case ProviderIDs.Infobip
                Return "The source/sender address that the message will appear to come from also known as 'Sender ID'." & vbCrLf &
                        "This can be either a 14 digit number or 11 characters long. NB: May not work as expected on all international networks."
            Case ProviderIDs.EE_UK
                Return "The source/sender address that the message will appear to come from also known as 'Sender ID'." & vbCrLf &
                        "This can be either a 15 digit number or 11 characters long. NB: May not work as expected on all international networks."
            Case ProviderIDs.ClickATell
                Return "The ""from"" number that the message will appear to come from." & vbCrLf &
                        "Your Clickatell SMS Integration must be configured for Two-way messaging with a specified sending phone number before this feature may be used."
            Case ProviderIDs.Yamamah
                Return "The ""TagName"" that the message will appear to come from." & vbCrLf &
                        "You must activate the TagName by logging into yamamah.com website using your account then Add TagNames under TagNames page."
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Help text for the Username field. The comma formats described here are the ones SendSMS
    ''' checks (error 303) and GetProviderQueryString splits.
    ''' </summary>
    Public Function TipUsername() As String
        Select Case _id
            Case ProviderIDs.ClickATellLegacy
                Return "NB: Enter the Username and the API_ID seperated by a comma, e.g. 'Adam,1234567'."
            Case ProviderIDs.Mediaburst
                Return "Enter the API KEY for use with MyID from your Clockwork account."
            Case ProviderIDs.EE_UK
                Return "Enter the EE user account name in an email address format."
            Case ProviderIDs.MobileSasa
                Return "Enter the Username and the API Key seperated by a comma, e.g. 'Adam,1234567'."
            Case ProviderIDs.ClickATell
                Return "Enter the API KEY for use with MyID from the SMS Integration section of your Clickatell account."
            Case ProviderIDs.UnifonicNextGen
                Return "Enter the AppSid value for use with MyID from the API App section of your Unifonic NextGen account."
            Case ProviderIDs.Yamamah
                Return "Enter the username or Mobile number (format: 9665xxxxxxx) registered on Yamamah website."
            Case ProviderIDs.UnifonicLegacy
                Return "Enter the AppSid value for use with MyID from the API App section of your Unifonic Legacy account."
            Case ProviderIDs.Omantel
                ' Only the MoF variant reuses Username as a host name and Password as an API key,
                ' so only it needs an explanation.
                If _flgOmantelMof Then
                    Return String.Format("Enter the Internal server name / IP address - Note: This must match the SSL certificate.{0}Enter the ApiKey as the Password.", vbCrLf)
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function
#End Region


    ''' <summary>
    ''' Loads datastream for SMS information into object
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub Load(ByVal data As String)
        ' Null and empty input are rejected before parsing. Other malformed input is caught below
        ' and rethrown with the same exception type.
        If String.IsNullOrEmpty(data) Then Throw New ApplicationException("No SMS provider information was supplied.")
        Try
            ' Fields are delimited by "<->" in the order Save writes them. ID is assigned first
            ' because the Password, UseSSL, OverwriteMessage, EnableFlash and FromInfo setters all
            ' check the provider. For example, "1<->u<->p<->False<->True<->False<->Me" loads AQL
            ' with replace enabled. The string is converted to the enum and the Booleans by
            ' implicit conversion.
            ID = Split(data, "<->")(0)
            Username = Split(data, "<->")(1)
            ' A string with fewer than seven fields makes the index lookup throw, and Load then
            ' reports it as an ApplicationException. Fields already assigned keep their new
            ' values.
            Password = Split(data, "<->")(2)
            UseSSL = Split(data, "<->")(3)
            OverwriteMessage = Split(data, "<->")(4)
            EnableFlash = Split(data, "<->")(5)
            FromInfo = Split(data, "<->")(6)

        Catch ex As Exception
            ' The inner exception's full text, including its stack trace, is embedded in the
            ' message. No inner exception object is attached.
            Throw New ApplicationException(String.Format("Unable to load SMS provider data. {0}", ex))
        End Try
    End Sub

    ''' <summary>
    ''' The result round-trips through Load. The provider number comes from ProviderName through
    ''' NameToID, so both Omantel display names save as 18. The flags use the masking getters and
    ''' Boolean.ToString, so a saved line reads like
    ''' "18&lt;-&gt;host&lt;-&gt;key&lt;-&gt;True&lt;-&gt;False&lt;-&gt;False&lt;-&gt;". Values
    ''' containing "&lt;-&gt;" would shift the fields on reload.
    ''' </summary>
    Public Function Save() As String
        Return CInt(NameToID(_ProviderName)).ToString & _
               "<->" & Username & _
               "<->" & Password & _
               "<->" & UseSSL.ToString & _
               "<->" & OverwriteMessage.ToString & _
               "<->" & EnableFlash.ToString & _
               "<->" & FromInfo
    End Function

    ''' <summary>
    ''' Shared reverse lookup of the display names. Both Omantel names map to Omantel, so a saved
    ''' configuration survives a change of the MoF flag. Any unknown text, including Nothing, maps
    ''' to Disabled instead of failing.
    ''' </summary>
    Public Shared Function NameToID(ByVal name As String) As ProviderIDs
        Select Case name
            Case Is = provDisabled
                Return ProviderIDs.Disabled
            Case Is = propAQL
                Return ProviderIDs.AQL
            Case Is = provBulkSMSInt
                Return ProviderIDs.BulkSMSInt
            Case Is = provClickATellLegacy
                Return ProviderIDs.ClickATellLegacy
            Case Is = provBulkSMSUK
                Return ProviderIDs.BulkSMSUK
            Case Is = provBulkSMSUSA
                Return ProviderIDs.BulkSMSUSA
            Case Is = provBulkSMSSouthAfrica
                Return ProviderIDs.BulkSMSSouthAfrica
            Case Is = provMediaburst
                Return ProviderIDs.Mediaburst
            Case Is = provEE_UK
                Return ProviderIDs.EE_UK
            Case Is = provInfobip
                Return ProviderIDs.Infobip
            Case Is = provMobiWeb
                Return ProviderIDs.MobiWeb
            Case Is = provMobileSasa
                Return ProviderIDs.MobileSasa
            Case Is = provJawalbSMS
                Return ProviderIDs.JawalbSMS
            Case Is = provClickATell
                Return ProviderIDs.ClickATell
            Case Is = provUnifonicNextGen
                Return ProviderIDs.UnifonicNextGen
            Case Is = provYamamah
                Return ProviderIDs.Yamamah
            Case Is = provUnifonicLegacy
                Return ProviderIDs.UnifonicLegacy
            Case Is = provInforelics
                Return ProviderIDs.Inforelics
            ' Either display name is accepted because IdToName returns a different one depending
            ' on _flgOmantelMof.
            Case Is = provOmantel, Is = provOmantelMoF
                Return ProviderIDs.Omantel
            Case Else
                Return ProviderIDs.Disabled
        End Select
    End Function

    ''' <summary>
    ''' An instance method rather than Shared because the Omantel name depends on this object's MoF
    ''' flag. Every defined enum value has a name here.
    ''' </summary>
    Public Function IdToName(ByVal id As ProviderIDs) As String
        Select Case id
            Case ProviderIDs.Disabled
                Return provDisabled
            Case ProviderIDs.AQL
                Return propAQL
            Case ProviderIDs.BulkSMSInt
                Return provBulkSMSInt
            Case ProviderIDs.ClickATellLegacy
                Return provClickATellLegacy
            Case ProviderIDs.BulkSMSUK
                Return provBulkSMSUK
            Case ProviderIDs.BulkSMSUSA
                Return provBulkSMSUSA
            Case ProviderIDs.BulkSMSSouthAfrica
                Return provBulkSMSSouthAfrica
            Case ProviderIDs.Mediaburst
                Return provMediaburst
            Case ProviderIDs.EE_UK
                Return provEE_UK
            Case ProviderIDs.Infobip
                Return provInfobip
            Case ProviderIDs.MobiWeb
                Return provMobiWeb
            Case ProviderIDs.MobileSasa
                Return provMobileSasa
            Case ProviderIDs.JawalbSMS
                Return provJawalbSMS
            Case ProviderIDs.ClickATell
                Return provClickATell
            Case ProviderIDs.UnifonicNextGen
                Return provUnifonicNextGen
            Case ProviderIDs.Yamamah
                Return provYamamah
            Case ProviderIDs.UnifonicLegacy
                Return provUnifonicLegacy
            Case ProviderIDs.Inforelics
                Return provInforelics
            Case ProviderIDs.Omantel
                ' The same ID shows as a different name depending on the registry flag. NameToID
                ' accepts both names.
                If _flgOmantelMof Then Return provOmantelMoF Else Return provOmantel
            Case Else
                ' Reached only for numbers outside the enum, for example from a corrupt saved
                ' string passed through Load.
                Throw New ApplicationException("Unknown SMS Provider ID")
        End Select
    End Function

    ''' <summary>
    ''' Display names shown in the UI and matched by NameToID. Changing one changes what Save writes
    ''' only indirectly, but the name must stay unique so that NameToID returns the right ID.
    ''' </summary>
    Private Const provDisabled = "Disabled"
    Private Const propAQL = "AQL"
    Private Const provBulkSMSInt = "Bulk SMS International"
    Private Const provClickATellLegacy = "Clickatell (Legacy)"
    Private Const provBulkSMSUK = "Bulk SMS UK"
    Private Const provBulkSMSUSA = "Bulk SMS USA"
    Private Const provBulkSMSSouthAfrica = "Bulk SMS South Africa"
    Private Const provMediaburst = "Mediaburst Clockwork"
    Private Const provEE_UK = "EE UK Enterprise Messaging"
    Private Const provInfobip = "Infobip"
    Private Const provMobiWeb = "MobiWeb"
    Private Const provMobileSasa = "Mobile Sasa"
    Private Const provJawalbSMS = "Jawal B SMS (STC)"
    Private Const provClickATell = "Clickatell"
    Private Const provUnifonicNextGen = "Unifonic NextGen"
    Private Const provYamamah = "Yamamah"
    Private Const provUnifonicLegacy = "Unifonic (Legacy)"
    Private Const provInforelics = "Inforelics (Turkey)"
    ''' <summary>
    ''' The two Omantel names must both stay in NameToID's Omantel case, or saving under one flag
    ''' setting and loading under the other would fall back to Disabled.
    ''' </summary>
    Private Const provOmantel = "Omantel iSmart SMS"
    Private Const provOmantelMoF = "Omantel (MoF)"


#Region "PostWithJason"
    ' Support for POST rather than GET so we can send larger message data and provide additional properties.
    Private Function PostWithJason() As Boolean
        ' Only Yamamah sends a JSON body. SendHttpRequest then leaves the query string off the URL
        ' and GetProviderJsonContent builds the payload.
        Select Case _id
            Case ProviderIDs.Yamamah
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Chooses the request verb. POST providers other than Yamamah still carry their parameters in
    ''' the URL query string, because only the JSON path attaches a body.
    ''' </summary>
    Private Function GetHttpMethod() As HttpMethod ' Net.Http.HttpMethod
        Select Case _id
            Case ProviderIDs.AQL, ProviderIDs.BulkSMSInt, ProviderIDs.BulkSMSUK, ProviderIDs.BulkSMSUSA, ProviderIDs.BulkSMSSouthAfrica, ProviderIDs.Mediaburst, _
                 ProviderIDs.UnifonicNextGen, ProviderIDs.Yamamah, ProviderIDs.UnifonicLegacy
                Return HttpMethod.Post
            Case ProviderIDs.Omantel
                ' The MoF variant posts with an ApiKey header, while the hosted Omantel service is
                ' called with GET and credentials in the query.
                If _flgOmantelMof Then Return HttpMethod.Post Else Return HttpMethod.Get
            Case Else
                Return HttpMethod.Get
        End Select
    End Function
#End Region


    ''' <summary>
    ''' Builds the list for a provider picker, with Disabled first and the rest sorted by display
    ''' name. The Omantel entry appears under whichever name the MoF flag selects.
    ''' </summary>
    Public Function GetProviderNames() As String()
        Dim al As New List(Of String)

        ' The loop converts each index back to the enum. This relies on the values running 0 to 18
        ' with no gaps; a gap would make IdToName throw.
        For i As Integer = 0 To [Enum].GetNames(GetType(ProviderIDs)).Length - 1
            If i = 0 Then Continue For
            ' Return all Provider Names except 0 - "Disabled"
            al.Add(IdToName(i))
        Next

        ' Sorting is by display name, using the default comparison for the current culture.
        al.Sort()
        ' Disabled is added back at index 0 after sorting, so it always leads the list whatever
        ' its name.
        al.Insert(0, IdToName(ProviderIDs.Disabled))

        Return al.ToArray
    End Function

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure sets ErrorCode and ErrorMessage and
    ''' returns without throwing. Callers must read ErrorCode afterwards. A successful send usually
    ''' sets 0 inside ProcessHttpResponse.
    ''' </summary>
    Public Sub SendSMS(ByVal destination As String, ByVal message As String)
        ' -----------------------------------------------------------------
        ' 99        (Unknown) A general error has occurred.
        ' 300-399   (Provider message) A general error occurred with the SMS Gateway / Provider.
        ' -----------------------------------------------------------------
        ' - 301 Invalid message parameters received. SMS has not been sent.
        ' - 302 Message exceeds allowed size. SMS has not been sent.
        ' - 303 Username and api_id not in CSV format. SMS has not been sent.
        ' - 304 Username not set. SMS has not been sent.
        ' -----------------------------------------------------------------

        If _id = ProviderIDs.Disabled Then
            ' Code 300 is reserved here for an unset provider.
            _ErrorCode = 300
            _ErrorMessage = "Provider ID not set. SMS has not been sent."
            Exit Sub
        End If

        ' Checked even for providers that do not use Username as a login, because every branch of
        ' GetProviderQueryString sends it in some form, except the MoF variant, which uses it as
        ' the host name.
        If String.IsNullOrEmpty(_Username) Then
            _ErrorCode = 304
            _ErrorMessage = "Username not set. SMS has not been sent."
            Exit Sub
        End If

        If String.IsNullOrEmpty(destination) Or
           String.IsNullOrEmpty(message) Then
            _ErrorCode = 301
            _ErrorMessage = "Invalid message parameters received. SMS has not been sent."
            Exit Sub
        End If

        ' The limit applies to the raw input length. MapCharacters swaps characters one for one,
        ' so the length sent is the same. A 160-character message passes; 161 is refused.
        If message.Length > MAXSIZE Then
            _ErrorCode = 302
            _ErrorMessage = "Message exceeds allowed size. SMS has not been sent."
            Exit Sub
        End If

        ' These two providers split Username on a comma later. Without a comma, index 1 of the
        ' split would throw, so the check is made here. Extra commas are allowed; only the first
        ' two parts are used.
        If (_id = ProviderIDs.ClickATellLegacy Or _id = ProviderIDs.MobileSasa) AndAlso Not _Username.Contains(",") Then
            _ErrorCode = 303
            _ErrorMessage = "Username and api_id not in CSV format. SMS has not been sent."
            Exit Sub
        End If

        ' Converts the destination to international form, or to local form when
        ' DisableInternationalDialingCode is set. The result may still carry a leading "+", which
        ' some query branches strip.
        Dim NewDestination As String = ParseNumber(destination)
        ' Substitutes the characters in MapCharacters' table before the message is encoded.
        Dim NewMessage As String = MapCharacters(message)
        ' All network work, and any provider-specific error mapping, happens inside this call.
        SendHttpRequest(NewDestination, NewMessage)
    End Sub

    ''' <summary>
    ''' Produces an international number where possible. "00" becomes "+", US-style hyphenated
    ''' numbers get +1, and other numbers get the default dialing code. Finally, separator
    ''' characters are removed. Null or empty input gives an empty string.
    ''' </summary>
    Public Function ParseNumber(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then Return String.Empty

        Dim output As String

        ' A number with "+" anywhere, or starting "00", is treated as already international. Only
        ' the "00" form is rewritten.
        If InStr(input, "+") > 0 Or Left(input, 2) = "00" Then
            If Left(input, 2) = "00" Then
                ' For example, "0044 7700 900123" becomes "+44 7700 900123", and then
                ' "+447700900123" after the final Replace.
                output = "+" & input.Substring(2)
            Else
                output = input
            End If
        ElseIf InStr(input, "-") > 0 And Left(input, 2) <> "1-" Then
            ' A hyphen is taken as a North American local format unless the number starts "1-".
            ' For example, "555-123-4567" becomes "+1555-123-4567", then "+15551234567".
            ' "1-555-..." falls to the branch below instead.
            output = "+1" & input
        Else
            ' A "(0" trunk marker is dropped with its zero. For example, "44 (0)20 7946 0000"
            ' becomes "44 )20 7946 0000", and the stray ")" is removed by the final Replace.
            If InStr(input, "(0") > 0 Then
                output = input.Replace("(0", "")
            Else
                output = input
            End If

            ' 2014.04.02 Added option to disable adding Country dialing code to the begining of phone numbers.
            ' - Some deployments do not want a country code adding, in their case the numbers used are local numbers for the employee.
            If Not _DisableInternationalDialingCode Then
                ' The local region's code is looked up once and cached in the field, so later
                ' numbers reuse it. If the lookup returns empty, it is tried again on the next
                ' call.
                If String.IsNullOrEmpty(_defaultInternationalDialingCode) Then
                    ' Try to use the default country code from the cliennt
                    _defaultInternationalDialingCode = GetInternationalDialingCode(GetLocalDialingRegion)
                End If
                ' A leading trunk zero is replaced by the code. For example, with "+44", "07700
                ' 900123" becomes "+447700 900123". If the code is empty, the zero is still
                ' dropped.
                If Left(output, 1) = "0" Then
                    ' Substring(1) drops only the first zero, so any further digits are kept.
                    output = _defaultInternationalDialingCode & output.Substring(1)

                ElseIf Not String.IsNullOrEmpty(_defaultInternationalDialingCode) AndAlso output.StartsWith(_defaultInternationalDialingCode.Substring(1)) Then
                    ' e.g. 0044 removed becomes 44xxxxxxxx, add + to the start
                    output = "+" & output

                Else
                    ' Otherwise the code is prefixed as-is. For example, "7700900123" with "+44"
                    ' becomes "+447700900123". With an empty code the number is unchanged.
                    output = _defaultInternationalDialingCode & output
                End If
            End If
        End If

        ' The bracket expression is a character class, so it removes "(", ")", "-", "|" and all
        ' whitespace. A "+" is kept.
        output = Regex.Replace(output, "[\(|\)|\-|\s]", "")
        Return output
    End Function

    ''' <summary>
    ''' Builds the endpoint as scheme plus a host and path chosen by _id. Disabled has no case and
    ''' returns only the scheme, but SendSMS stops before that case reaches here.
    ''' </summary>
    Private Function GetProviderBaseURL() As String
        Dim Output As String

        ' Uses the UseSSL getter, so providers in RequiresSSL always get https even if False was
        ' stored.
        Output = If(UseSSL, "https://", "http://")

        Select Case _id
            Case ProviderIDs.AQL
                Output += "gw1.aql.com/sms/sms_gw.php"
            Case ProviderIDs.BulkSMSInt, ProviderIDs.BulkSMSUK, ProviderIDs.BulkSMSUSA, ProviderIDs.BulkSMSSouthAfrica
                Select Case _id
                    Case ProviderIDs.BulkSMSInt
                        Output += "bulksms.vsms.net/eapi/submission/send_sms/2/2.0"
                    Case ProviderIDs.BulkSMSUK
                        Output += "www.bulksms.co.uk/eapi/submission/send_sms/2/2.0"
                    Case ProviderIDs.BulkSMSUSA
                        Output += "usa.bulksms.com/eapi/submission/send_sms/2/2.0"
                    Case ProviderIDs.BulkSMSSouthAfrica
                        Output += "bulksms.2way.co.za/eapi/submission/send_sms/2/2.0"
                End Select
            Case ProviderIDs.Mediaburst
                Output += "api.clockworksms.com/http/send.aspx"
            Case ProviderIDs.ClickATellLegacy
                Output += "api.clickatell.com/http/sendmsg"
            Case ProviderIDs.Infobip
                Output += "api.infobip.com/api/v3/sendsms/plain"
            Case ProviderIDs.MobiWeb
                Output += "fenrirex.sms-providers.com/bulksms/bulksend.go"
            Case ProviderIDs.EE_UK
                Output += "t-mmp.com/cgphttp/servlet/sendmsg"
            Case ProviderIDs.MobileSasa
                Output += "mobilesasa.com/sendsms.php"
            Case ProviderIDs.JawalbSMS
                Output += "www.jawalbsms.ws/api.php/sendsms"
            Case ProviderIDs.ClickATell
                Output += "platform.clickatell.com/messages/http/send"
            Case ProviderIDs.UnifonicNextGen
                Output += "basic.unifonic.com/rest/SMS/Messages/Send"
            Case ProviderIDs.Yamamah
                ' Yamamah.com SMS Web-service
                Output += "api1.yamamah.com/SendSMS"
            Case ProviderIDs.UnifonicLegacy
                Output += "api.unifonic.com/rest/Messages/Send"
            Case ProviderIDs.Inforelics
                Output += "sms.inforelics.com/fenrirex.php"
            Case ProviderIDs.Omantel
                If _flgOmantelMof Then
                    ' In the MoF variant the host comes from Username, so the scheme, host and
                    ' fixed API path are joined directly. The host text must match the server's
                    ' certificate when https is used.
                    Output += Username & "/MofApi/SendSms"   ' Username in this use is the ipaddress or domain name which the SSL cert is assigned to.
                Else
                    Output += "www.ismartsms.net/iBulkSMS/HttpWS/SMSDynamicAPI.aspx"
                End If
        End Select

        Return Output
    End Function

    ''' <summary>
    ''' Collects provider-specific parameter names in a NameValueCollection and joins them as
    ''' name=value pairs with URL-encoded values. Yamamah has no case and yields an empty string,
    ''' which is never used because it posts JSON.
    ''' </summary>
    Private Function GetProviderQueryString(ByVal destination As String, message As String) As String
        Dim nvc As New NameValueCollection
        Dim sl As List(Of String)
        Dim tmp As String

        ' Each branch decides how the destination's "+" is handled and which options are added.
        ' Optional fields are omitted when empty, except for JawalbSMS.
        Select Case _id
            Case ProviderIDs.AQL
                nvc.Add("username", _Username)
                nvc.Add("password", _password)
                nvc.Add("message", message)
                nvc.Add("destination", destination)
                ' Originator, replace and flash fields are added only when set. The flags come
                ' from the raw fields, which the property setters have already masked.
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("originator", _fromInfo)
                If _overwriteMessage Then nvc.Add("replace_sms", "1")
                If _enableFlash Then nvc.Add("flash", "1")

            Case ProviderIDs.BulkSMSInt, ProviderIDs.BulkSMSUK, ProviderIDs.BulkSMSUSA, ProviderIDs.BulkSMSSouthAfrica
                nvc.Add("username", _Username)
                nvc.Add("password", _password)
                nvc.Add("message", message)
                nvc.Add("msisdn", destination)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("sender", _fromInfo)
                ' The replace and message-class values are fixed constants sent exactly as
                ' written.
                If _overwriteMessage Then nvc.Add("replace_msg_id", "7")
                If _enableFlash Then nvc.Add("msg_class", "0")

            Case ProviderIDs.Mediaburst
                ' Remove the leading "+". Recommended I have been advised is to use a 2-way virtual number with the country code added.
                ' e.g. in the UK this may look like 447000123456
                If Left(destination, 1) = "+" Then destination = destination.Substring(1)
                ' The leading "+" was stripped just above. Mediaburst authenticates with Username
                ' passed as "key" and has no password parameter.
                nvc.Add("key", _Username)
                nvc.Add("content", message)
                nvc.Add("to", destination)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("from", _fromInfo)

            Case ProviderIDs.ClickATellLegacy
                ' This SMS Provider requires both the username seperated from the api_id with a comma.
                nvc.Add("user", _Username.Split(","c)(0))
                ' The user and api_id come from either side of the comma in Username. For example,
                ' "name,123" sends user=name and api_id=123. SendSMS guarantees that the comma is
                ' present.
                nvc.Add("password", _password)
                nvc.Add("api_id", _Username.Split(","c)(1))
                nvc.Add("to", destination)
                nvc.Add("text", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("from", _fromInfo)
                If _enableFlash Then nvc.Add("msg_type", "SMS_FLASH")

            Case ProviderIDs.Infobip
                ' Infobip does not support inclusion of the leading "+".
                destination = destination.Replace("+", "")
                ' Every "+" has just been removed, so a destination of "+447700900123" is sent as
                ' "447700900123".
                nvc.Add("user", _Username)
                nvc.Add("password", _password)
                nvc.Add("GSM", destination)
                nvc.Add("SMSText", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then
                    If IsNumeric(_fromInfo) Then
                        ' A numeric sender is cut to 14 characters and an alphanumeric one to 11.
                        ' The cut is written back to _fromInfo, so the stored FromInfo, and any
                        ' later Save, keeps the shortened value.
                        If _fromInfo.Length > 14 Then _fromInfo = _fromInfo.Substring(0, 14)
                    Else
                        If _fromInfo.Length > 11 Then _fromInfo = _fromInfo.Substring(0, 11)
                    End If
                    nvc.Add("sender", _fromInfo)
                End If
                If _enableFlash Then nvc.Add("IsFlash", "1")

            Case ProviderIDs.MobiWeb
                ' MobiWeb does not support inclusion of the leading "+".
                destination = destination.Replace("+", "")
                nvc.Add("username", _Username)
                nvc.Add("password", _password)
                nvc.Add("phone", destination)
                nvc.Add("msgtext", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("originator", _fromInfo)
                If _enableFlash Then nvc.Add("msgtype", "F")

            Case ProviderIDs.EE_UK
                ' Don't support the inclusion of the leading "+", so remove it if it exists.
                destination = destination.Replace("+", "")
                nvc.Add("username", _Username)
                nvc.Add("password", _password)
                nvc.Add("destination", destination)
                nvc.Add("text", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then
                    ' A copy is shortened here, so unlike the Infobip branch the stored FromInfo
                    ' is not changed.
                    If Left(_fromInfo, 1) = "+" Then tmp = _fromInfo.Substring(1) Else tmp = _fromInfo
                    If IsNumeric(tmp) Then
                        If tmp.Length > 15 Then tmp = tmp.Substring(0, 15)
                        ' The sourceTON value follows the sender type: "1" for a numeric sender
                        ' cut to 15 digits, "5" for an alphanumeric one cut to 11 characters.
                        nvc.Add("sourceTON", "1")
                    Else
                        If tmp.Length > 11 Then tmp = tmp.Substring(0, 11)
                        nvc.Add("sourceTON", "5")
                    End If
                    nvc.Add("source", tmp)
                End If
                ' The flash and responseType values are fixed constants. responseType is always
                ' sent, and ProcessHttpResponse parses this provider's reply as XML.
                If _enableFlash Then nvc.Add("dcs", "16")
                ' Added last, after the optional source fields. The order of names in the query
                ' has no effect on the encoding.
                nvc.Add("responseType", "1")

            Case ProviderIDs.MobileSasa
                ' Username and apikey must be in csv format (Information provided by the provider)
                nvc.Add("user", _Username.Split(","c)(0))
                ' Index 1 is the API key after the first comma. The SendSMS comma check keeps this
                ' from going out of range.
                nvc.Add("apikey", _Username.Split(","c)(1))
                nvc.Add("phonenumber", destination)
                nvc.Add("message", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("sender", _fromInfo)
                If _enableFlash Then nvc.Add("msg_type", "SMS_FLASH")

            Case ProviderIDs.JawalbSMS
                ' Supports 8 characters as TagName not free.
                nvc.Add("user", _Username)
                nvc.Add("pass", _password)
                nvc.Add("to", destination)
                nvc.Add("message", message)
                ' Unlike the other branches, the sender is sent even when FromInfo is empty.
                nvc.Add("sender", _fromInfo)

            Case ProviderIDs.ClickATell
                nvc.Add("apiKey", _Username)
                nvc.Add("to", destination)
                nvc.Add("content", message)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("from", _fromInfo)

            Case ProviderIDs.UnifonicNextGen
                nvc.Add("AppSid", _Username)
                nvc.Add("Body", message)
                nvc.Add("Recipient", destination)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("SenderID", _fromInfo)

            Case ProviderIDs.UnifonicLegacy
                nvc.Add("AppSid", _Username)
                nvc.Add("Body", message)
                nvc.Add("Recipient", destination)
                If Not String.IsNullOrEmpty(_fromInfo) Then nvc.Add("SenderID", _fromInfo)

            Case ProviderIDs.Inforelics
                ' usage	: http://sms.inforelics.com/fenrirex.php?username=xxxxxxxxxx&password=xxxxxxxxxx&gsm=90xxxxxxxxxx&message=test

                nvc.Add("username", _Username)
                nvc.Add("password", _password)
                nvc.Add("gsm", destination)
                nvc.Add("message", message)
            Case ProviderIDs.Omantel
                If _flgOmantelMof Then
                    ' The MoF variant sends only the number, without "+", and the text.
                    ' Authentication goes in the ApiKey header added in SendHttpRequest.
                    nvc.Add("Number", destination.Replace("+", ""))
                    nvc.Add("Sms", message)
                Else

                    ' The hosted variant passes credentials in the query. Lang is fixed at "0",
                    ' and FlashSMS is "Y" or "N" from the flash field.
                    nvc.Add("UserId", _Username)
                    nvc.Add("password", _password)
                    nvc.Add("MobileNo", destination.Replace("+", ""))
                    nvc.Add("Message", message)
                    nvc.Add("Lang", "0")
                    nvc.Add("FlashSMS", If(_enableFlash, "Y", "N"))
                End If
        End Select

        ' Create a query string from the name value collection.
        sl = New List(Of String)
        ' AllKeys keeps insertion order. Each key was added once, so nvc(key) returns a single
        ' value.
        For Each key As String In nvc.AllKeys
            ' Only values are encoded; keys are fixed ASCII names. HttpUtility.UrlEncode turns
            ' spaces into "+" and escapes "&" and "=", so message text cannot break the pairs.
            sl.Add(key & "=" & HttpUtility.UrlEncode(nvc(key)))
        Next

        ' The result has no leading "?". SendHttpRequest adds the separator when it builds the
        ' URL.
        Return String.Join("&", sl.ToArray)
        ' When building the URL you *DO* need to escape the string. The message data in particular needs to be escaped
    End Function

    ''' <summary>
    ''' Builds the POST body for providers that send JSON. Only Yamamah has a case, and any other
    ''' provider gets an empty UTF-8 "application/json" body.
    ''' </summary>
    Private Function GetProviderJsonContent(ByVal destination As String, message As String) As HttpContent
        Dim json As String = String.Empty

        ' SendHttpRequest calls this only on the POST path when PostWithJason is True, which makes
        ' Yamamah the only caller.
        Select Case _id
            Case ProviderIDs.Yamamah
                '{"Username" :"Username on yamamah website",
                '"Password" : "Password on yamamah website",
                '		  "Tagname" : "TagNmae must be active on yamamah.com",
                '		  "RecepientNumber" : "966xxxxxxxx",
                '		  "Message" : "Message",
                '		  "SendDateTime" : 0,
                '		  "EnableDR" : false}
                Dim yam = New YamamahRequest() With {.Username = _Username,
                                                     .Password = _password,
                                                     .Tagname = _fromInfo,
                                                     .RecepientNumber = destination,
                                                     .Message = message,
                                                     .SendDateTime = 0,
                                                     .EnableDR = False}
                ' Json.NET serialises the YamamahRequest properties under their own names, so
                ' those names must match the payload field names shown above. Tagname carries
                ' FromInfo and RecepientNumber carries the parsed destination with its "+".
                json = JsonConvert.SerializeObject(yam)
        End Select

        ' Sent as UTF-8 with the content type set here, whatever the string contains.
        Return New StringContent(json, Encoding.UTF8, "application/json")
    End Function

    ''' <summary>
    ''' Builds the URL, gets an HTTP client with a 20-second timeout, sets per-provider headers,
    ''' sends synchronously and passes any response to ProcessHttpResponse. Every exception,
    ''' including those thrown while parsing the reply, is caught here and turned into ErrorCode
    ''' 999.
    ''' </summary>
    Private Sub SendHttpRequest(ByVal destination As String, message As String)
        ' Need Uri (url) and Uri Data (query stirng)
        Dim uri As String

        ' JSON providers get the bare URL; all others carry their parameters after "?" in the URL,
        ' even when the verb is POST.
        If PostWithJason() Then
            uri = GetProviderBaseURL()
        Else
            uri = String.Format("{0}?{1}", GetProviderBaseURL(), GetProviderQueryString(destination, message))
        End If

        ' The client comes from HttpUtil with fixed option flags. Client creation happens before
        ' the Try, so failures here propagate to the caller of SendSMS.
        Dim hc = HttpUtil.Create(True, True, False, False, Nothing).GetHttpClient(TimeSpan.FromSeconds(20))

        ' The MoF variant authenticates with the Password value in an ApiKey header instead of
        ' query fields.
        If _flgOmantelMof Then
            If hc.DefaultRequestHeaders.Contains("ApiKey") Then hc.DefaultRequestHeaders.Remove("ApiKey")
            ' The existing ApiKey header is removed first, because Add appends to a header instead
            ' of replacing it, and the client might otherwise send two values.
            hc.DefaultRequestHeaders.Add("ApiKey", _password)
        End If

        ' The verb comes from GetHttpMethod. The request is disposed when the block ends, after
        ' the response has been processed.
        Using request As New HttpRequestMessage(GetHttpMethod, uri)
            With request
                ' Set the header data required for the provider to gain access to the functionality.
                Select Case .Method
                    ' GET requests ask for XML from ClickATell, whose reply is parsed with
                    ' XDocument, and HTML from everyone else.
                    Case HttpMethod.Get
                        If _id = ProviderIDs.ClickATell Then
                            .Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))
                        Else
                            .Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("text/html"))
                        End If
                    ' JSON posts attach the body here. Other POSTs only set an Accept header and
                    ' send no body, since their data is already in the URL.
                    Case HttpMethod.Post
                        If PostWithJason() Then
                            .Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            .Content = GetProviderJsonContent(destination, message)
                        Else
                            ' This value is set as the Accept header, not as a content type,
                            ' because these posts have no body.
                            .Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/x-www-form-urlencoded"))
                        End If
                End Select

                Try
                    ' Result blocks until the response arrives or the 20-second timeout fires.
                    ' Failures surface as an AggregateException wrapping the real cause.
                    ' ProcessHttpResponse runs inside this Try, so its ApplicationExceptions also
                    ' end up in the handler below.
                    Using response As HttpResponseMessage = hc.SendAsync(request).Result
                        ProcessHttpResponse(response)
                    End Using
                Catch ex As Exception
                    ' Any failure to send or to parse the reply is reported as 999, replacing any
                    ' code set earlier in this call.
                    _ErrorCode = 999

                    ' The message uses the deepest exception up to two levels down. For a timeout,
                    ' the AggregateException's inner cause is reported rather than the wrapper.
                    ' Outside the MoF variant only the Message text is used.
                    If ex.InnerException Is Nothing Then
                        _ErrorMessage = String.Format("Unable to send message. {0}",
                                                      If(_flgOmantelMof, "URL: " & uri & vbCrLf & vbCrLf & ex.ToString, ex.Message))
                    ElseIf ex.InnerException.InnerException Is Nothing Then
                        _ErrorMessage = String.Format("Unable to send message. {0}",
                                                      If(_flgOmantelMof, "URL: " & uri & vbCrLf & vbCrLf & ex.InnerException.ToString, ex.InnerException.Message))
                    Else
                        _ErrorMessage = String.Format("Unable to send message. {0}",
                                                      If(_flgOmantelMof, "URL: " & uri & vbCrLf & vbCrLf & ex.InnerException.InnerException.ToString, ex.InnerException.InnerException.Message))
                    End If
                    ' The MoF variant adds the URL, the full exception text and every default
                    ' header to help diagnose a self-hosted endpoint. The ApiKey value is replaced
                    ' with asterisks.
                    If _flgOmantelMof Then
                        _ErrorMessage &= vbCrLf & vbCrLf & "DefaultRequestHeaders:" & vbCrLf
                        For Each hdr In hc.DefaultRequestHeaders
                            ' Only the header named exactly "ApiKey" is masked; all other default
                            ' headers are written out in full.
                            If hdr.Key = "ApiKey" Then
                                _ErrorMessage &= "[ApiKey, ****]"
                            Else
                                _ErrorMessage &= hdr.ToString
                            End If
                        Next
                    End If
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Turns the HTTP reply into ErrorCode and ErrorMessage. For 200 and 202, the body is read and
    ''' parsed in the format of the current provider. 401 has one shared mapping, and other statuses
    ''' are mapped only for UnifonicNextGen. Branches that match nothing leave the previous values
    ''' untouched.
    ''' </summary>
    Private Sub ProcessHttpResponse(ByVal response As HttpResponseMessage)
        ' Process Response data
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK, Net.HttpStatusCode.Accepted
                ' The body is read synchronously as a stream and decoded by StreamReader, which
                ' detects a byte-order mark and otherwise assumes UTF-8.
                Dim strm As Stream = response.Content.ReadAsStreamAsync().Result
                Dim sr As New StreamReader(strm)
                Dim rsp As String = sr.ReadToEnd()

                Select Case _id
                    Case ProviderIDs.AQL
                        ' The reply is read as "code:text". For example, "0:2 SMS successfully
                        ' queued" is treated as success. A non-zero reply without a colon makes
                        ' index 1 throw, which is reported as 999.
                        If rsp.Split(":"c)(0) <> "0" Then
                            ' error was returned from gateway
                            _ErrorCode = 310
                            _ErrorMessage = String.Format("Error: {0}", rsp.Split(":"c)(1))
                        Else
                            _ErrorCode = 0
                            _ErrorMessage = "SMS sent"
                        End If

                    Case ProviderIDs.BulkSMSInt, ProviderIDs.BulkSMSUK, ProviderIDs.BulkSMSUSA, ProviderIDs.BulkSMSSouthAfrica
                        ' Exactly three "|"-separated fields are required. For example,
                        ' "0|IN_PROGRESS|12345" gives ErrorCode 0 with the third field, "12345",
                        ' as the message. Any non-zero first field gives 312 with the first two
                        ' fields.
                        Dim rArr() As String = rsp.Split("|"c)
                        If rArr.Length <> 3 Then
                            _ErrorCode = 311
                            _ErrorMessage = "Error: could not parse valid return data from server"
                        ElseIf String.Compare(rArr(0).ToString, "0") = 0 Then
                            ' The third field is used as the success message, which is the value
                            ' after the second "|".
                            _ErrorCode = 0
                            _ErrorMessage = rArr(2).ToString
                        Else
                            _ErrorCode = 312
                            _ErrorMessage = String.Format("Error sending message: {0} {1}", rArr(0), rArr(1))
                        End If


                    Case ProviderIDs.Mediaburst
                        ' "ERROR" anywhere in the reply, in any case, marks a failure. The whole
                        ' body becomes the message, with code 310.
                        If InStr(UCase(rsp), "ERROR") > 0 Then
                            _ErrorCode = 310
                            _ErrorMessage = rsp
                        Else
                            _ErrorCode = 0
                            _ErrorMessage = String.Format("SMS sent {0}", rsp)
                        End If

                    Case ProviderIDs.ClickATellLegacy
                        'ERR: 101, Login details are invalid, please double-check and try again.
                        If Not rsp.Contains("Err") Then
                            ' 2016.01.27 If the message is successful then this has been printed to the Logfile as an error which is incorrect.
                            _ErrorCode = 0
                            ' The match above is case-sensitive on "Err". A reply without it
                            ' counts as success and is shown unchanged.
                            _ErrorMessage = rsp
                        Else
                            Try
                                ' An error reply is split as "Err: code, text". The part before
                                ' the first colon-and-comma gives the code and the rest gives the
                                ' message. For example, "Err: 101, Login details..." gives
                                ' ErrorCode 101.
                                Dim x = rsp.Split(",")
                                Dim y = x(0).Split(":")
                                ' The string field is converted to Integer implicitly; surrounding
                                ' spaces are tolerated, but other text throws.
                                _ErrorCode = y(1)
                                _ErrorMessage = x(1)
                            Catch ex As Exception
                                ' A reply that does not fit the "Err: code, text" shape gives code
                                ' 99 with the parse error's message.
                                _ErrorCode = 99
                                _ErrorMessage = ex.Message
                            End Try
                        End If

                    Case ProviderIDs.Infobip
                        Try
                            ' A reply that is not well-formed XML, or lacks the
                            ' results/result/status path, throws and is rethrown as an
                            ' ApplicationException, which SendHttpRequest records as 999.
                            Dim x = XDocument.Parse(rsp)
                            ' The status element's value is the error code, with 0 meaning
                            ' accepted. Negative values are translated through the table below.
                            _ErrorCode = CInt(x.Element("results").Element("result").Element("status").Value)

                            If _ErrorCode = 0 Then
                                _ErrorMessage = String.Format("SMS message ID {0} sent to {1}.",
                                                               x.Element("results").Element("result").Element("messageid").Value,
                                                               x.Element("results").Element("result").Element("destination").Value)
                            Else
                                Select Case _ErrorCode
                                    Case -99
                                        _ErrorMessage = "Error: Error in processing request, reasons may vary."
                                    Case -34
                                        _ErrorMessage = "Error: Sender name is not allowed."
                                    Case -26
                                        _ErrorMessage = "Error: General API error, reasons may vary."
                                    Case -23
                                        _ErrorMessage = "Error: General error, reasons may vary."
                                    Case -22
                                        _ErrorMessage = "Error: Syntax error."
                                    Case -13
                                        _ErrorMessage = "Error: Number is not recognised by Infobip platform."
                                    Case -11
                                        _ErrorMessage = "Error: Password is missing in the request."
                                    Case -10
                                        _ErrorMessage = "Error: Username is missing in the request."
                                    Case -6
                                        _ErrorMessage = "Error: Destination address is missing in the request."
                                    Case -5
                                        _ErrorMessage = "Error: Username or password invalid."
                                    Case -3
                                        _ErrorMessage = "Error: Target network is not covered on specific account."
                                    Case -2
                                        _ErrorMessage = "Error: Not enough credits on the specified account."
                                    Case -1
                                        _ErrorMessage = "Error: Error in processing the request."
                                    Case Else
                                        _ErrorMessage = "Error: Reason unknown."
                                End Select

                                ' The raw status is appended, and the destination too when the
                                ' reply has one. For example, status -5 with destination
                                ' "447700900123" gives "Error: Username or password invalid. (-5).
                                ' Destination: 447700900123".
                                If String.IsNullOrEmpty(x.Element("results").Element("result").Element("destination").Value) Then
                                    _ErrorMessage = String.Format("{0} ({1})", _ErrorMessage, x.Element("results").Element("result").Element("status").Value)
                                Else
                                    _ErrorMessage = String.Format("{0} ({1}). Destination: {2}", _ErrorMessage, x.Element("results").Element("result").Element("status").Value, x.Element("results").Element("result").Element("destination").Value)
                                End If
                            End If


                            ' 3. ok - Success - API call  has been executed successfully
                            ' -99. error - Error in processing request, reasons may vary.	
                            ' -34. error - Sender name is not allowed.	
                            ' -26. error - General API error, reasons may vary.	
                            ' -23. error - General error, reasons may vary.	
                            ' -22. error - Syntax error.	
                            ' -13. error - Number is not recognised by Infobip platform.	
                            ' -11. error - Pasword is missing in the request.	
                            ' -10. error - Username is missing in the request.	
                            ' -6. error - Destination address is missing in the request.	
                            ' -5. error - Username or passworkd invalid.	
                            ' -3. error - Target network is not covered on specific account.	
                            ' -2. error - Not enought credits on the specified account.

                            ' <code>
                            '    <results>
                            '       <result>
                            '          <status group_id="3" group_name="ok" description="SMS accepted for delivery">0</status>
                            '          <messageid>10000737</messageid>
                        Catch ex As Exception
                            ' The whole raw body is kept in the exception message so that it
                            ' appears in ErrorMessage after SendHttpRequest catches it.
                            Throw New ApplicationException(String.Format("Failed processing XML response from {0}:{1}{2}", provInfobip, vbCrLf, rsp))
                        End Try

                    Case ProviderIDs.MobiWeb
                        ' The whole body is compared, without case, against fixed tokens. "ok"
                        ' matches "OK", but "OK " with a trailing space does not.
                        Select Case rsp.ToUpper
                            Case "OK"
                                _ErrorCode = 0
                                _ErrorMessage = rsp
                            Case "ERROR100"
                                _ErrorCode = 100
                                _ErrorMessage = "Temporary Internal Server Error. Try again later."
                            Case "ERROR101"
                                _ErrorCode = 101
                                _ErrorMessage = "Authentication Error (Invalid username or password)."
                            Case "ERROR102"
                                _ErrorCode = 102
                                _ErrorMessage = "No credits available."
                            Case "ERROR103"
                                _ErrorCode = 103
                                _ErrorMessage = "MSIDSN (phone parameter) is invalid or prefix is not supported."
                            Case "ERROR104"
                                _ErrorCode = 104
                                _ErrorMessage = "Tariff Error."
                            Case "ERROR105"
                                _ErrorCode = 105
                                _ErrorMessage = "You are not allowed to send to that destination/country."
                            Case "ERROR106"
                                _ErrorCode = 106
                                _ErrorMessage = "Not Valid Route number or you are not allowed to use this route."
                            Case "ERROR107"
                                _ErrorCode = 107
                                _ErrorMessage = "No proper Authentication (IP restriction is activated)."
                            Case "ERROR108"
                                _ErrorCode = 108
                                _ErrorMessage = "You have no permission to send messages through HTTP API."
                            Case "ERROR109"
                                _ErrorCode = 109
                                _ErrorMessage = "Not Valid Originator."
                            Case "ERROR110"
                                _ErrorCode = 110
                                _ErrorMessage = "You are not allowed to send (Routing not available) or Reseller is trying to send while not allowed."
                            Case "ERROR111"
                                _ErrorCode = 111
                                _ErrorMessage = "Invalid Expiration date or Expiration Date is less than 30 minutes than the date of SMS submission."

                            Case "ERROR999"
                                _ErrorCode = 999
                                _ErrorMessage = "Invalid HTTP Request."

                            Case Else
                                ' Any body outside the known tokens is reported as code 1 with the
                                ' raw text.
                                _ErrorCode = 1
                                _ErrorMessage = rsp
                        End Select

                    Case ProviderIDs.EE_UK
                        Try
                            ' ErrorCode is taken straight from success_code; no mapping is
                            ' applied. Missing elements throw and are reported through the
                            ' ApplicationException below.
                            Dim x = XDocument.Parse(rsp)
                            ' CInt requires success_code to be numeric; other text throws and
                            ' falls to the handler.
                            _ErrorCode = CInt(x.Element("response").Element("message").Element("success_code").Value)
                            _ErrorMessage = String.Format("Response: {0} ({1}){2}Message ID: {3}",
                                                    x.Element("response").Element("message").Element("response_string").Value,
                                                    x.Element("response").Element("message").Element("response_code").Value,
                                                    vbCrLf,
                                                    x.Element("response").Element("message").Element("message_id").Value)
                        Catch ex As Exception
                            Throw New ApplicationException("Failed processing XML response from " & provEE_UK & ":" & vbCrLf & rsp)
                        End Try

                    Case ProviderIDs.MobileSasa
                        ' Error >> 1702 + '|' + Number sent to + '|' + batch-id + '|' + error-code + '|' + error message
                        Try
                            ' The reply is split on "|". A first field of "1701" means delivered,
                            ' with the number and batch ID as fields 2 and 3. A five-field reply
                            ' gives 999 as "message (code)". Anything else gives 999 with the raw
                            ' text.
                            Dim x = rsp.Split("|"c)
                            ' A "1701" reply with fewer than three fields throws on the index. The
                            ' empty Catch below then leaves ErrorCode and ErrorMessage as they
                            ' were.
                            If x(0) = "1701" Then
                                '1701|' + destination(mobile number sent to) + '|' + batch-id  correct format
                                _ErrorCode = 0
                                _ErrorMessage = String.Format("Delivered to {0} with message ID {1}", x(1), x(2))
                            ElseIf x.Length = 5 Then
                                '1702 + '|' + destination + '|' + batch-id + '|' + error-code + '|' +  error message
                                _ErrorCode = 999
                                _ErrorMessage = String.Format("{0} ({1})", x(4), x(3))
                            Else
                                ' Any other layout is reported as 999 with the raw text.
                                _ErrorCode = 999
                                _ErrorMessage = rsp
                            End If
                        Catch ex As Exception
                        End Try

                    Case ProviderIDs.JawalbSMS
                        '(Response Code found in the response body.)
                        ' Response
                        ' Success - "STATUS: Success, ID: xxxxxxxxxxxxxx"
                        Select Case True
                            ' Success is detected by substring, so any text around "STATUS:
                            ' Success" is accepted and shown unchanged.
                            Case rsp.Contains("STATUS: Success")
                                _ErrorCode = 0
                                _ErrorMessage = rsp
                            Case Else
                                ' Error replies must equal one of these codes exactly. Any other
                                ' body leaves ErrorCode and ErrorMessage unchanged.
                                Select Case rsp
                                    Case "-100" : _ErrorCode = -100 : _ErrorMessage = "Missing parameters (not exist or empty) Username + password."
                                    Case "-110" : _ErrorCode = -110 : _ErrorMessage = "Account not exist (wrong username or password)."
                                    Case "-111" : _ErrorCode = -111 : _ErrorMessage = "The account not activated."
                                    Case "-112" : _ErrorCode = -112 : _ErrorMessage = "Blocked account."
                                    Case "-113" : _ErrorCode = -113 : _ErrorMessage = "Not enough balance."
                                    Case "-114" : _ErrorCode = -114 : _ErrorMessage = "The service not available for now."
                                    Case "-115" : _ErrorCode = -115 : _ErrorMessage = "The sender not available (if user have no opened sender)."
                                    Case "-116" : _ErrorCode = -116 : _ErrorMessage = "Invalid sender name"
                                    Case "-120" : _ErrorCode = -120 : _ErrorMessage = "No destination addresses, or all destinations are not correct."
                                End Select
                        End Select

                    Case ProviderIDs.ClickATell
                        Try
                            Dim x = XDocument.Parse(rsp)
                            ' The body is parsed before this check, so a non-XML reply fails even
                            ' if it contains "Error". The check itself is a case-sensitive
                            ' substring test on the raw text.
                            If rsp.Contains("Error") Then
                                _ErrorCode = CInt(x.Element("SendMessagesResponse").Element("ErrorCode").Value)
                                _ErrorMessage = String.Format("{0} {1}", x.Element("SendMessagesResponse").Element("Error").Value, x.Element("SendMessagesResponse").Element("ErrorDescription").Value)
                            Else
                                _ErrorCode = 0
                                _ErrorMessage = String.Format("SMS message ID {0} sent to {1}.",
                                                              x.Element("SendMessagesResponse").Element("Messages").Element("Message").Element("ApiMessageId").Value,
                                                              x.Element("SendMessagesResponse").Element("Messages").Element("Message").Element("To").Value)
                            End If
                        Catch ex As Exception
                            Throw New ApplicationException(String.Format("Failed processing XML response from {0}:{1}{2}", provClickATellLegacy, vbCrLf, rsp))
                        End Try

                    Case ProviderIDs.UnifonicNextGen
                        Try
                            Dim u As UnifonicNextGenResponse = Nothing
                            Dim tmp As String = String.Empty
                            ' Deserialises with Json.NET. A null result makes the property access
                            ' below throw, which is reported as 99.
                            u = JsonConvert.DeserializeObject(Of UnifonicNextGenResponse)(rsp)
                            If u.success Then
                                ' Status is compared without case, so "Sent" and "QUEUED" both
                                ' count as success. Any other status gives 96 with the data
                                ' object's text.
                                If u.data.Status.ToLower = "sent" OrElse u.data.Status.ToLower = "queued" Then
                                    _ErrorCode = 0
                                    _ErrorMessage = String.Format("SMS message ID {0} for the recipient {1} was {2}.", u.data.MessageID, u.data.Recipient, u.data.Status.ToLower)
                                Else
                                    _ErrorCode = 96
                                    _ErrorMessage = u.data.ToString
                                End If
                            Else
                                ' When success is false, 95 is used and the provider's own error
                                ' code is shown in the message text only.
                                _ErrorCode = 95
                                _ErrorMessage = String.Format("Unable to send message: {0} ({1})", u.message, u.errorCode)
                            End If
                        Catch ex As Exception
                            _ErrorCode = 99
                            _ErrorMessage = String.Format("Unknown error sending message. {0}", ex)
                        End Try

                    Case ProviderIDs.Yamamah
                        Try
                            Dim y As YamamahResponse = Nothing
                            Dim tmp As String = String.Empty
                            y = JsonConvert.DeserializeObject(Of YamamahResponse)(rsp)

                            ' Json.NET returns Nothing for a literal "null" body, so that case is
                            ' reported as 98 with the raw text.
                            If y Is Nothing Then
                                _ErrorCode = 98
                                _ErrorMessage = String.Format("Unable to process response content. {0}{1}{2}", vbCrLf, vbCrLf, rsp)
                            Else
                                ' The provider's Status becomes ErrorCode directly. 1 is then
                                ' rewritten to 0 for success; every other code keeps its own
                                ' value. For example, Status 40 gives ErrorCode 40, "Insufficient
                                ' Funds."
                                _ErrorCode = y.Status
                                Select Case _ErrorCode
                                    Case 1
                                        _ErrorCode = 0
                                        _ErrorMessage = String.Format("Success. Message ID: {0}", y.MessageID)
                                    Case 10
                                        _ErrorMessage = "Invalid UserName and Password."
                                    Case 20
                                        _ErrorMessage = "Invalid TagName Format."
                                    Case 30
                                        _ErrorMessage = "Invalid TagName."
                                    Case 40
                                        _ErrorMessage = "Insufficient Funds."
                                    Case 50
                                        _ErrorMessage = "Invalid Recipient Number And Replacement List Length."
                                    Case 51
                                        _ErrorMessage = "Invalid varsList And Replacement List Length."
                                    Case 60
                                        _ErrorMessage = "Invalid Mobile Number."
                                    Case 70
                                        _ErrorMessage = "System Error."
                                    Case 80
                                        _ErrorMessage = "Invalid DateTime."
                                    Case 90
                                        _ErrorMessage = "Serialization Error."
                                    Case Else
                                        ' Unknown statuses keep their number as ErrorCode and
                                        ' append the deserialised object's text.
                                        _ErrorMessage = String.Format("Unknown Error{0}{1}", vbCrLf, y)
                                End Select
                            End If
                        Catch ex As Exception
                            _ErrorCode = 99
                            _ErrorMessage = String.Format("Unknown error sending message. {0}", ex)
                        End Try

                    Case ProviderIDs.UnifonicLegacy
                        Try
                            Dim u As UnifonicLegacyResponse = Nothing
                            Dim e As UnifonicLegacyResponseError = Nothing
                            Dim tmp As String = String.Empty
                            ' UnifonicLegacy - This has to do a check for a successful response first, it returns success and error structs which lack "success" field so ints not found.

                            Try
                                ' The success shape is tried first. If it fails to deserialise,
                                ' the error shape is read instead, leaving u as Nothing, which
                                ' selects the branch below.
                                u = JsonConvert.DeserializeObject(Of UnifonicLegacyResponse)(rsp)
                            Catch ex As Exception
                                ' Probably won't deserialize unless this is the correct response format
                                e = JsonConvert.DeserializeObject(Of UnifonicLegacyResponseError)(rsp)
                            End Try

                            ' When only the error shape was read, its errorCode text loses its
                            ' first three characters before CInt. For example, a value like
                            ' "ABC123" becomes 123.
                            If u Is Nothing Then
                                ' A code whose remainder is not numeric, or shorter than three
                                ' characters, throws and falls to the 99 handler below.
                                _ErrorCode = CInt(e.errorCode.Remove(0, 3))
                                _ErrorMessage = String.Format("{0} ({1})", e.message, e.errorCode)
                            Else
                                If u.success Then
                                    If u.data.Status.ToLower = "sent" OrElse u.data.Status.ToLower = "queued" Then
                                        _ErrorCode = 0
                                        _ErrorMessage = String.Format("SMS message ID {0} for the recipient {1} was {2}.", u.data.MessageID, u.data.Recipient, u.data.Status.ToLower)
                                    Else
                                        _ErrorCode = 96
                                        _ErrorMessage = u.data.ToString
                                    End If
                                Else
                                    _ErrorCode = CInt(e.errorCode.Remove(0, 3))
                                    _ErrorMessage = String.Format("Unable to send message: {0} ({1})", u.message, u.errorCode)
                                End If
                            End If

                        Catch ex As Exception
                            _ErrorCode = 99
                            _ErrorMessage = String.Format("Unknown error sending message. {0}", ex)
                        End Try

                    Case ProviderIDs.Inforelics
                        '"Inforelics, E.g. 'SMS Gönderildi'" -text from website below. (Inform www.inforelics.com)
                        ' Fine - SMS Gönderildi
                        ' error 121 - 121:ANTET TELNO TANIMLI DEGIL , 121: SABIT NUMARA ILE KULLANILD. (Description of error as per the webite www.inforelics.com).
                        ' error 122 - 122:Cep Telefonu Girilmemis , 90XXXXXXXXXX Olmali! 12 Hane Olmali ( Means 90XXXXXXXXXX Must be the mobile number and it must be 12 digits)
                        ' error 123 - 129 no errors listed in abive link

                        If rsp.ToLower = "SMS Gönderildi".ToLower Then
                            ' Success is the fixed reply text compared without case. Replies that
                            ' match none of the checks below, such as text without a colon, leave
                            ' the previous values unchanged.
                            _ErrorCode = 0
                            _ErrorMessage = "SMS sent"
                        ElseIf rsp.Contains("121:") Then
                            _ErrorCode = 121
                            _ErrorMessage = "Could Not Be Sent. Invalid Gsm List Format 90XXXXXXXXXXXX 12 digits must be TelNo."
                        ElseIf rsp.Contains("122:") Then
                            _ErrorCode = 122
                            _ErrorMessage = "SMS Could Not Be Sent. Invalid Format must be 90XXXXXXXXXX."
                        ElseIf rsp.Contains("129:") Then
                            _ErrorCode = 129
                            _ErrorMessage = "Could Not Be Sent. No Errors."
                        ElseIf rsp.Contains(":") Then
                            ' The best we could find to work out what this code is from Inforelics.
                            If Not Integer.TryParse(Right(rsp.Split(":"c)(0), 3), _ErrorCode) Then
                                ' For "NNN:text" replies other than those above, the last three
                                ' characters before the first colon become the code. For example,
                                ' "125:xyz" gives 125. When they are not numeric, 99 is used, and
                                ' the raw reply is always kept as the message.
                                _ErrorCode = 99
                            End If
                            _ErrorMessage = rsp
                        End If

                    Case ProviderIDs.Omantel
                        Try
                            ' Each code may arrive bare or wrapped in double quotes as a JSON
                            ' string. For example, "1" and "\"1\"" both mean success, and every
                            ' other known code keeps its own number.
                            Select Case rsp
                                Case Is = "1", Is = """1""" ' Sms Pushed Successfully.
                                    _ErrorCode = 0
                                    _ErrorMessage = "Message Pushed successfully."

                                Case Is = "2", Is = """2""" ' Company Not Exits. Please check the company.
                                    _ErrorCode = 2
                                    _ErrorMessage = "Company Not Exits. Please check the company."

                                Case Is = "3", Is = """3""" ' User or Password is wrong.
                                    _ErrorCode = 3
                                    _ErrorMessage = "User or Password is wrong."

                                Case Is = "4", Is = """4""" ' Credit is Low.
                                    _ErrorCode = 4
                                    _ErrorMessage = "Credit is Low."

                                Case Is = "5", Is = """5""" ' Message is blank.
                                    _ErrorCode = 5
                                    _ErrorMessage = "Message is blank."

                                Case Is = "6", Is = """6""" ' Message Length Exceeded.
                                    _ErrorCode = 6
                                    _ErrorMessage = "Message Length Exceeded."

                                Case Is = "7", Is = """7""" ' Account is Inactive.
                                    _ErrorCode = 7
                                    _ErrorMessage = "Account is Inactive."

                                Case Is = "8", Is = """8""" ' Mobile No length is empty.
                                    _ErrorCode = 8
                                    _ErrorMessage = "Mobile No length is empty."

                                Case Is = "9", Is = """9""" ' Invalid Mobile No.
                                    _ErrorCode = 9
                                    _ErrorMessage = "Invalid Mobile No."

                                Case Is = "10", Is = """10""" ' Invalid Language.
                                    _ErrorCode = 10
                                    _ErrorMessage = "Invalid Language."

                                Case Is = "11", Is = """11""" ' Un Known Error.
                                    _ErrorCode = 11
                                    _ErrorMessage = "Un Known Error."

                                Case Is = "12", Is = """12""" ' Account is Blocked by administrator, concurrent failure of login.
                                    _ErrorCode = 12
                                    _ErrorMessage = "Account is Blocked by administrator, concurrent failure of login."

                                Case Is = "13", Is = """13""" ' Account Expired.
                                    _ErrorCode = 13
                                    _ErrorMessage = "Account Expired."

                                Case Is = "14", Is = """14""" ' Credit Expired.
                                    _ErrorCode = 14
                                    _ErrorMessage = "Credit Expired."

                                Case Is = "15", Is = """15""" ' Invalid Http request or Parameter fields are wrong.
                                    _ErrorCode = 15
                                    _ErrorMessage = "Invalid Http request or Parameter fields are wrong."

                                Case Is = "16", Is = """16""" ' Invalid date time parameter.
                                    _ErrorCode = 16
                                    _ErrorMessage = "Invalid date time parameter."

                                Case Is = "17", Is = """17""" ' Web Service user Id not registered.
                                    _ErrorCode = 17
                                    _ErrorMessage = "Web Service user Id not registered."

                                Case Is = "18", Is = """18""" ' User Not Register to use HTTP GET Method API
                                    _ErrorCode = 18
                                    _ErrorMessage = "User Not Register to use HTTP GET Method API"

                                Case Is = "19", Is = """19""" ' Header Not registerd with Infocomm.
                                    _ErrorCode = 19
                                    _ErrorMessage = "Header Not registerd with Infocomm."

                                Case Is = "20", Is = """20""" ' Client IP Address has been blocked.
                                    _ErrorCode = 20
                                    _ErrorMessage = "Client IP Address has been blocked."

                                Case Is = "22", Is = """22""" ' Wrong Flash message parameter, please pass FLashSMS Y for flash SMS and for normal SMS pass FLashSMS N.
                                    _ErrorCode = 22
                                    _ErrorMessage = "Wrong Flash message parameter, please pass FLashSMS Y for flash SMS and for normal SMS pass FLashSMS N."

                                Case Is = "23", Is = """23""" ' Mobile Number Optout by the customer.
                                    _ErrorCode = 23
                                    _ErrorMessage = "Mobile Number Optout by the customer."

                                Case Else
                                    ' Any other body is reported as 98 with the raw reply.
                                    _ErrorCode = 98
                                    _ErrorMessage = String.Format("Unable to process response content: {0}{1}", vbCrLf, rsp)
                            End Select
                        Catch ex As Exception
                            _ErrorCode = 99
                            _ErrorMessage = String.Format("Unknown error sending message. {0}", ex)
                        End Try

                End Select
            ' A 401 status from any provider is reported the same way, before the per-provider
            ' body parsing is reached.
            Case Net.HttpStatusCode.Unauthorized
                _ErrorCode = 401
                _ErrorMessage = "Authentication Error (Unauthorized: Invalid username or password)."

            Case Else
                ' Only UnifonicNextGen signals errors through HTTP status codes. Every other
                ' provider gets the generic 313 below.
                If _id = ProviderIDs.UnifonicNextGen Then
                    ' Extract the StatusCode and the ReasonPhrase
                    _ErrorCode = response.StatusCode
                    ' The HTTP status number becomes ErrorCode. A Case with no statement here,
                    ' such as 403 or 405, sets no message, so ErrorMessage keeps whatever it held
                    ' before. Statuses not listed also keep the previous message.
                    Select Case _ErrorCode
                        Case 400 ' Bad Request – No rules matched'	
                            _ErrorMessage = "No rules matched"
                        Case 401 ' Unauthorized -	Authentication failed	
                            _ErrorMessage = "Authentication failed"
                        Case 402 ' Payment Required - Missing parameter AppSid	
                            _ErrorMessage = "Missing parameter AppSid"
                        ' An empty Case does not fall through to the next one in VB, so 403 gets
                        ' no message of its own.
                        Case 403 ' Forbidden - Authentication parameters are incorrectly base64 encoded	
                        Case 404 ' Not Found - Incompatible API version	
                            _ErrorMessage = "Incompatible API version"
                        Case 405 ' Method Not Allowed - User must specify either messageId Or recipient parameter	
                        Case 406 ' Not Acceptable - Wrong parameter format	
                            _ErrorMessage = "Wrong parameter format"
                        Case 407 ' Proxy Authentication Required - Message body Is Empty	
                        Case 408 ' Request Timeout - Too many destination numbers provided	
                        Case 409 ' Conflict - This Message Is duplicate	
                            _ErrorMessage = "This Message Is duplicate"
                        Case 410 ' Gone - Invalid recipient format	
                            _ErrorMessage = "Invalid recipient format"
                        Case 411 ' Length Required - Non-numeric destination format	
                        Case 412 ' Precondition Failed - Message body Is too long	
                            _ErrorMessage = "Message body Is too long"
                        Case 413 ' Request Entity Too Large - Missing parameters: message body, recipient And senderID must be specified	
                        Case 414 ' Request-URI Too Long - Missing parameters: message body, recipient And senderID must be specified	
                        Case 415 ' Unsupported Media Type - Invalid Hex string	
                            _ErrorMessage = "Invalid Hex string"
                        Case 416 ' Requested Range Not Satisfiable	
                        Case 417 ' Expectation Failed - Wrong body format	
                            _ErrorMessage = "Wrong body format"
                        Case 418 ' I'm a teapot	
                        Case 419 ' Page Expired - Wrong Date format in request	
                            _ErrorMessage = "Wrong Date format in request"
                        Case 420 ' Method Failure / Policy Not Fulfilled - Page limit Exceeds
                            _ErrorMessage = "Page limit Exceeds"
                        Case 421 ' Misdirected Request - No Message body specified	
                            _ErrorMessage = "No Message body specified"
                        Case 422 ' Unprocessable Entity - No recipient parameter specified	
                            _ErrorMessage = "No recipient parameter specified"
                        Case 423 ' Locked - Required timeScheduled parameter Is Not passed	
                            _ErrorMessage = "Required timeScheduled parameter Is Not passed"
                        Case 424 ' Failed Dependency	
                        Case 425 ' Unordered Collection	
                        Case 426 ' Upgrade Required	
                        Case 427 ' Unassigned	
                        Case 428 ' Precondition Required	
                        Case 429 ' Too Many Requests - Too many requests generated by this user	
                            _ErrorMessage = "Too many requests generated by this user"
                        Case 430 ' Unassigned	
                        Case 431 ' Request Header Fields Too Large - MessageId Is Empty	
                            _ErrorMessage = "MessageId Is Empty"
                        Case 432 ' Too Many URLs - MessageId must be numeric	
                            _ErrorMessage = "MessageId must be numeric"
                        Case 440 ' Page Expired - Wrong sender format	
                            _ErrorMessage = "Wrong sender format"

                        Case 449 ' Retry With - Message body Is Empty	
                            _ErrorMessage = "Message body Is Empty"
                        Case 450 ' Blocked by Windows Parental Controls - Too many destination numbers provided	
                            _ErrorMessage = "Too many destination numbers provided"

                        Case 451 ' No Response - TimeScheduled parameter must indicate time in the future	
                            _ErrorMessage = "TimeScheduled parameter must indicate time in the future"
                        Case 452 ' Redirect - User must specify either messageId Or recipient parameter	
                            _ErrorMessage = "User must specify either messageId Or recipient parameter"
                            ' Skip a load of errors as a number of these do not match what this web-site says.
                        Case 455 ' SSL Certificate Error - Scheduled Message Not found for this User	
                            _ErrorMessage = "Scheduled Message Not found for this User"
                        Case 456 ' SSL Certificate required - Wrong correlationId format	
                            _ErrorMessage = "Wrong correlationId format"

                        Case 459 ' Network Authentication Required - Authentication parameters are incorrectly base64 encoded	
                            _ErrorMessage = "Authentication parameters are incorrectly base64 encoded"
                        Case 460 ' Client Closed Request - Invalid encoding(Should be UCS2 Or GSM7)	
                            _ErrorMessage = "Invalid encoding(Should be UCS2 Or GSM7)"

                        Case 480 ' CloudFlare: Origin Connection Time-out - This User cannot use specified SenderID	
                            _ErrorMessage = "This User cannot use specified SenderID"
                        Case 481 ' CloudFlare: Unknown SSL Protocol - Country does Not exist	
                            _ErrorMessage = "Country does Not exist"
                        Case 482 ' CloudFlare: SSL Handshake Failed - Invalid dest num	
                            _ErrorMessage = "Invalid dest num"
                        Case 483 ' CloudFlare: Invalid SSL certificate	' - Operator Is Not found (Destination number unreachable).	
                            _ErrorMessage = "Operator Is Not found (Destination number unreachable)."

                        Case 499 ' nginx: Client Closed Request	' - Error in configuration request	
                            _ErrorMessage = "Error in configuration request"
                        Case 546 ' Batery exhausted - Incompatible external data type in configuration
                            _ErrorMessage = "Incompatible external data type in configuration"
                        Case 548 ' Wrong Dictionary configuration for response parameter	
                            _ErrorMessage = "Wrong Dictionary configuration for response parameter"
                        Case 599 ' Request failed
                            _ErrorMessage = "Request failed"
                    End Select
                Else
                    ' Unknown/Unsupported HTTP Status Code
                    _ErrorCode = 313
                    ' The message includes the status number, its reason phrase and
                    ' HttpResponseMessage.ToString, which lists the headers but not the body.
                    _ErrorMessage = String.Format("Unable to send message. HTTP StatusCode: {0} {1}{2}{3}", response.StatusCode, response.ReasonPhrase, vbCrLf, response)
                End If
        End Select
    End Sub

    Public Shared Function IsEmailAddressFormat(ByVal EmailAddress As String) As Boolean
        ' Validate email
        Dim strMatchPattern As String
        Dim r As Regex

        ' Checked before splitting, because splitting an empty string would give one empty part to
        ' test.
        If EmailAddress = "" Then Return False

        ' The local part is letters, digits, "_", "-" and "."; the domain is dotted labels or a
        ' bracketed numeric prefix; the final part is 2 to 4 letters or 1 to 3 digits.
        strMatchPattern = "^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"
        r = New Regex(strMatchPattern)

        ' The first non-matching part returns False; only a list where every part matches returns
        ' True.
        For Each sEmail As String In EmailAddress.Split(";"c)
            If Not r.IsMatch(sEmail.Trim) Then Return False
        Next

        r = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Replaces each character found in the fixed table with its paired character and copies all
    ''' others unchanged. The swap is one for one, so the output length equals the input length,
    ''' which SendSMS relies on when it checks the size first.
    ''' </summary>
    Private Function MapCharacters(ByVal msg As String) As String
        ' The table is rebuilt on every call. Keys are one-character strings, so each character is
        ' converted to a string before the lookup.
        Dim dict As New Hashtable
        dict.Add("Ω", "Û")
        dict.Add("Θ", "Ô")
        dict.Add("Δ", "Ð")
        dict.Add("Φ", "Þ")
        dict.Add("Γ", "¬")
        dict.Add("Λ", "Â")
        dict.Add("Π", "º")
        dict.Add("Ψ", "Ý")
        dict.Add("Σ", "Ê")
        dict.Add("Ξ", "±")

        Dim sb As String = String.Empty
        Dim ch As String
        ' Each character is converted to a one-character string for the lookup. The result is
        ' built by concatenating strings, which costs little at the 160-character limit.
        For Each c As String In msg.ToCharArray
            ch = c
            If dict.ContainsKey(ch) Then
                sb &= dict(ch).ToString
            Else
                sb &= c
            End If
        Next
        Return sb
    End Function


    ''' <summary>
    ''' Lists the first column of each line of the embedded dialing-code CSV, in file order, as the
    ''' choices for DefaultInternationalDialingCode. A failing line is skipped, and a missing
    ''' resource gives an empty array instead of an exception.
    ''' </summary>
    Public Function GetInternationalRegions() As String()
        Dim al As New List(Of String)
        Try
            ' A missing resource gives a Nothing stream. The StreamReader constructor then throws,
            ' and the outer Catch returns the empty list.
            Using s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Fenrirex.Core.IntDialCodes.csv")
                Using sr As New StreamReader(s)
                    Do While sr.EndOfStream = False
                        Try
                            ' Split on a line with no comma still returns the whole line, so blank
                            ' lines add an empty entry instead of failing.
                            al.Add(sr.ReadLine.Split(","c)(0))
                        Catch ex As Exception
                            ' Do nothing. Just don't add the region to the list.
                        End Try
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' Return whatever data has been retrieved, even if it's an empty list.
        End Try

        Return al.ToArray
    End Function

    ''' <summary>
    ''' Returns the second CSV column of the first row whose first column equals region, ignoring
    ''' case. For example, a row "Region,+44" turns "region" into "+44". "None", no match, a missing
    ''' resource or a read error all give an empty string.
    ''' </summary>
    Public Function GetInternationalDialingCode(ByVal region As String) As String
        ' "None" is the sentinel that GetRegion returns for an empty code, so the two functions
        ' round-trip "no code".
        If UCase(region) = "NONE" Then Return String.Empty

        Try
            Using s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Fenrirex.Core.IntDialCodes.csv")
                Using sr As New StreamReader(s)
                    Do Until sr.EndOfStream
                        Try
                            Dim line As String = sr.ReadLine
                            ' Only the first column is compared. A matching row with no second
                            ' column throws and is skipped, so the search continues to later rows.
                            If UCase(region) = UCase(line.Split(","c)(0)) Then
                                ' We've got a winner.
                                Return line.Split(","c)(1)
                            End If

                        Catch ex As Exception
                            ' Do nothing. Just skip the line.
                        End Try
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' Read failures are reported as "no code" instead of being thrown, so the
            ' DefaultInternationalDialingCode setter and ParseNumber never fail here.
            Return String.Empty
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reverse of GetInternationalDialingCode. It returns the region of the first row whose second
    ''' column equals DialingCode, ignoring case, "None" for empty input, and an empty string when
    ''' nothing matches. When several rows share a code, the first row's region wins.
    ''' </summary>
    Public Function GetRegion(ByVal DialingCode As String) As String
        If String.IsNullOrEmpty(DialingCode) Then Return "None"
        ' Unlike the lookups above, this one has no outer Try, so a missing resource throws to the
        ' caller.
        Using s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Fenrirex.Core.IntDialCodes.csv")
            Using sr As New StreamReader(s)
                Do Until sr.EndOfStream
                    Try
                        Dim line As String = sr.ReadLine
                        ' The comparison needs the exact stored form, including "+". A code passed
                        ' without "+" finds no row and returns an empty string.
                        If UCase(DialingCode) = UCase(line.Split(","c)(1)) Then
                            ' We've got a winner.
                            Return line.Split(","c)(0)
                        End If
                    Catch ex As Exception
                        ' Do nothing. Just skip the line.
                    End Try
                Loop
            End Using
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' Finds the CSV region whose first column contains the native name of the current Windows
    ''' region, ignoring case. ParseNumber uses it to fill an empty default dialing code. It returns
    ''' an empty string when nothing matches.
    ''' </summary>
    Public Function GetLocalDialingRegion() As String
        Using s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Fenrirex.Core.IntDialCodes.csv")
            Using sr As New StreamReader(s)
                Do Until sr.EndOfStream
                    Try
                        Dim line As String = sr.ReadLine
                        ' NativeName is in the region's own language, so a match depends on the
                        ' CSV spelling the region the same way. Containment, not equality, is
                        ' tested, so the first row whose name includes that text wins.
                        If InStr(UCase(line.Split(","c)(0)), UCase(RegionInfo.CurrentRegion.NativeName.ToString)) > 0 Then
                            ' We've got a winner.
                            Return line.Split(","c)(0)
                        End If
                    Catch ex As Exception
                        ' Do nothing. Just skip the line.
                    End Try
                Loop
            End Using
        End Using

        Return String.Empty
    End Function

End Class

End Namespace
